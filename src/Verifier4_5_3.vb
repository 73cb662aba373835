' Grades one exercise by comparing the learner's Word document (WorkDocument) against a model
' answer (AnswerDocument) through the Open XML SDK, and returns True only when every check passes.
' VerifyInner drives the flow. It finds the table holding a fixed text in each document and
' compares its properties, grid and first row. It then checks one named drawing's alt text and
' SmartArt layout shapes, and finally requires three named drawings to be anchored rather than
' inline. Each comparison returns False at the first mismatch, so later checks run only after
' earlier ones pass.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports OD = DocumentFormat.OpenXml.Office.Drawing


Public Class Verifier4_5_3
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' The table to grade is the first table with a single Text element exactly equal to this
    ''' string, so text split across several Text elements in one run would not match.
    ''' </summary>
    Private Const TargetText As String = "適している編み物"
    ''' <summary>
    ''' Drawing name (docPr Name) checked by IsSame_Drawing and also listed in InlineChecks, so this
    ''' drawing must pass the alt-text and SmartArt checks and also the wrapping check.
    ''' </summary>
    Private Const TargetMistakeDrawing As String = "図 3"
    ''' <summary>
    ''' Names of drawings that VerifyInner requires to be non-inline in the work document; the order
    ''' only decides which failure is reached first.
    ''' </summary>
    Private ReadOnly InlineChecks As List(Of String) = New List(Of String)(New String() {
            "図表 1",
            TargetMistakeDrawing,
            "テキスト ボックス 2"
    })

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs the checks in a fixed order (table, then named drawing, then wrapping) and stops at the
    ''' first False; True means every check passed.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        '↓↓========テーブルチェック(4-5-2 問1 誤2 正3)========↓↓
        Dim tblbase As Table = WorkDocument.GetTables().FirstOrDefault(
            Function(t)
                Return t.Descendants(Of Text)().Where(
                    Function(te)
                        Return te.Text.Equals(TargetText)
                    End Function).Count() > 0
            End Function)
        ' The answer table is found the same way; Where followed by FirstOrDefault gives the same
        ' first match as the predicate overload above.
        Dim tblresult As Table = AnswerDocument.GetTables().Where(
            Function(t)
                Return t.Descendants(Of Text)().Where(
                    Function(te)
                        Return te.Text.Equals(TargetText)
                    End Function).Count() > 0
            End Function).FirstOrDefault()

        ' Only the work table's absence is tested here. IsSameTable reads answerTable's children
        ' directly, so the answer document must contain the matching table.
        If tblbase Is Nothing Then
            Return False
        End If
        If Not (IsSameTable(tblbase, tblresult)) Then
            Return False
        End If

        ' Checks alt text and SmartArt shapes of the drawing named by TargetMistakeDrawing before
        ' the wrapping loop runs.
        If Not (IsSame_Drawing(TargetMistakeDrawing)) Then
            Return False
        End If

        ' Each name in InlineChecks must resolve to a drawing in the work document that is not
        ' inline; a drawing that cannot be found also fails.
        For Each check In InlineChecks
            If Not (IsSame_DrawingInline(check)) Then
                Return False
            End If
        Next


        Return True
    End Function
    ''' <summary>
    ''' Compares three parts only: the first TableProperties, the first TableGrid and the first
    ''' TableRow. Later rows and the contents of cells are not examined.
    ''' </summary>
    Private Function IsSameTable(workTable As Table, answerTable As Table) As Boolean
        'テーブルプロパティ
        Dim workTableProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTableProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()
        ' Xor is True when exactly one side lacks the element: for example, work has tblPr and
        ' answer has none, which is a mismatch. If both are missing, they count as equal and the
        ' detailed comparison is skipped.
        If ((workTableProperties Is Nothing) Xor (answerTableProperties Is Nothing)) Then
            Return False
        End If
        If Not (workTableProperties Is Nothing OrElse answerTableProperties Is Nothing) Then
            If Not (IsSameTableProperties(workTableProperties, answerTableProperties)) Then
                Return False
            End If
        End If
        'グリッド
        Dim workTableGrid As TableGrid = workTable.Elements(Of TableGrid)().FirstOrDefault()
        Dim answerTableGrid As TableGrid = answerTable.Elements(Of TableGrid)().FirstOrDefault()
        If Not (IsSameTableGrid(workTableGrid, answerTableGrid)) Then
            Return False
        End If
        '行
        Dim workTableRow As TableRow = workTable.Elements(Of TableRow)().FirstOrDefault()
        Dim answerTableRow As TableRow = answerTable.Elements(Of TableRow)().FirstOrDefault()
        If ((workTableRow Is Nothing) Xor (answerTableRow Is Nothing)) Then
            Return False
        End If
        If Not (workTableRow Is Nothing OrElse answerTableRow Is Nothing) Then
            If Not (IsSameTableRow(workTableRow, answerTableRow)) Then
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Checks width, justification, default cell margins and the style-option flags (tblLook). Each
    ''' uses the same rule: both present or both absent, with values compared only when both exist.
    ''' </summary>
    Private Function IsSameTableProperties(workTableProperties As TableProperties, answerTableProperties As TableProperties) As Boolean
        '四角：幅
        If ((workTableProperties.TableWidth Is Nothing) Xor (answerTableProperties.TableWidth Is Nothing)) Then
            Return False
        End If
        If Not (workTableProperties.TableWidth Is Nothing OrElse answerTableProperties.TableWidth Is Nothing) Then
            ' The width and its unit type are compared separately, so the same number with a
            ' different type (such as 5000 as dxa against 5000 as pct) fails.
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Width, answerTableProperties.TableWidth.Width, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Type(), answerTableProperties.TableWidth.Type(), Nothing)) Then
                Return False
            End If
        End If
        '四角：配置
        If ((workTableProperties.TableJustification Is Nothing) Xor (answerTableProperties.TableJustification Is Nothing)) Then
            Return False
        End If
        If Not (workTableProperties.TableJustification Is Nothing OrElse answerTableProperties.TableJustification Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableJustification.Val, answerTableProperties.TableJustification.Val, Nothing)) Then
                Return False
            End If
        End If
        '四角：余白
        If ((workTableProperties.TableCellMarginDefault Is Nothing) Xor (answerTableProperties.TableCellMarginDefault Is Nothing)) Then
            Return False
        End If
        If Not (workTableProperties.TableCellMarginDefault Is Nothing OrElse answerTableProperties.TableCellMarginDefault Is Nothing) Then
            If Not (IsSameTblCellMar(workTableProperties.TableCellMarginDefault, answerTableProperties.TableCellMarginDefault)) Then
                Return False
            End If
        End If
        'スタイルのオプション
        If ((workTableProperties.TableLook Is Nothing) Xor (answerTableProperties.TableLook Is Nothing)) Then
            Return False
        End If
        ' tblLook can carry a packed Val as well as separate flag attributes. Each is compared on
        ' its own, so the work document must match the answer in every one of them.
        If Not (workTableProperties.TableLook Is Nothing OrElse answerTableProperties.TableLook Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.Val, answerTableProperties.TableLook.Val, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstRow, answerTableProperties.TableLook.FirstRow, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastRow, answerTableProperties.TableLook.LastRow, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstColumn, answerTableProperties.TableLook.FirstColumn, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastColumn, answerTableProperties.TableLook.LastColumn, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoHorizontalBand, answerTableProperties.TableLook.NoHorizontalBand, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoVerticalBand, answerTableProperties.TableLook.NoVerticalBand, Nothing)) Then
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Applies the same both-or-neither rule to the four default cell margins in the order top,
    ''' left, bottom, right, comparing width and type for each side present in both.
    ''' </summary>
    Private Function IsSameTblCellMar(workTblCellMar As TableCellMarginDefault, answerTblCellMar As TableCellMarginDefault) As Boolean
        '上
        If ((workTblCellMar.TopMargin Is Nothing) Xor (answerTblCellMar.TopMargin Is Nothing)) Then
            Return False
        End If
        If Not (workTblCellMar.TopMargin Is Nothing OrElse answerTblCellMar.TopMargin Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TopMargin.Width, answerTblCellMar.TopMargin.Width, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TopMargin.Type(), answerTblCellMar.TopMargin.Type(), Nothing)) Then
                Return False
            End If
        End If
        '左
        If ((workTblCellMar.TableCellLeftMargin Is Nothing) Xor (answerTblCellMar.TableCellLeftMargin Is Nothing)) Then
            Return False
        End If
        If Not (workTblCellMar.TableCellLeftMargin Is Nothing OrElse answerTblCellMar.TableCellLeftMargin Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TableCellLeftMargin.Width, answerTblCellMar.TableCellLeftMargin.Width, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TableCellLeftMargin.Type(), answerTblCellMar.TableCellLeftMargin.Type(), Nothing)) Then
                Return False
            End If
        End If
        '下
        If ((workTblCellMar.BottomMargin Is Nothing) Xor (answerTblCellMar.BottomMargin Is Nothing)) Then
            Return False
        End If
        If Not (workTblCellMar.BottomMargin Is Nothing OrElse answerTblCellMar.BottomMargin Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.BottomMargin.Width, answerTblCellMar.BottomMargin.Width, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.BottomMargin.Type(), answerTblCellMar.BottomMargin.Type(), Nothing)) Then
                Return False
            End If
        End If
        '右
        If ((workTblCellMar.TableCellRightMargin Is Nothing) Xor (answerTblCellMar.TableCellRightMargin Is Nothing)) Then
            Return False
        End If
        If Not (workTblCellMar.TableCellRightMargin Is Nothing OrElse answerTblCellMar.TableCellRightMargin Is Nothing) Then
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TableCellRightMargin.Width, answerTblCellMar.TableCellRightMargin.Width, Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType(workTblCellMar.TableCellRightMargin.Type(), answerTblCellMar.TableCellRightMargin.Type(), Nothing)) Then
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Pairs columns by position. The counts must match first, then each gridCol width. Example:
    ''' work widths 2000,3000 against answer 2000,3500 fails at index 1, and three columns against
    ''' two fails at the count.
    ''' </summary>
    Private Function IsSameTableGrid(workTableGrid As TableGrid, answerTableGrid As TableGrid) As Boolean
        Dim workItems = workTableGrid.Elements(Of GridColumn)()
        Dim answerItems = answerTableGrid.Elements(Of GridColumn)()
        If Not (workItems.Count = answerItems.Count) Then
            Return False
        Else
            For idx = 0 To workItems.Count - 1
                Dim workItem = workItems(idx)
                Dim answerItem = answerItems(idx)
                If Not (IsSameVal_OpenXmlSimpleType(workItem.Width, answerItem.Width, Nothing)) Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Checks row justification inside trPr, then only whether a first cell exists on both sides;
    ''' the cell's content and properties are not compared.
    ''' </summary>
    Private Function IsSameTableRow(workTableRow As TableRow, answerTableRow As TableRow) As Boolean
        '行
        Dim workTableRowProperty As TableRowProperties = workTableRow.TableRowProperties
        Dim answerTableRowProperty As TableRowProperties = answerTableRow.TableRowProperties
        If ((workTableRowProperty Is Nothing) Xor (answerTableRowProperty Is Nothing)) Then
            Return False
        End If
        If Not (workTableRowProperty Is Nothing OrElse answerTableRowProperty Is Nothing) Then
            '行の配置
            Dim workTblJustification As TableJustification = workTableRowProperty.Elements(Of TableJustification)().FirstOrDefault()
            Dim answerTblJustification As TableJustification = answerTableRowProperty.Elements(Of TableJustification)().FirstOrDefault()
            If ((workTblJustification Is Nothing) Xor (answerTblJustification Is Nothing)) Then
                Return False
            End If
            If Not (workTblJustification Is Nothing OrElse answerTblJustification Is Nothing) Then
                If Not (IsSameVal_OpenXmlSimpleType(workTblJustification.Val, answerTblJustification.Val, Nothing)) Then
                    Return False
                End If
            End If
        End If
        'セル
        Dim workTableCell As TableCell = workTableRow.Elements(Of TableCell)().FirstOrDefault()
        Dim answerTableCell As TableCell = answerTableRow.Elements(Of TableCell)().FirstOrDefault()
        ' Checks presence only. A row with cells against a row without cells differs, but two rows
        ' whose cells hold different text still pass.
        If ((workTableCell Is Nothing) Xor (answerTableCell Is Nothing)) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Compares a block content control: whether Caps is present, the color's theme and value from
    ''' the run properties in sdtPr, the alias value, and the exact InnerText of the content.
    ''' </summary>
    Private Function IsSameSdtBlock(workSdtBlock As SdtBlock, answerSdtBlock As SdtBlock) As Boolean
        'プロパティ
        Dim workSdtProp As SdtProperties = workSdtBlock.SdtProperties
        Dim answerSdtProp As SdtProperties = answerSdtBlock.SdtProperties
        If ((workSdtProp Is Nothing) Xor (answerSdtProp Is Nothing)) Then
            Return False
        ElseIf Not (workSdtProp Is Nothing OrElse answerSdtProp Is Nothing) Then
            ' Caps and Color are read without a presence check, so both sdtPr elements must
            ' contain RunProperties with a Color child.
            Dim workSdtRPr As RunProperties = workSdtProp.Elements(Of RunProperties).FirstOrDefault()
            Dim answerSdtRPr As RunProperties = answerSdtProp.Elements(Of RunProperties).FirstOrDefault()
            If ((workSdtRPr.Caps Is Nothing) Xor (answerSdtRPr.Caps Is Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType((workSdtRPr.Color.ThemeColor), (answerSdtRPr.Color.ThemeColor), Nothing)) Then
                Return False
            End If
            If Not (IsSameVal_OpenXmlSimpleType((workSdtRPr.Color.Val), (answerSdtRPr.Color.Val), Nothing)) Then
                Return False
            End If

            '内容（InnerText)
            Dim workSdtAlias As SdtAlias = workSdtProp.Elements(Of SdtAlias).FirstOrDefault()
            Dim answerSdtAlias As SdtAlias = answerSdtProp.Elements(Of SdtAlias).FirstOrDefault()

            If ((workSdtAlias Is Nothing) Xor (answerSdtAlias Is Nothing)) Then
                Return False
            ElseIf Not (workSdtAlias Is Nothing OrElse answerSdtAlias Is Nothing) Then
                If Not (IsSameVal_OpenXmlSimpleType((workSdtAlias.Val), (answerSdtAlias.Val), Nothing)) Then
                    Return False
                End If
            End If
            ' Content is compared as concatenated text only, so formatting inside the control does
            ' not affect the result; String.Equals here is case-sensitive and ordinal.
            Dim workSdtContentBlock As SdtContentBlock = workSdtBlock.SdtContentBlock
            Dim answerSdtContentBlock As SdtContentBlock = answerSdtBlock.SdtContentBlock
            If ((workSdtContentBlock Is Nothing) Xor (answerSdtContentBlock Is Nothing)) Then
                Return False
            ElseIf Not (workSdtContentBlock Is Nothing OrElse answerSdtContentBlock Is Nothing) Then
                If Not (workSdtContentBlock.InnerText.Equals(answerSdtContentBlock.InnerText)) Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Finds the paragraph carrying the named bookmark in each document and takes its first run
    ''' that contains a Drawing. It then compares the alt-text Title and Description of that
    ''' drawing's docPr.
    ''' </summary>
    Private Function IsSame_BookmarkParagraph(strBookmarkName As String) As Boolean
        Dim paraWork As Paragraph = GetParagraphByBookmarkName(WorkDocument, strBookmarkName)
        Dim paraResult As Paragraph = GetParagraphByBookmarkName(AnswerDocument, strBookmarkName)

        ' A missing paragraph, drawing run or docPr in the work document fails the check. The
        ' matching answer-side values are dereferenced without a check, so the answer document
        ' must have them.
        If paraWork Is Nothing Then Return False

        Dim drawingRunWork As Run = paraWork.Elements(Of Run).FirstOrDefault(Function(t) t.Descendants(Of Drawing).Count() <> 0)
        Dim drawingRunResult As Run = paraResult.Elements(Of Run).FirstOrDefault(Function(t) t.Descendants(Of Drawing).Count() <> 0)
        If drawingRunWork Is Nothing Then Return False

        Dim propWorkDoc As DocProperties = drawingRunWork.Descendants(Of DocProperties).FirstOrDefault()
        Dim propResultDoc As DocProperties = drawingRunResult.Descendants(Of DocProperties).FirstOrDefault()

        If propWorkDoc Is Nothing Then Return False
        If Not (IsSameVal_OpenXmlSimpleType(propWorkDoc.Title, propResultDoc.Title, Nothing)) Then Return False
        If Not (IsSameVal_OpenXmlSimpleType(propWorkDoc.Description, propResultDoc.Description, Nothing)) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Works in two stages. First, the work drawing must carry no alt text. Then the first SmartArt
    ''' layout part in each document is compared shape by shape for fill colors and style
    ''' references.
    ''' </summary>
    Private Function IsSame_Drawing(strDrawingName As String) As Boolean
        Dim drawingWork As Drawing = GetDrawingbyName(WorkDocument, strDrawingName)
        Dim drawingAnswer As Drawing = GetDrawingbyName(AnswerDocument, strDrawingName)
        If drawingWork Is Nothing Then
            Return False
        End If

        Dim propWorkDoc As DocProperties = drawingWork.Descendants(Of DocProperties).FirstOrDefault()
        ' Fails if either Title or Description is set on the work drawing's docPr, so the passing
        ' state has both attributes absent.
        If Not (propWorkDoc.Title Is Nothing) Or Not (propWorkDoc.Description Is Nothing) Then
            Return False
        End If

        '「SmartArt グラフィック」
        If Not (WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count()) Then
            Return False
        End If
        Dim workDiagramPart As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerDiagramPart As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workDiagramPart Is Nothing Then
            Return False
        End If
        Dim workShapeTree As OD.ShapeTree = workDiagramPart.RootElement.Elements(Of OD.ShapeTree).FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree As OD.ShapeTree = answerDiagramPart.RootElement.Elements(Of OD.ShapeTree).FirstOrDefault()

        ' Shapes are matched by their position in the shape tree; equal counts are required before
        ' any pair is compared.
        Dim workShapes As IEnumerable(Of OD.Shape) = workShapeTree.Elements(Of OD.Shape)()
        Dim answerShapes As IEnumerable(Of OD.Shape) = answerShapeTree.Elements(Of OD.Shape)()

        Dim workShapesLength As Integer = workShapes.Count()
        Dim answerShapesLength As Integer = answerShapes.Count()
        If Not (workShapesLength = answerShapesLength) Then
            Return False
        End If

        ' For each shape pair, every SolidFill descendant is collected, so fills of the outline or
        ' text are included alongside the shape fill. The fills are then matched by position and
        ' their scheme colors compared.
        For idx = 0 To answerShapesLength - 1
            Dim workSolidFill As IEnumerable(Of A.SolidFill) = workShapes(idx).Descendants(Of A.SolidFill)()
            Dim answerSolidFill As IEnumerable(Of A.SolidFill) = answerShapes(idx).Descendants(Of A.SolidFill)()
            Dim workSolidFillLength As Integer = workSolidFill.Count()
            Dim answerSolidFillLength As Integer = answerSolidFill.Count()
            '図形：図形の塗りつぶし 
            If Not (workSolidFillLength = answerSolidFillLength) Then
                Return False
            End If
            For idx2 = 0 To answerSolidFillLength - 1
                If ((workSolidFill.ElementAtOrDefault(idx2) IsNot Nothing) And (answerSolidFill.ElementAtOrDefault(idx2) IsNot Nothing)) Then
                    Dim workSchemeClr As A.SchemeColor = workSolidFill.ElementAtOrDefault(idx2).Descendants(Of A.SchemeColor).FirstOrDefault()
                    Dim answerSchemeClr As A.SchemeColor = answerSolidFill.ElementAtOrDefault(idx2).Descendants(Of A.SchemeColor).FirstOrDefault()

                    '色の比較
                    If Not (IsSameVal_OpenXmlSimpleType(workSchemeClr?.Val, answerSchemeClr?.Val, Nothing)) Then
                        Return False
                    End If

                End If
            Next

            ' Shape styles are walked by the answer's count and indexed into the work list at the
            ' same position. Each pair compares the lnRef and effectRef idx values, which select
            ' entries from the theme's line and effect style lists.
            Dim workShapeStyles As IEnumerable(Of OD.ShapeStyle) = workShapes(idx).Descendants(Of OD.ShapeStyle)
            Dim answerShapeStyles As IEnumerable(Of OD.ShapeStyle) = answerShapes(idx).Descendants(Of OD.ShapeStyle)
            For idx3 = 0 To answerShapeStyles.Count - 1
                If (answerShapeStyles.ElementAtOrDefault(idx3) IsNot Nothing) Then
                    '図形：図形の枠の色
                    If Not (answerShapeStyles(idx3).LineReference.Index.Value = workShapeStyles(idx3).LineReference.Index.Value) Then
                        Return False
                    End If
                    '図形：図形の効果
                    If Not (answerShapeStyles(idx3).EffectReference.Index.Value = workShapeStyles(idx3).EffectReference.Index.Value) Then
                        Return False
                    End If

                End If
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Passes when the named drawing exists in the work document and has no wp:inline child, which
    ''' means it is placed through another wrapping option such as wp:anchor.
    ''' </summary>
    Private Function IsSame_DrawingInline(strDrawingName As String) As Boolean
        Dim drawingWork As Drawing = GetDrawingbyName(WorkDocument, strDrawingName)
        Dim drawingAnswer As Drawing = GetDrawingbyName(AnswerDocument, strDrawingName)
        If drawingWork Is Nothing Then
            Return False
        End If
        '体裁：文字列の折り返し 図表 1, テキスト ボックス 2
        If drawingWork.Inline IsNot Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the first paragraph with a direct BookmarkStart child of that name. A bookmark
    ''' nested deeper, for example inside a hyperlink, is not found, and Nothing is returned when no
    ''' paragraph matches.
    ''' </summary>
    Private Function GetParagraphByBookmarkName(document As WordprocessingDocument, bookmarkName As String) As Paragraph
        Return document.GetParagraphs().FirstOrDefault(
            Function(t)
                Return t.Elements(Of BookmarkStart)().Where(Function(i) i.Name.Value.ToString() = bookmarkName).Count() <> 0
            End Function)
    End Function
    ''' <summary>
    ''' Scans every Drawing under the body in document order and returns the first one whose first
    ''' docPr Name equals name exactly. Drawings without a docPr are skipped, and Nothing is
    ''' returned when no name matches.
    ''' </summary>
    Public Function GetDrawingbyName(document As WordprocessingDocument, name As String) As Drawing
        Dim drawings As IEnumerable(Of Drawing) = document.Body.Descendants(Of Drawing)()
        Dim drawingReturn As Drawing = Nothing

        For Each drawing As Drawing In drawings
            ' Only the first DocProperties descendant is used, so for a drawing that contains a
            ' nested drawing, the outer docPr is the one whose name counts.
            Dim docProps As DocProperties = drawing.Descendants(Of DocProperties).FirstOrDefault()
            If docProps Is Nothing Then
                Continue For
            End If

            ' name.Equals is ordinal and case-sensitive, so a target such as "図 3" must match
            ' character for character, including the space.
            If name.Equals(CStr(docProps.Name)) Then
                drawingReturn = drawing
                Exit For
            End If
        Next

        Return drawingReturn
    End Function
End Class
