' Checks a tracked edit in the paragraph that contains the target phrase. The work paragraph must
' hold an insertion and a deletion with the expected text. Its previous paragraph must read the
' same as the answer's. Revision tracking must also be turned off. Each step returns False at the
' first mismatch.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "バランスのよい"

    Private Const AnswerInsertText As String = "食事"

    Private Const AnswerDeleteText As String = "献立"

    Protected Overrides Function VerifyInner() As Boolean
        ' 挿入された変更履歴を確認する.
        Dim insRun = Me.WorkDocument.GetParagraph(TargetText, True, False, True)?.Descendants(Of InsertedRun)().FirstOrDefault()
        ' Count() counts the inserted run's child elements, so exactly one child is required.
        If insRun Is Nothing OrElse Not insRun.Count() = 1 Then
            Return False
        End If

        ' The inserted text may be the word alone or the whole phrase ending in that word.
        If Not insRun.InnerText.Equals(AnswerInsertText) And Not insRun.InnerText.Equals("バランスのよい食事") Then
            Return False
        End If

        ' 直前の段落の文字列を確認する.
        Dim workPrevPara = Me.WorkDocument.GetParagraph(TargetText, True, False, True).PreviousSibling(Of Paragraph)()
        If workPrevPara Is Nothing Then
            Return False
        End If

        Dim answerPrevPara = Me.AnswerDocument.GetParagraph(TargetText, True, False, True).PreviousSibling(Of Paragraph)()
        If Not workPrevPara.InnerText.Equals(answerPrevPara.InnerText) Then
            Return False
        End If

        ' 削除された変更履歴を確認する.
        Dim delRun = Me.WorkDocument.GetParagraph(TargetText, True, False, True).Descendants(Of DeletedRun)().FirstOrDefault()
        If delRun Is Nothing OrElse Not delRun.Count() = 1 Then
            Return False
        End If

        If Not delRun.InnerText.Equals(AnswerDeleteText) And Not delRun.InnerText.Equals("バランスのよい献立") Then
            Return False
        End If

        ' 変更履歴の記録が解除されていることを確認する.
        Dim workSettings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
        If workSettings Is Nothing Then
            Return False
        End If

        ' A TrackRevisions element in the settings means tracking is still on, which fails the
        ' check.
        Dim trackRev = workSettings.Elements(Of TrackRevisions)().FirstOrDefault()
        If trackRev IsNot Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
