' Checks that the text box holding the target paragraph in the work document matches the answer
' document's text box. It compares the two paragraph by paragraph, then run by run, by index
' position. Each paragraph must have the same text and the same number of runs. Where a run holds
' a symbol character, its character code and font must also match. The first mismatch returns
' False; otherwise the result is True.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "メール：waado-school@example.com"


    Protected Overrides Function VerifyInner() As Boolean

        ' A missing work paragraph fails the check at once; the answer paragraph is looked up the
        ' same way.
        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then Return False
        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

        ' Only the first TextBoxInfo2 under the located paragraph is used, so the check is tied to
        ' the drawing anchored in that paragraph.
        Dim workTextBoxInfo = workParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.TextBoxInfo2)().FirstOrDefault()
        Dim answerTextBoxInfo = answerParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.TextBoxInfo2)().FirstOrDefault()
        If workTextBoxInfo Is Nothing Then Return False

        Dim workTextBoxContent = workTextBoxInfo.Elements(Of TextBoxContent)().FirstOrDefault()
        Dim answerTextBoxContent = answerTextBoxInfo.Elements(Of TextBoxContent)().FirstOrDefault()

        ' Equal paragraph counts let ElementAtOrDefault on the answer side find a paragraph at
        ' every index the loop visits.
        If workTextBoxContent.Elements(Of Paragraph)().Count() <> answerTextBoxContent.Elements(Of Paragraph)().Count() Then Return False

        For index = 0 To workTextBoxContent.Elements(Of Paragraph)().Count() - 1

            Dim workParagraphInTextBox = workTextBoxContent.Elements(Of Paragraph)().ElementAtOrDefault(index)
            Dim answerParagraphInTextBox = answerTextBoxContent.Elements(Of Paragraph)().ElementAtOrDefault(index)

            ' Equal text alone does not settle symbols, so these are compared run by run below.
            If Not answerParagraphInTextBox.InnerText.Equals(workParagraphInTextBox.InnerText) Then Return False

            Dim workRuns = workParagraphInTextBox.Elements(Of Run)()
            Dim answerRuns = answerParagraphInTextBox.Elements(Of Run)()
            ' Runs are paired by position, so the run counts must match first.
            If workRuns.Count() <> answerRuns.Count() Then Return False

            For runIndex = 0 To answerRuns.Count() - 1
                Dim workSymbolChar = workRuns.ElementAtOrDefault(runIndex).Elements(Of SymbolChar)().FirstOrDefault()
                Dim answerSymbolChar = answerRuns.ElementAtOrDefault(runIndex).Elements(Of SymbolChar)().FirstOrDefault()

                ' In VB And binds tighter than Or, so this fails exactly when one run has a symbol
                ' and the other has none.
                If workSymbolChar Is Nothing And answerSymbolChar IsNot Nothing Or workSymbolChar IsNot Nothing And answerSymbolChar Is Nothing Then Return False

                If answerSymbolChar IsNot Nothing Then

                    ' Both the character code and the symbol font must match, because the same
                    ' code can show different glyphs in different fonts.
                    If Not answerSymbolChar.[Char].Value.Equals(workSymbolChar.[Char].Value) Then Return False
                    If Not answerSymbolChar.Font.Value.Equals(workSymbolChar.Font.Value) Then Return False

                End If
            Next
        Next

        Return True
    End Function
End Class
