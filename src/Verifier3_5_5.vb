' Passes only when the work document's subtitle exists and equals the answer document's subtitle
' as an exact string.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim WorkSubTitle As String = WorkDocument.SubTitle
        Dim AnswerSubTitle As String = AnswerDocument.SubTitle

        ' A missing work subtitle fails even when the answer's is missing too.
        If WorkSubTitle Is Nothing Then
            Return False
        End If

        Return WorkSubTitle.Equals(AnswerSubTitle)
    End Function

End Class
