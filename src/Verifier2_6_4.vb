' Passes only when the work document's section properties include a TitlePage element and its
' settings hold no EvenAndOddHeaders element.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        'セクション内の設定を検証する
        Dim workSectionProperties = WorkDocument.GetSectionProperties()
        ' Only the presence of TitlePage is tested; its Val attribute is never read.
        If workSectionProperties.Elements(Of TitlePage).FirstOrDefault Is Nothing Then
            Return False
        End If

        '文書内の設定を検証する
        Dim workSettings = WorkDocument.Settings.Base
        If workSettings.Elements(Of EvenAndOddHeaders).Count > 0 Then
            Return False
        End If

        Return True
    End Function

End Class
