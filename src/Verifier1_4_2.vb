' Checks that a block of text in the work document has been put into its own two-column section
' matching the answer document. VerifyInner finds the paragraphs GetParagraph locates for the two
' constant texts. It then inspects the section break on the paragraph just before the block and on
' the paragraph just after it, or the document's final section properties when none follows. The
' columns and document grid found there are compared with those found the same way in the answer
' document.
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_4_2
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "目"
    Private Const MeanTextEnd As String = "膨らみます。"

    Public Sub New()

    End Sub

    Protected Overrides Function VerifyInner() As Boolean
        Dim workStartPara As Wordprocessing.Paragraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim workEndPara As Wordprocessing.Paragraph = WorkDocument.GetParagraph(MeanTextEnd, True, False, True)
        If workStartPara Is Nothing OrElse workEndPara Is Nothing Then
            Return False
        End If
        Dim paras As IEnumerable(Of Wordprocessing.Paragraph) = WorkDocument.GetParagraphs()

        ' A paragraph's section properties close the section ending at that paragraph, so the
        ' neighbour before the start must carry a break for the block to begin a new section. With
        ' the start at index 5 and the end at index 9, indexes 4 and 10 are inspected.
        Dim workBefore As Wordprocessing.Paragraph = paras(paras.IndexOf(workStartPara) - 1)
        Dim workAfter As Wordprocessing.Paragraph = paras(paras.IndexOf(workEndPara) + 1)

        Dim bPara As Wordprocessing.ParagraphProperties = workBefore.ParagraphProperties
        If bPara Is Nothing Then
            Return False
        End If

        Dim bSect As Wordprocessing.SectionProperties = bPara.SectionProperties
        If bSect Is Nothing Then
            Return False
        End If

        ' The section closed by the following paragraph, or by the body when there is none, is the
        ' one holding the block, so its first Columns element must declare a column count of
        ' exactly 2.
        Dim aColumns As New Wordprocessing.Columns()
        If workAfter IsNot Nothing Then
            Dim aPara As Wordprocessing.ParagraphProperties = workAfter.ParagraphProperties
            If aPara Is Nothing Then
                Return False
            End If

            Dim aSect As Wordprocessing.SectionProperties = aPara.SectionProperties
            If aSect Is Nothing Then
                Return False
            End If

            aColumns = aSect.Elements(Of Wordprocessing.Columns)().FirstOrDefault()
            If aColumns Is Nothing Then
                Return False
            End If

            If aColumns.ColumnCount Is Nothing OrElse 2 <> aColumns.ColumnCount.Value Then
                Return False
            End If
        Else
            Dim aSect As Wordprocessing.SectionProperties = WorkDocument.GetSectionProperties()
            If aSect Is Nothing Then
                Return False
            End If

            aColumns = aSect.Elements(Of Wordprocessing.Columns)().FirstOrDefault()
            If aColumns Is Nothing Then
                Return False
            End If

            If aColumns.ColumnCount Is Nothing OrElse 2 <> aColumns.ColumnCount.Value Then
                Return False
            End If
        End If

        Dim ansStartPara As Wordprocessing.Paragraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim ansEndPara As Wordprocessing.Paragraph = AnswerDocument.GetParagraph(MeanTextEnd, True, False, True)
        Dim paras2 As IEnumerable(Of Wordprocessing.Paragraph) = AnswerDocument.GetParagraphs()
        Dim ansBefore As Wordprocessing.Paragraph = paras2(paras2.IndexOf(ansStartPara) - 1)
        Dim ansAfter As Wordprocessing.Paragraph = paras2(paras2.IndexOf(ansEndPara) + 1)
        Dim ansbPara As Wordprocessing.ParagraphProperties = ansBefore.ParagraphProperties
        Dim ansbSect As Wordprocessing.SectionProperties = ansbPara.SectionProperties

        Dim aparaProp As New Wordprocessing.ParagraphProperties
        Dim ansaSect As New Wordprocessing.SectionProperties
        Dim ansColumns As New Wordprocessing.Columns()
        If ansAfter IsNot Nothing Then
            aparaProp = ansAfter.ParagraphProperties
            ansaSect = aparaProp.SectionProperties
        Else
            ansaSect = AnswerDocument.GetSectionProperties()
        End If

        ansColumns = ansaSect.Elements(Of Wordprocessing.Columns)().FirstOrDefault()

        ' The document grid is taken from the section before the block, so its line pitch and grid
        ' type must match the answer's, and the block's columns must match in spacing and
        ' separator line.
        Dim docgrid As Wordprocessing.DocGrid = bSect.Elements(Of Wordprocessing.DocGrid)().FirstOrDefault()
        Dim ansdocgrid As Wordprocessing.DocGrid = ansbSect.Elements(Of Wordprocessing.DocGrid)().FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(docgrid.LinePitch, ansdocgrid.LinePitch, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(docgrid.Type, ansdocgrid.Type, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(aColumns.Space, ansColumns.Space, Nothing) Then
            Return False
        End If
        If aColumns.Separator Is Nothing Then
            Return False 'could not confirm if Column Width and Spacing check box is on.
        End If
        If Not IsSameVal_OpenXmlSimpleType(aColumns.Separator, ansColumns.Separator, Nothing) Then
            Return False
        End If

        Return True

    End Function

End Class
