' Passes when the picture named "Picture 26" in the work document carries an artistic-effect
' marker nested under an image effect. A missing picture, effect or marker fails.
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Linq

Public Class Verifier5_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim wkPic As Picture = WorkDocument.GetPicture("Picture 26")

        Dim wkArtMark As ArtisticMarker = GetArtisticMarker(wkPic)

        If wkArtMark Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing at the first missing level, so the caller needs only one null check.
    ''' </summary>
    Private Function GetArtisticMarker(pic As Picture) As ArtisticMarker
        If pic Is Nothing Then
            Return Nothing
        End If
        Dim imEffect As ImageEffect = pic.Descendants(Of ImageEffect).FirstOrDefault()
        If imEffect Is Nothing Then
            Return Nothing
        End If
        Return imEffect.Descendants(Of ArtisticMarker).FirstOrDefault()
    End Function

End Class
