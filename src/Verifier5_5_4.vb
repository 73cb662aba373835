' Checks shading around one target sentence by comparing the paragraph formatting of the paragraph
' that contains the sentence and of its immediate neighbours in both documents.
' GetAroundParagraphByText builds a three-slot list of the previous, matching and next paragraph,
' keeping Nothing in empty slots so that slot indexes line up between the documents. VerifyInner
' pairs the slots and hands each pair to IsSameParagraphProperties, which compares justification
' and then passes mark formatting to IsSameParagraphMarkRunProperties. Each helper follows the
' same pattern: a property present on one side only fails, a property present on both sides has
' its values compared, and a property absent on both sides passes.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "標準体重×カロリー値＝一日に必要なカロリー"

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： 文字の網掛け ---
        Dim paras1 = Me.GetAroundParagraphByText(Me.WorkDocument, TargetText, True)
        Dim paras2 = Me.GetAroundParagraphByText(Me.AnswerDocument, TargetText, True)
        ' A target sentence missing from the work document fails the check at once.
        If paras1 Is Nothing Then
            Return False
        End If

        ' A non-Nothing list always holds three slots, so i runs from 0 to 2: previous, target,
        ' next.
        For i = 0 To paras1.Count - 1
            Dim p1 = paras1(i)
            Dim p2 = paras2(i)

            If p1 Is Nothing Xor p2 Is Nothing Then
                Return False
            End If

            ' Both slots are empty when the target is the first or last paragraph in both
            ' documents, and that counts as a match.
            If p1 Is Nothing And p2 Is Nothing Then
                Continue For
            End If

            Dim pp1 = p1.ParagraphProperties
            Dim pp2 = p2.ParagraphProperties

            If pp1 Is Nothing Xor pp2 Is Nothing Then
                Return False
            End If

            ' Paragraphs without properties on both sides are treated as equal.
            If pp1 IsNot Nothing AndAlso pp2 IsNot Nothing Then
                If Not Me.IsSameParagraphProperties(pp1, pp2) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when no paragraph matches the text; otherwise returns a three-element list
    ''' in document order, with Nothing in place of a missing previous or next sibling paragraph.
    ''' </summary>
    Private Function GetAroundParagraphByText(ByVal document As WordprocessingDocument, ByVal text As String, ByVal isLike As Boolean) As List(Of Paragraph)
        Dim list As New List(Of Paragraph)
        Dim para = document.GetParagraph(text, isLike, False, True)

        If para Is Nothing Then
            Return Nothing
        End If

        ' Siblings are looked up by Paragraph type only, so a table between paragraphs is passed
        ' over to reach the nearest paragraph.
        If para.PreviousSibling(Of Paragraph) Is Nothing Then
            list.Add(Nothing)
        Else
            list.Add(para.PreviousSibling(Of Paragraph))
        End If

        list.Add(para)

        If para.NextSibling(Of Paragraph) Is Nothing Then
            list.Add(Nothing)
        Else
            list.Add(para.NextSibling(Of Paragraph))
        End If

        Return list
    End Function

    ''' <summary>
    ''' Compares justification first and then the paragraph mark run properties; the first
    ''' difference returns False.
    ''' </summary>
    Private Function IsSameParagraphProperties(ByVal workParagraphProperties As ParagraphProperties, ByVal answerParagraphProperties As ParagraphProperties) As Boolean
        If workParagraphProperties.Justification Is Nothing Xor answerParagraphProperties.Justification Is Nothing Then
            Return False
        End If

        If workParagraphProperties.Justification IsNot Nothing AndAlso answerParagraphProperties.Justification IsNot Nothing Then
            If Not Me.IsSameVal_OpenXmlSimpleType(workParagraphProperties.Justification.Val, answerParagraphProperties.Justification.Val, Nothing) Then
                Return False
            End If
        End If

        If workParagraphProperties.ParagraphMarkRunProperties Is Nothing Xor answerParagraphProperties.ParagraphMarkRunProperties Is Nothing Then
            Return False
        End If

        If workParagraphProperties.ParagraphMarkRunProperties IsNot Nothing AndAlso answerParagraphProperties.ParagraphMarkRunProperties IsNot Nothing Then
            If Not Me.IsSameParagraphMarkRunProperties(workParagraphProperties.ParagraphMarkRunProperties, answerParagraphProperties.ParagraphMarkRunProperties) Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Function IsSameParagraphMarkRunProperties(ByVal workPMRPr As ParagraphMarkRunProperties, ByVal answerPMRPr As ParagraphMarkRunProperties) As Boolean
        ' Bold is compared by presence only; its value is not read.
        Dim bd1 = workPMRPr.Elements(Of Bold)().FirstOrDefault()
        Dim bd2 = answerPMRPr.Elements(Of Bold)().FirstOrDefault()
        If bd1 Is Nothing Xor bd2 Is Nothing Then
            Return False
        End If

        Dim clr1 = workPMRPr.Elements(Of Color)().FirstOrDefault()
        Dim clr2 = answerPMRPr.Elements(Of Color)().FirstOrDefault()
        If clr1 Is Nothing Xor clr2 Is Nothing Then
            Return False
        End If

        ' Colour must agree on all three of the direct value, the theme colour and the theme
        ' shade.
        If clr1 IsNot Nothing AndAlso clr2 IsNot Nothing Then
            If Not Me.IsSameVal_OpenXmlSimpleType(clr1.Val, clr2.Val, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(clr1.ThemeColor, clr2.ThemeColor, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(clr1.ThemeShade, clr2.ThemeShade, Nothing) Then
                Return False
            End If
        End If

        Dim sz1 = workPMRPr.Elements(Of FontSize)().FirstOrDefault()
        Dim sz2 = answerPMRPr.Elements(Of FontSize)().FirstOrDefault()
        If sz1 Is Nothing Xor sz2 Is Nothing Then
            Return False
        End If

        If sz1 IsNot Nothing AndAlso sz2 IsNot Nothing Then
            If Not Me.IsSameVal_OpenXmlSimpleType(sz1.Val, sz2.Val, Nothing) Then
                Return False
            End If
        End If

        Dim u1 = workPMRPr.Elements(Of Underline)().FirstOrDefault()
        Dim u2 = answerPMRPr.Elements(Of Underline)().FirstOrDefault()
        If u1 Is Nothing Xor u2 Is Nothing Then
            Return False
        End If

        ' Underline style and underline colour must both agree.
        If u1 IsNot Nothing AndAlso u2 IsNot Nothing Then
            If Not Me.IsSameVal_OpenXmlSimpleType(u1.Val, u2.Val, Nothing) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(u1.Color, u2.Color, Nothing) Then
                Return False
            End If
        End If

        Return True
    End Function
End Class
