' Checks that four body paragraphs, each found by a fixed text fragment, have an endnote reference
' in the run right after the run ending with that fragment. The referenced work endnote must also
' match the answer's by RunStyle count and trimmed text. IsSameEndnote does the per-paragraph
' comparison, and GetEndnote resolves a reference id against the endnotes part.
' IsNeedMistakeCheckAtReal is overridden to True, and VerifyInnerMistake rejects a work document
' whose main part holds any FootnoteReference.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_7_5
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetBeforeFootNoteText As String = "3名まで"
    Private Const TargetFootNoteText = "両親または兄弟姉妹"
    ''' <summary>
    ''' Each fragment serves twice: to find the paragraph and as the suffix that the run before the
    ''' endnote reference must end with.
    ''' </summary>
    Private Shared ReadOnly TargetParagraphTexts As New List(Of String) From
    {
"とき体に有害な物質があればそれを解毒",
"われています。青（緑）色の食材は、肝臓の血の巡りを促し、代謝を助けます。疲労回復、免疫力",
"塩味はただの塩味に加え、ミネラル",
"気軽に普段の生活に医食同源の考え方を取り入れることで、サプリメント"
}

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText In TargetParagraphTexts
            Dim workParagraph = WorkDocument.GetParagraph(targetText, True, False, True)
            Dim answerParagraph = AnswerDocument.GetParagraph(targetText, True, False, True)

            ' The answer paragraph is passed without a Nothing check and IsSameEndnote
            ' dereferences it, so each fragment must be found in the answer document.
            If workParagraph Is Nothing OrElse Not IsSameEndnote(workParagraph, answerParagraph, targetText) Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' Descendants searches the whole main document tree, so a footnote reference anywhere,
        ' tables included, fails the check.
        Dim workFootnoteReferences = WorkDocument.Document.MainDocumentPart.RootElement.Descendants(Of FootnoteReference)
        If workFootnoteReferences.Count > 0 Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameEndnote(workParagraph As Paragraph, answerParagraph As Paragraph, beforeEndnoteText As String) As Boolean
        'The runs which have begin footNoteText
        Dim workWithBeginFootNoteTextRuns = workParagraph.Elements(Of Run)
        Dim answerWithBeginFootNoteTextRuns = answerParagraph.Elements(Of Run)

        ' Only each run's first Text element is examined, and the earliest run whose text ends
        ' with the fragment is taken; a fragment split across runs or Text elements is not
        ' matched.
        Dim workRun = workWithBeginFootNoteTextRuns.Where(Function(t) t.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso t.Elements(Of Text).FirstOrDefault.Text.EndsWith(beforeEndnoteText)).FirstOrDefault
        Dim answerRun = answerWithBeginFootNoteTextRuns.Where(Function(t) t.Elements(Of Text).FirstOrDefault IsNot Nothing AndAlso t.Elements(Of Text).FirstOrDefault.Text.EndsWith(beforeEndnoteText)).FirstOrDefault
        If workRun Is Nothing Then
            Return False
        Else
            ' The index serves to reach the run immediately after the matched one, where the
            ' endnote reference is expected.
            Dim workRunIndex = workWithBeginFootNoteTextRuns.IndexOf(workRun)
            Dim answerRunIndex = answerWithBeginFootNoteTextRuns.IndexOf(answerRun)

            If workWithBeginFootNoteTextRuns(workRunIndex + 1) Is Nothing Then
                Return False
            Else
                Dim workEndnoteRun = workWithBeginFootNoteTextRuns(workRunIndex + 1)
                ' The reference must sit in that very next run; a reference separated by any other
                ' run fails.
                Dim workEndnoteReference = workEndnoteRun.Elements(Of EndnoteReference).FirstOrDefault
                If workEndnoteReference Is Nothing Then
                    Return False
                Else
                    Dim answerEndnoteRun = answerWithBeginFootNoteTextRuns(answerRunIndex + 1)
                    Dim answerEndnoteReference = answerEndnoteRun.Elements(Of EndnoteReference).FirstOrDefault

                    ' Ids are read from each document's own reference and resolved in that
                    ' document, so the work and answer ids need not be equal.
                    Dim workEndnote = GetEndnote(WorkDocument, CInt(workEndnoteReference.Id.Value))
                    Dim answerEndnote = GetEndnote(AnswerDocument, CInt(answerEndnoteReference.Id.Value))

                    If workEndnote Is Nothing Then
                        Return False
                    ElseIf answerEndnote.Descendants(Of RunStyle).Count <> workEndnote.Descendants(Of RunStyle).Count Then
                        Return False
                    ElseIf workEndnote.InnerText.Trim <> answerEndnote.InnerText.Trim Then
                        Return False
                    End If
                End If

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the document has no endnotes part or no Endnotes root; otherwise
    ''' returns the first endnote whose Id equals id, or Nothing if none does.
    ''' </summary>
    Protected Function GetEndnote(document As Zalrovan.Mos.Mos2019.Core.WordprocessingDocument, id As Integer) As Endnote
        Dim endnotesPart = document.Document.MainDocumentPart.EndnotesPart

        If endnotesPart Is Nothing Then
            Return Nothing
        End If

        Dim endnotes = endnotesPart.Endnotes

        If endnotes Is Nothing Then
            Return Nothing
        End If

        Return endnotes.Elements(Of Endnote).Where(Function(e) e.Id.Value = id).FirstOrDefault
    End Function

End Class
