' Checks the indentation of the paragraphs that follow the headings "生パスタ" and "チーズ", comparing
' the work document with the answer document. GetCandidacyParagraphs finds those headings in order
' and collects the element after each one. VerifyInner then compares six indentation values pair
' by pair and stops at the first mismatch. VerifyInnerMistake fails separately when any paragraph
' matched by one of three listed texts carries indentation at all.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_3_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Order matters: GetCandidacyParagraphs looks for the second text only after the first has
    ''' been found.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)() From {"生パスタ", "チーズ"}

    ''' <summary>
    ''' Adds "おもなメニュー" to the two headings; only VerifyInnerMistake uses this list.
    ''' </summary>
    Private Shared ReadOnly MistakeTexts As List(Of String) = New List(Of String)() From {"生パスタ", "チーズ", "おもなメニュー"}

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim candidacyParagraphsAtWork As List(Of Paragraph) = Me.GetCandidacyParagraphs(Me.WorkDocument)

        ' Nothing means the work document lacks one of the headings in the expected order.
        If candidacyParagraphsAtWork Is Nothing Then
            Return False
        End If

        Dim candidacyParagraphsAtAnswer As List(Of Paragraph) = Me.GetCandidacyParagraphs(Me.AnswerDocument)

        If candidacyParagraphsAtWork.Count <> candidacyParagraphsAtAnswer.Count Then
            Return False
        End If

        ' Pairs are compared by position: first the paragraph after "生パスタ" with its answer
        ' counterpart, then the one after "チーズ".
        For i As Integer = 0 To candidacyParagraphsAtAnswer.Count - 1
            Dim paraAtWork As Paragraph = candidacyParagraphsAtWork(i)
            Dim paraAtAnswer As Paragraph = candidacyParagraphsAtAnswer(i)
            Dim prAtWork As ParagraphProperties = paraAtWork.ParagraphProperties

            ' The work paragraph must carry explicit paragraph properties and an Indentation
            ' element; the answer side is read without these checks.
            If prAtWork Is Nothing Then
                Return False
            End If

            Dim prAtAnswer As ParagraphProperties = paraAtAnswer.ParagraphProperties
            Dim indentationAtWork As Indentation = prAtWork.Indentation

            If indentationAtWork Is Nothing Then
                Return False
            End If

            Dim indentationAtAnswer As Indentation = prAtAnswer.Indentation

            ' Each attribute goes through the base helper with Nothing as the third argument. Both
            ' the twips-based values (Left, Right, FirstLine) and the character-unit values
            ' (LeftChars, RightChars, FirstLineChars) take part.
            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(indentationAtWork.Left, indentationAtAnswer.Left, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(indentationAtWork.LeftChars, indentationAtAnswer.LeftChars, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(indentationAtWork.Right, indentationAtAnswer.Right, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(indentationAtWork.RightChars, indentationAtAnswer.RightChars, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(indentationAtWork.FirstLineChars, indentationAtAnswer.FirstLineChars, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(indentationAtWork.FirstLine, indentationAtAnswer.FirstLine, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function

    '誤字・脱字のみのチェック
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' Returns False as soon as one listed paragraph has an Indentation element, whatever its
        ' values. Paragraphs that are not found or have no properties are skipped, so the result
        ' is True only when none of them is indented.
        For Each mistakeText As String In Verifier2_3_6.MistakeTexts
            ' A Nothing result means the text was not matched under the Core lookup's flag
            ' settings.
            Dim paraAtWork As Paragraph = Me.WorkDocument.GetParagraph(mistakeText, False, False, True)

            If paraAtWork Is Nothing Then
                Continue For
            End If

            Dim prAtWork As ParagraphProperties = paraAtWork.ParagraphProperties

            If prAtWork Is Nothing Then
                Continue For
            End If

            Dim indentationAtWork As Indentation = prAtWork.Indentation

            If indentationAtWork Is Nothing Then
                Continue For
            End If

            Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Advances through TargetTexts only on an exact InnerText match, so "チーズ" appearing before
    ''' "生パスタ" is not counted. For each match, the next sibling element is taken and cast to
    ''' Paragraph, which throws if there is no sibling or if the sibling is a table.
    ''' </summary>
    Private Function GetCandidacyParagraphs(document As WordprocessingDocument) As List(Of Paragraph)
        Dim paragraphs = document.GetParagraphs()
        Dim indexTargetTexts As Integer = 0
        Dim candidacyParagraphs As List(Of Paragraph) = New List(Of Paragraph)()

        For Each para As Paragraph In paragraphs

            If Verifier2_3_6.TargetTexts(indexTargetTexts).Equals(para.InnerText) Then
                indexTargetTexts += 1
                candidacyParagraphs.Add(CType(para.ElementsAfter().First(), Paragraph))
            End If

            ' Stopping once both headings are found keeps indexTargetTexts from indexing past the
            ' end of TargetTexts on the next paragraph.
            If indexTargetTexts = Verifier2_3_6.TargetTexts.Count Then
                Exit For
            End If
        Next

        ' Fewer than two matches, e.g. only "生パスタ" present, return Nothing rather than a partial
        ' list.
        If candidacyParagraphs.Count <> Verifier2_3_6.TargetTexts.Count Then
            Return Nothing
        End If

        Return candidacyParagraphs
    End Function
End Class
