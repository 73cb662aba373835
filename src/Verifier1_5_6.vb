' Compares drawings in the work document against the answer document and returns False at the
' first mismatch. The drawing in the bookmarked paragraph must have the same alt-text title and
' description as the answer's. The named SmartArt drawing must have no alt text, and its diagram
' layout shapes must match the answer's in count, scheme fill colours and line and effect style
' indexes. Each drawing named in InlineChecks must exist and must not use an inline wrapper.
' GetDrawingbyName and GetParagraphByBookmarkName find elements by their DocProperties name and
' BookmarkStart name.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports Dml = DocumentFormat.OpenXml.Drawing
Imports Dsp = DocumentFormat.OpenXml.Office.Drawing

Public Class Verifier1_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const targetBookmarkName As String = "記事1"
    Private Const DrawingName As String = "図表 3"

#Region "Inline Object"
    ''' <summary>
    ''' Drawings looked up by DocProperties name; each must be found in the work document and must
    ''' have no Inline child.
    ''' </summary>
    Private ReadOnly InlineChecks As New List(Of String)(New String() {"図 4", "図表 1", "四角形: メモ 2"})
#End Region

    Protected Overrides Function VerifyInner() As Boolean
        '図4,図表1,四角形カメモ2は名前で対応付けるとテキストボックス属性扱い
        If Not IsSame_BookmarkParagraph(targetBookmarkName) Then Return False
        If Not IsSame_Drawing(DrawingName) Then Return False
        For Each d As String In InlineChecks
            If Not IsSame_DrawingInline(d) Then Return False
        Next
        Return True
    End Function
    Private Function IsSame_BookmarkParagraph(strBookmarkName As String) As Boolean
        Dim p1 As Paragraph = GetParagraphByBookmarkName(WorkDocument, strBookmarkName)
        Dim p2 As Paragraph = GetParagraphByBookmarkName(AnswerDocument, strBookmarkName)
        If p1 Is Nothing Then Return False

        ' Only direct child runs of the paragraph are searched, and the first one that contains a
        ' Drawing anywhere beneath it is used.
        Dim d1 As Run = p1.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Drawing)().Count <> 0)
        Dim d2 As Run = p2.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Drawing)().Count <> 0)
        If d1 Is Nothing Then Return False
        Dim doc1 = d1.Descendants(Of DocProperties)().FirstOrDefault()
        Dim doc2 = d2.Descendants(Of DocProperties)().FirstOrDefault()
        If doc1 Is Nothing Then Return False
        ' Title and description from the first DocProperties of each drawing are compared through
        ' the base-class helper.
        If Not (Me.IsSameVal_OpenXmlSimpleType(doc1.Title, doc2.Title, Nothing)) Then Return False
        If Not (Me.IsSameVal_OpenXmlSimpleType(doc1.Description, doc2.Description, Nothing)) Then Return False
        Return True
    End Function

    Private Function IsSame_Drawing(ByVal strDrawingName As String) As Boolean
        Dim Dw As Drawing = GetDrawingbyName(WorkDocument, strDrawingName)
        If Dw Is Nothing Then Return False
        Dim InlineNameProps As DocProperties = Dw.Descendants(Of DocProperties)().FirstOrDefault

        '図表 3は代替テキスト未設定状態
        If InlineNameProps.Title Is Nothing And InlineNameProps.Description Is Nothing Then
            'Smart Art数チェック
            If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count Then
                Return False
            Else
                'SmartArt内Shape・四角形: メモ 2チェック
                Dim d1 As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault
                Dim d2 As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault


                If d1 Is Nothing Then Return False

                Dim rootd1 As Dsp.ShapeTree = d1.RootElement.Elements(Of Dsp.ShapeTree)().FirstOrDefault
                If rootd1 Is Nothing Then Return False
                Dim rootd2 As Dsp.ShapeTree = d2.RootElement.Elements(Of Dsp.ShapeTree)().FirstOrDefault

                ' Only direct Shape children of the shape tree are counted and compared, and they
                ' are paired by position.
                Dim Diagram1Shapes = rootd1.Elements(Of Dsp.Shape)()
                Dim Diagram2Shapes = rootd2.Elements(Of Dsp.Shape)()
                Dim ShapeCount1 = Diagram1Shapes.Count
                Dim ShapeCount2 = Diagram2Shapes.Count
                If ShapeCount1 <> ShapeCount2 Then Return False

                'Shapeの色チェック
                For i As Integer = 0 To ShapeCount2 - 1
                    Dim Shape1SF = Diagram1Shapes(i).Descendants(Of Dml.SolidFill)
                    Dim Shape2SF = Diagram2Shapes(i).Descendants(Of Dml.SolidFill)
                    Dim SFCount1 = Shape1SF.Count
                    Dim SFCount2 = Shape2SF.Count
                    If SFCount1 <> SFCount2 Then Return False

                    For j As Integer = 0 To SFCount2 - 1
                        If Shape1SF(j) IsNot Nothing And Shape2SF(j) IsNot Nothing Then
                            ' The first SchemeColor under each fill is used. When a fill has no
                            ' scheme colour, the null-conditional operator passes Nothing for that
                            ' side.
                            Dim Shape1Color As Dml.SchemeColor = Shape1SF(j).Descendants(Of Dml.SchemeColor).FirstOrDefault
                            Dim Shape2Color As Dml.SchemeColor = Shape2SF(j).Descendants(Of Dml.SchemeColor).FirstOrDefault
                            If Not IsSameVal_OpenXmlSimpleType(Shape1Color?.Val, Shape2Color?.Val) Then Return False
                        End If
                    Next

                    'Shapeの線スタイル・効果チェック
                    Dim Shape1ShapeStyles = Diagram1Shapes(i).Descendants(Of Dsp.ShapeStyle)
                    Dim Shape2ShapeStyles = Diagram2Shapes(i).Descendants(Of Dsp.ShapeStyle)
                    ' Style elements are paired by position, and the loop runs over the answer
                    ' shape's count. Line and effect reference indexes must be equal.
                    For j As Integer = 0 To Shape2ShapeStyles.Count - 1
                        If Shape2ShapeStyles(j) IsNot Nothing Then
                            If Not Shape2ShapeStyles(j).LineReference.Index.Value = Shape1ShapeStyles(j).LineReference.Index.Value Then Return False
                            If Not Shape2ShapeStyles(j).EffectReference.Index.Value = Shape1ShapeStyles(j).EffectReference.Index.Value Then Return False
                        End If
                    Next
                Next
                Return True
            End If
        Else
            Return False
        End If
    End Function
    Private Function IsSame_DrawingInline(strDrawingName As String) As Boolean
        Dim workDrawing As Drawing = GetDrawingbyName(WorkDocument, strDrawingName)
        Dim answerDrawing As Drawing = GetDrawingbyName(AnswerDocument, strDrawingName)
        'インライン
        If workDrawing Is Nothing Then Return False
        ' A non-inline drawing passes. Only the work document's drawing is checked here.
        If workDrawing.Inline IsNot Nothing Then Return False
        Return True
    End Function
    Private Function GetParagraphByBookmarkName(document As WordprocessingDocument, bookmarkName As String) As Paragraph
        ' A paragraph matches when one of its direct BookmarkStart children has exactly the given
        ' name. The first matching paragraph is returned, or Nothing if none matches.
        Dim paragraphs = document.GetParagraphs.Where(Function(t) t.Elements(Of BookmarkStart)().Where(Function(i) i.Name.Value.ToString = bookmarkName).Count <> 0)
        Return paragraphs.FirstOrDefault
    End Function

    Public Function GetDrawingbyName(document As WordprocessingDocument, name As String) As Drawing
        ' Only drawings under the body are searched, so drawings in headers and footers are not
        ' found.
        Dim targets = document.Body.Descendants(Of Drawing)()
        Dim result As Drawing = Nothing

        For Each t As Drawing In targets
            Dim doc = t.Descendants(Of DocProperties)().FirstOrDefault
            '推奨文字列があること
            If doc Is Nothing Then
                Continue For
            End If
            ' Exit For keeps the first drawing in document order whose name matches. The method
            ' returns Nothing when none matches.
            If name.Equals(doc.Name) Then
                result = t
                Exit For
            End If
        Next
        Return result
    End Function
End Class
