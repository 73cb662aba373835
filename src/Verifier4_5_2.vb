' Checks that a Word document holds exactly one DrawingML diagram matching an answer document,
' returning False at the first mismatch. The work and answer diagrams are compared on their style
' definition's unique id, the text of each drawn shape in order, and the number of data points.
' The work diagram must also carry no explicit layout direction value. Only the first diagram
' style, drawing and data part of each package is read.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The graphicData URI that marks an embedded diagram, used to pick diagrams out from all other
    ''' graphics in the body.
    ''' </summary>
    Private Const TargetObjectUri As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"

    Protected Overrides Function VerifyInner() As Boolean
        ' Exactly one diagram is required: a body with none, or with two, fails before any part is
        ' read.
        If WorkDocument.Body.Descendants(Of GraphicData).Where(
            Function(g) TargetObjectUri.Equals(g.Uri.Value)).Count <> 1 Then
            Return False
        End If
        Dim data = WorkDocument.Body.Descendants(Of GraphicData).FirstOrDefault(
            Function(g) TargetObjectUri.Equals(g.Uri.Value))
        If data Is Nothing Then
            Return False
        End If

        ' The style definition's unique id identifies which diagram style was applied, so both
        ' documents must name the same one.
        Dim workPart = WorkDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault
        Dim workDef = workPart.StyleDefinition
        Dim answerData = AnswerDocument.Body.Descendants(Of GraphicData).FirstOrDefault(
            Function(g) TargetObjectUri.Equals(g.Uri.Value))
        Dim answerPart = AnswerDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault
        Dim answerDef = answerPart.StyleDefinition
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workDef.UniqueId, answerDef.UniqueId, Nothing) Then
            Return False
        End If

        Dim workCompPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault
        Dim answerCompPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault
        If workCompPart Is Nothing Then
            Return False
        End If
        ' The persisted layout part holds the diagram as drawn, and its shape tree lists the
        ' rendered shapes.
        Dim workShapeTree = workCompPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree = answerCompPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault
        Dim shapeGroups = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim answerShapeGroups = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)

        ' Shapes are matched by position, so equal counts are needed before indexing, and the same
        ' texts in a different order still fail.
        If shapeGroups.Count <> answerShapeGroups.Count Then
            Return False
        End If

        For index As Integer = 0 To answerShapeGroups.Count - 1
            Dim shapeText = shapeGroups(index).InnerText
            Dim answerText = answerShapeGroups(index).InnerText
            ' String.Equals is ordinal and case-sensitive, so "Step" and "step" differ.
            If shapeText.Equals(answerText) = False Then
                Return False
            End If
        Next

        Dim workDiagData = WorkDocument.Document.MainDocumentPart.DiagramDataParts.FirstOrDefault
        Dim answerDiagData = AnswerDocument.Document.MainDocumentPart.DiagramDataParts.FirstOrDefault
        ' Only the number of data points in each data model is compared, not their content.
        If workDiagData.DataModelRoot.PointList.Count <> answerDiagData.DataModelRoot.PointList.Count Then
            Return False
        End If
        ' The point whose layout variables hold the diagram's direction, wherever it is stored.
        Dim dataModelProperty = workDiagData.DataModelRoot.PointList.Descendants(Of PropertySet).FirstOrDefault(
            Function(s) s.Elements(Of PresentationLayoutVariables).Any(Function(v) v.Direction IsNot Nothing))
        Dim layoutVariable = dataModelProperty?.Elements(Of PresentationLayoutVariables).FirstOrDefault
        ' The task requires no layout direction, so any Direction value on this point fails;
        ' no Direction element at all is the default direction.
        If layoutVariable?.Direction.Val IsNot Nothing Then
            Return False
        End If

        ' Reached only when every check above has passed.
        Return True
    End Function
End Class
