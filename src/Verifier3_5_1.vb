' Checks the SmartArt: its content must be unchanged from the answer and its style definition must
' carry the answer's unique id. VerifyInner first compares the single persisted layout part with
' the answer's, shape by shape. It then locates the diagram graphic data in the body and compares
' the unique ids of the first diagram style part in each document.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Drawing

''' <summary>
''' SmartArtのスタイルが変更されていることを確認します。
''' </summary>
Public Class Verifier3_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This namespace URI is what a graphicData element's uri attribute holds when it wraps a
    ''' SmartArt diagram.
    ''' </summary>
    Private Const TargetObjectUri As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
    Private Const TargetUniqueId As String = "urn:microsoft.com/office/officeart/2005/8/quickstyle/3d4"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' SmartArtの本体が編集されていないことを確認
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() <> 1 Then Return False
        ' The count check above guarantees exactly one layout part in the work document, so
        ' FirstOrDefault picks it, and a second persisted layout part fails the check.
        Dim workLayout As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerLayout As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workLayout Is Nothing Then Return False

        Dim workShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = workLayout.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()
        If workShapeTree Is Nothing Then Return False
        Dim answerShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answerLayout.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        Dim workShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim answerShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        Dim workShapeCount As Integer = workShapes.Count()
        Dim answerShapeCount As Integer = answerShapes.Count()

        ' Shapes are compared by position, so both documents must hold the same number of shapes
        ' in the same order. Example: with four shapes each, shape 2's text is compared only with
        ' the answer's shape 2.
        If workShapeCount <> answerShapeCount Then Return False
        For i = 0 To answerShapeCount - 1
            Dim workText As String = workShapes(i).InnerText
            Dim answerText As String = answerShapes(i).InnerText
            ' InnerText must be exactly equal, so an added space or a changed word in any node
            ' fails.
            If Not workText.Equals(answerText) Then Return False
        Next

        ' 3Dスタイル設定の検証
        Dim workGraphicData As GraphicData = WorkDocument.Body.Descendants(Of GraphicData)().FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))
        ' A body with no graphicData carrying the diagram URI fails before the style parts are
        ' read.
        If workGraphicData Is Nothing Then Return False
        ' Only the first diagram style part is compared, and any further style parts are ignored.
        Dim workStyleObject As DiagramStylePart = WorkDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim workStyle As StyleDefinition = workStyleObject.StyleDefinition

        Dim answerGraphicData As GraphicData = AnswerDocument.Body.Descendants(Of GraphicData)().FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))
        Dim answerStyleObject As DiagramStylePart = AnswerDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim answerStyle As StyleDefinition = answerStyleObject.StyleDefinition

        ' The style is judged only by its unique id. Because it is compared with the answer's
        ' value rather than a fixed string, the expected quick style comes from the answer
        ' document.
        If Not IsSameVal_OpenXmlSimpleType(workStyle.UniqueId, answerStyle.UniqueId, Nothing) Then Return False

        ' 問題なしを返す
        Return True
    End Function
End Class
