' Checks the comments in the work document. A comments part must exist and hold as many comments
' as the answer document's, and each comment's text must equal the answer comment at the same
' position. After that, no extended comment entry in the work document may be marked done.
Imports DocumentFormat.OpenXml.Office2013.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_3
    Inherits AbstractWordprocessingDocumentVerifier
    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart Is Nothing Then
            Return False
        End If

        ' コメントの確認
        Dim workComments As Comments = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart.Comments
        If workComments Is Nothing Then
            Return False
        End If

        Dim answerComments As Comments = AnswerDocument.Document.MainDocumentPart.WordprocessingCommentsPart.Comments
        If workComments.Count <> answerComments.Count Then
            Return False
        End If

        Dim commentIndex = 0

        For Each workComment As Comment In workComments
            ' Comments are paired by position, so a different order fails even when the same texts
            ' exist.
            Dim answerComment As Comment = answerComments.ElementAtOrDefault(commentIndex)

            If workComment.InnerText <> answerComment.InnerText Then
                Return False
            End If

            commentIndex += 1
        Next

        ' コメントの処理済みの確認
        Dim workCommentsEx As CommentsEx = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsExPart.CommentsEx

        For Each dataItem As CommentEx In workCommentsEx
            ' Any comment marked as done fails the check, so every comment must remain open.
            If dataItem.Done.Value Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
