' Passes when the picture found by file name carries an artistic film grain effect.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_3_2
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const PictureName As String = "img_02.jpg"

	Protected Overrides Function VerifyInner() As Boolean

		Dim workDrawing = Me.WorkDocument.GetDrawing(PictureName)
		If workDrawing Is Nothing Then Return False
		' The effect may sit at any depth under the drawing; no effect settings are compared.
		If workDrawing.Descendants(Of ArtisticFilmGrain)().FirstOrDefault() Is Nothing Then Return False

		Return True
	End Function
End Class
