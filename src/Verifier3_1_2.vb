' Passes only when no direct body paragraph contains "そで" and at least one contains "袖"; the "そで"
' test runs first, so a document with both fails.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        If 0 < WorkDocument.Body.Elements(Of Paragraph).Count(Function(p) p.InnerText.Contains("そで")) Then
            Return False
        End If
        If 0 < WorkDocument.Body.Elements(Of Paragraph).Count(Function(p) p.InnerText.Contains("袖")) Then
            Return True
        End If
        Return False
    End Function

End Class
