' Verifies a picture inserted into the work document by reading both its drawing markup and its
' stored SVG image. Two acceptance patterns exist, and the answer passes when either holds. Both
' patterns require the first run of Paragraphs(1) to hold exactly one drawing whose non-visual
' name matches the answer's. Both then parse the first image part of each document as XML and
' compare the stroke colour and stroke width of the SVG root's second child. Pattern A also needs
' the first child's text to equal the answer's. Pattern B instead needs that text to contain
' MeanSVGEffect, and the drawing must have no effect list.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Linq
Imports DocumentFormat.OpenXml.Packaging
Imports System.Xml
Imports DocumentFormat.OpenXml.Drawing.Pictures

Public Class Verifier4_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "◇月の美しさ"
    ''' <summary>
    ''' CSS-style class name that pattern B looks for inside the first child of the work SVG root.
    ''' It is tested as a substring, not as an equal value.
    ''' </summary>
    Private Const MeanSVGEffect As String = ".MsftOfcThm_Accent4_lumMod_60_lumOff_40_Stroke"

    Protected Overrides Function VerifyInner() As Boolean

        ' Pattern B is tried first, and pattern A only runs when B fails.
        If Not IsVerifyInnerPattern_B() Then
            If Not IsVerifyInnerPattern_A() Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function IsVerifyInnerPattern_A() As Boolean
        '解答が行われているべき段落に、挿入するように指示されている画像がある段落
        Dim wkTargetP As Paragraph = WorkDocument.Paragraphs(1).Source
        ' Only the first run of the paragraph is inspected, so the picture must sit in that run.
        Dim wkDrawingR As Run = wkTargetP.Elements(Of Run).FirstOrDefault()
        If wkDrawingR Is Nothing Then
            Return False
        End If

        Dim wkDrawings = wkDrawingR.Elements(Of Drawing)()
        ' Exactly one Drawing is required; a run with no drawing or with several drawings fails.
        If Not wkDrawings.Count.Equals(1) Then
            Return False
        End If
        Dim wkDrawing As Drawing = wkDrawings(0)

        Dim ansTargetP As Paragraph = AnswerDocument.Paragraphs(1).Source
        Dim ansDrawingR As Run = ansTargetP.Elements(Of Run).FirstOrDefault()
        Dim ansDrawing As Drawing = ansDrawingR.Elements(Of Drawing).FirstOrDefault()

        ' The first NonVisualDrawingProperties under the drawing carries the picture's Name.
        ' Comparing it with the answer's confirms that the same picture was inserted.
        Dim wkNVPR As NonVisualDrawingProperties = wkDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault()
        If wkNVPR Is Nothing Then
            Return False
        End If
        Dim ansNVPR As NonVisualDrawingProperties = ansDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(wkNVPR.Name, ansNVPR.Name, Nothing) Then
            Return False
        End If

        ' The first image part of each main document part is read, so the order of ImageParts
        ' decides which image is checked. XmlDocument.Load throws when that part is not
        ' well-formed XML.
        Dim workImagePart = WorkDocument.Document.MainDocumentPart.ImageParts(0)
        Dim answerImagePart = AnswerDocument.Document.MainDocumentPart.ImageParts(0)

        Dim workDoc As XmlDocument = New XmlDocument()
        workDoc.Load(workImagePart.GetStream())
        Dim answerDoc As XmlDocument = New XmlDocument()
        answerDoc.Load(answerImagePart.GetStream())

        ' GetElementsByTagName matches the qualified name "svg", and only the first match is used.
        ' Its first child is compared by text and its second child by attributes.
        Dim workSVG As XmlNodeList = workDoc.GetElementsByTagName("svg")
        Dim answerSVG As XmlNodeList = answerDoc.GetElementsByTagName("svg")

        ' Pattern A demands that the whole inner text of the first child equal the answer's
        ' exactly.
        If Not answerSVG(0).ChildNodes(0).InnerText.Equals(workSVG(0).ChildNodes(0).InnerText) Then
            Return False
        End If
        ' The second child's stroke value must equal the answer's character for character, so an
        ' equivalent colour written differently does not match.
        If Not workSVG(0).ChildNodes(1).Attributes().ItemOf("stroke").Value.Equals(answerSVG(0).ChildNodes(1).Attributes().ItemOf("stroke").Value) Then
            Return False
        End If

        If Not workSVG(0).ChildNodes(1).Attributes().ItemOf("stroke-width").Value.Equals(answerSVG(0).ChildNodes(1).Attributes().ItemOf("stroke-width").Value) Then
            Return False
        End If
        Return True
    End Function

    Private Function IsVerifyInnerPattern_B() As Boolean
        '解答が行われているべき段落に、挿入するように指示されている画像がある段落
        Dim wkTargetP As Paragraph = WorkDocument.Paragraphs(1).Source
        Dim wkDrawingR As Run = wkTargetP.Elements(Of Run).FirstOrDefault()
        If wkDrawingR Is Nothing Then
            Return False
        End If

        Dim wkDrawings = wkDrawingR.Elements(Of Drawing)()
        If Not wkDrawings.Count.Equals(1) Then
            Return False
        End If
        Dim wkDrawing As Drawing = wkDrawings(0)

        Dim ansTargetP As Paragraph = AnswerDocument.Paragraphs(1).Source
        Dim ansDrawingR As Run = ansTargetP.Elements(Of Run).FirstOrDefault()
        Dim ansDrawing As Drawing = ansDrawingR.Elements(Of Drawing).FirstOrDefault()

        Dim wkNVPR As NonVisualDrawingProperties = wkDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault()
        If wkNVPR Is Nothing Then
            Return False
        End If
        Dim ansNVPR As NonVisualDrawingProperties = ansDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(wkNVPR.Name, ansNVPR.Name, Nothing) Then
            Return False
        End If

        Dim workImagePart = WorkDocument.Document.MainDocumentPart.ImageParts(0)
        Dim answerImagePart = AnswerDocument.Document.MainDocumentPart.ImageParts(0)
        Dim workDoc As XmlDocument = New XmlDocument()
        workDoc.Load(workImagePart.GetStream())
        Dim answerDoc As XmlDocument = New XmlDocument()
        answerDoc.Load(answerImagePart.GetStream())

        Dim workSVG As XmlNodeList = workDoc.GetElementsByTagName("svg")
        Dim answerSVG As XmlNodeList = answerDoc.GetElementsByTagName("svg")

        ' Pattern B accepts any first-child text that contains the class name, rather than
        ' requiring the answer's exact text.
        If Not workSVG(0).ChildNodes(0).InnerText.Contains(MeanSVGEffect) Then
            Return False
        End If
        If Not workSVG(0).ChildNodes(1).Attributes().ItemOf("stroke").Value.Equals(answerSVG(0).ChildNodes(1).Attributes().ItemOf("stroke").Value) Then
            Return False
        End If

        If Not workSVG(0).ChildNodes(1).Attributes().ItemOf("stroke-width").Value.Equals(answerSVG(0).ChildNodes(1).Attributes().ItemOf("stroke-width").Value) Then
            Return False
        End If

        ' Pattern B fails whenever the drawing contains an effect list, whatever that list holds.
        If wkDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList).FirstOrDefault IsNot Nothing Then
            Return False
        End If

        Return True
    End Function
End Class
