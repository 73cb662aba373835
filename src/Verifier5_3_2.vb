' Finds the drawing named 波線 3 in both the work and the answer document. The work drawing's
' outline must have the answer's width and an explicit RGB solid-fill colour equal to the
' answer's. GetDrawingbyName supplies the drawing for each document, and the first Outline found
' anywhere inside it is the one compared.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 指定された図形の輪郭が、標準の色、太さの実線か
''' </summary>
Public Class Verifier5_3_2
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetDrawingText As String = "波線 3"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetDrawingbyName(WorkDocument, TargetDrawingText)
        Dim ansDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetDrawingbyName(AnswerDocument, TargetDrawingText)

        If workDrawing Is Nothing Then
            Return False '図が見つからない
        End If

        ' Descendants searches the whole drawing, so if the drawing holds several shapes, the
        ' first outline in document order is the one used.
        Dim workOutline As DocumentFormat.OpenXml.Drawing.Outline = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault

        Dim ansOutline As DocumentFormat.OpenXml.Drawing.Outline = ansDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault

        If workOutline Is Nothing Then
            Return False
        End If

        '太さの判定
        If Not IsSameVal_OpenXmlSimpleType(workOutline.Width, ansOutline.Width, Nothing) Then
            Return False
        End If

        ' The colour must be an explicit RGB value in a solid fill. A scheme colour leaves
        ' RgbColorModelHex empty and fails, as does an outline with no solid fill.
        Dim workSolidFill As DocumentFormat.OpenXml.Drawing.SolidFill = workOutline.Elements(Of DocumentFormat.OpenXml.Drawing.SolidFill).FirstOrDefault

        Dim ansSolidFill As DocumentFormat.OpenXml.Drawing.SolidFill = ansOutline.Elements(Of DocumentFormat.OpenXml.Drawing.SolidFill).FirstOrDefault
        '色の判定
        If workSolidFill?.RgbColorModelHex Is Nothing Then
            Return False

        End If
        If Not IsSameVal_OpenXmlSimpleType(workSolidFill.RgbColorModelHex.Val, ansSolidFill.RgbColorModelHex.Val, Nothing) Then
            Return False

        End If

        Return True
    End Function

    Public Function GetDrawingbyName(ByVal document As WordprocessingDocument, ByVal name As String) As DocumentFormat.OpenXml.Wordprocessing.Drawing
        Dim colDrawings As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Drawing) = document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)
        Dim getDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = Nothing

        For Each drawingItem As DocumentFormat.OpenXml.Wordprocessing.Drawing In colDrawings
            ' Only the first DocProperties inside each drawing supplies the name that is matched.
            Dim docProperties As DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties = drawingItem.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault

            If docProperties Is Nothing Then
                Continue For
            End If

            ' String.Equals is ordinal and case-sensitive, so the name must match exactly,
            ' including the space before 3. The first matching drawing in body order is returned,
            ' or Nothing when none matches.
            If name.Equals(CType(docProperties.Name, String)) Then
                getDrawing = drawingItem
                Exit For
            End If
        Next

        Return getDrawing
    End Function

End Class
