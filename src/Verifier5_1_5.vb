' Passes when the work document has as many endnotes and as many footnotes as the answer document;
' only the counts are compared, so note text and placement never affect the result.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： 文書の作成 ---
        ' Endnote, Footnote が同じであることを確認するは、
        ' それぞれの Endnote/Footnote が異なるか（数が異なるか）を見る.

        ' まず Endnote の数が異なっていないか確認する.
        Dim workEndNotes = Me.WorkDocument.GetEndNotes()
        Dim answerEndNotes = Me.AnswerDocument.GetEndNotes()
        If workEndNotes.Count <> answerEndNotes.Count Then
            Return False
        End If

        ' 次に Footnote の数が異なっていないか確認する.
        Dim workFootNotes = Me.WorkDocument.GetFootNotes()
        Dim answerFootNotes = Me.AnswerDocument.GetFootNotes()
        If workFootNotes.Count <> answerFootNotes.Count Then
            Return False
        End If

        ' Reaching here means both counts matched, and zero notes on each side counts as a match.
        Return True
    End Function
End Class
