' Compares the diagram drawing in the work document with the one in the answer document by text
' alone. VerifyInner requires exactly one DiagramPersistLayoutPart in the work document and takes
' the first shape tree of that part and of the answer's part. It then walks their shapes in
' parallel, matching paragraph counts and each paragraph's text.
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging


Public Class Verifier1_4_1
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Public Sub New()

    End Sub

    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> 1 Then
            Return False
        End If

        Dim workLayoutPart As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerLayoutPart As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workLayoutPart Is Nothing Then Return False
        Dim workShapeTree As ShapeTree = workLayoutPart.RootElement.Elements(Of ShapeTree).FirstOrDefault()
        If workShapeTree Is Nothing Then Return False

        Dim answerShapeTree As ShapeTree = answerLayoutPart.RootElement.Elements(Of ShapeTree).FirstOrDefault()
        Dim worShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim ansShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        ' Shapes are paired by position, so the same texts in a different shape order fail;
        ' formatting, layout and sizes are not compared.
        Dim cworShapes As Integer = worShapes.Count
        Dim cansShapes As Integer = ansShapes.Count
        If cworShapes <> cansShapes Then Return False
        For i As Integer = 0 To cansShapes - 1
            ' Descendants collects every paragraph inside the shape in document order, and
            ' InnerText joins all its run text, so a split into runs does not matter but any
            ' character difference does.
            Dim worParas As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = worShapes.ElementAtOrDefault(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim ansParas As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = ansShapes.ElementAtOrDefault(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim worCount As Integer = worParas.Count
            Dim ansCount As Integer = ansParas.Count
            If worCount <> ansCount Then Return False
            For j As Integer = 0 To worCount - 1
                Dim worText As String = worParas.ElementAtOrDefault(j).InnerText
                Dim ansText As String = ansParas.ElementAtOrDefault(j).InnerText
                If Not worText.Equals(ansText) Then Return False
            Next j
        Next i


        Return True
    End Function
End Class
