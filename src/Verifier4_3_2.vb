' Verifies that the paragraph found by TargetText contains an inline content control whose full
' inner text equals that of the first inline content control in the answer document's matching
' paragraph.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：コードを含めてコンテンツを挿入する
''' ファイル名：4_3_2.vb
''' </summary>
Public Class Verifier4_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "血圧の測り方"

    Protected Overrides Function VerifyInner() As Boolean
        '操作対象範囲内にあるコンテンツコントロールを定義します
        Dim paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If paragraph Is Nothing Then Return False

        ' Only direct SdtRun children count, so a block-level control or one nested in another
        ' element is not found.
        Dim workSdtContent As SdtRun = paragraph.Elements(Of SdtRun).FirstOrDefault
        If workSdtContent Is Nothing Then Return False

        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        Dim answerSdtContent As SdtRun = answerParagraph.Elements(Of SdtRun).FirstOrDefault

        'コンテンツコントロールに保存された日付が異なっていたらNG
        If workSdtContent.InnerText <> answerSdtContent.InnerText Then Return False

        Return True
    End Function

End Class
