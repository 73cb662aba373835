' Passes only when every sentence in TargetTexts is found in a paragraph of the work document; the
' answer document is not consulted, and the first missing sentence returns False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetTexts As List(Of String) =
        New List(Of String) From {"無理のない範囲で楽しく活動できるPTAを目指しています。以下に各部、委員会の主な活動をご紹介します。保護者の皆様はご参加くださいますようお願い申し上げます。",
                                 "学年部全体で部長、副部長、書記、会計を選出します。月一回程度の運営委員会に出席します。さまざまな保護者の方、担任の先生と接する機会が増えますので、クラス全体の様子また学校全体の様子がよく分かるようになります。"}

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： 学校文書の作成  ---
        For Each targetText As String In Verifier5_6_1.TargetTexts
            ' The sentences are searched one at a time, so their order in the document is not
            ' compared.
            Dim para = Me.WorkDocument.GetParagraph(targetText, True, False, True)
            If para Is Nothing Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
