' Passes only when every text in TargetTexts still has a matching paragraph in the work document;
' the first text without one fails the check.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_2
    Inherits AbstractWordprocessingDocumentVerifier
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)(New String() {
                                                                            "大きな喝采を浴びます。",
                                                                            "テレビ中継などで"
                                                                        })

    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText As String In TargetTexts
            If WorkDocument.GetParagraph(targetText, True, False, True) Is Nothing Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
