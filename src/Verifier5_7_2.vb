' Passes when the page margins of the work and answer documents agree, as judged by
' ComparePageMargin with four zero arguments.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： SmartArtの挿入 ---
        Return Me.ComparePageMargin(Me.WorkDocument.PageMargin, Me.AnswerDocument.PageMargin, 0, 0, 0, 0)
    End Function
End Class
