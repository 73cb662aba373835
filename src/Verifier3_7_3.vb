' Passes only when a template file with the fixed name exists in the current user's Documents
' folder; the file itself is never opened.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_7_3
''' </summary>
Public Class Verifier3_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetFileName As String = "研修案内のひな型.dotx"

    ''' <summary>
    ''' オーバーライド元: AbstractOpenXmlDocumentVerifier
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' The path is joined with a backslash separator, which assumes Windows-style paths.
        Dim Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) + "\" + TargetFileName


        If System.IO.File.Exists(Path) = False Then
            Return False
        End If

        Return True
    End Function

End Class
