' Checks the paragraph that contains the target text: the first inline content control in the
' worked document must carry exactly the same text as the one in the model answer.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_1_3
       Inherits AbstractWordprocessingDocumentVerifier

       Private Const TargetText As String = "高まります。"

       Protected Overrides Function VerifyInner() As Boolean

           'Wordの段落を取得
           Dim workP = WorkDocument.GetParagraph(TargetText, True, False, True)
           If (workP Is Nothing) Then Return False
           Dim workSdt = workP.Elements(Of SdtRun)().FirstOrDefault()
           ' A missing paragraph or content control in the worked document fails the check at
           ' once.
           If (workSdt Is Nothing) Then Return False

           'モデルの段落を取得
           Dim answerP = AnswerDocument.GetParagraph(TargetText, True, False, True)
           Dim answerSdt = answerP.Elements(Of SdtRun)().FirstOrDefault()

           '比較
           If (workSdt.InnerText <> answerSdt.InnerText) Then Return False

           Return True
       End Function

   End Class
