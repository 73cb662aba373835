' Checks comment completion flags read from the CommentsEx part. The first entry must be marked
' done and the second must not be. WorkOfficeManager's last recorded status must also show
' comments, and any failed condition returns False at once.
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：文書に注釈 言及記号を挿入する
''' ファイル名：4_1_1.vb
''' </summary>
Public Class Verifier4_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        '指摘事項のコメント「完了」に印がついていること
        '指摘事項のコメント「完了」に印がついていないこと
        Dim commentsEx = WorkDocument.Document.
            MainDocumentPart.WordprocessingCommentsExPart.CommentsEx

        Dim foundFirstCommentEx = CType(commentsEx(0), Office2013.Word.CommentEx)

        If foundFirstCommentEx.Done.Value = False Then '1つ目のコメント
            Return False
        End If

        Dim foundSecondCommentEx = CType(commentsEx(1), Office2013.Word.CommentEx)

        If foundSecondCommentEx.Done.Value = True Then '2つ目のコメント
            Return False
        ElseIf WorkOfficeManager.LastStatus.ShowComments = False Then
            Return False
        End If

        Return True
    End Function
End Class
