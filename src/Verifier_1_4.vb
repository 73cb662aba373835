' Three verifiers check a work document against an answer document by overriding VerifyInner from
' the shared base class, which supplies WorkDocument, AnswerDocument and
' IsSameVal_OpenXmlSimpleType. The first checks a text box anchored in the paragraph holding a
' given text: the box must lie within size and position bounds, and its drawing and VML fallback
' properties must match the answer's. The second compares the grid column widths of the first
' table in each document. The third compares the formatting of the run holding a target text and
' of its two neighbouring runs. Every check returns False at its first mismatch.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Vml
Imports Zalrovan.Mos.Mos2019.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>ドキュメントにテキストボックスが追加されているか確認します。</summary>
Public Class Verifier1_4_3
    Inherits AbstractWordprocessingDocumentVerifier
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Holds the paragraph text used to find the text box and one set of size and offset bounds;
    ''' MinMean and MaxMean together give the allowed ranges.
    ''' </summary>
    Private Class Means
        Public ReadOnly Property MeanText As String
        Public ReadOnly Property ExtentCx As Long
        Public ReadOnly Property ExtentCy As Long
        Public ReadOnly Property PosH As Long
        Public ReadOnly Property PosV As Long
        Public Sub New(ByVal meanText As String, ByVal extentCx As Long, ByVal extentCy As Long, ByVal posH As Long, ByVal posV As Long)
            Me.MeanText = meanText
            Me.ExtentCx = extentCx
            Me.ExtentCy = extentCy
            Me.PosH = posH
            Me.PosV = posV
        End Sub
    End Class
    ''' <summary>
    ''' Extents are checked as MinMean &lt;= value &lt;= MaxMean, but offsets as MaxMean &lt;= value
    ''' &lt;= MinMean. So the horizontal offset must be from -43815 to 1863089 and the vertical
    ''' offset from -22860 to 205740.
    ''' </summary>
    Private ReadOnly Property MinMean As Means = New Means("猫の生態について", 1628775, 257175, 1863089, 205740)
    Private ReadOnly Property MaxMean As Means = New Means("猫の生態について", 5429250, 752475, -43815, -22860)
    ''' <summary>
    ''' Finds the paragraph in both documents by its text, then checks the run count, the exact text
    ''' node, the drawing's bounds and finally its properties against the answer's drawing.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workPara As Paragraph = WorkDocument.GetParagraph(MinMean.MeanText, False, True, True)
        Dim answerPara As Paragraph = AnswerDocument.GetParagraph(MinMean.MeanText, False, True, True)

        Dim workRuns As IEnumerable(Of Run) = workPara.Elements(Of Run)()
        Dim ansRuns As IEnumerable(Of Run) = answerPara.Elements(Of Run)()

        ' The text box sits in a run of its own, so a paragraph with more or fewer runs than the
        ' answer fails.
        If ansRuns.Count() <> workRuns.Count() Then
            Return False
        End If

        ' A single Text node must equal the whole text. If the text is split across runs, or other
        ' text is added to its node, no match is found.
        Dim workText = workPara.Descendants(Of Text)().FirstOrDefault(Function(t) t.Text = MinMean.MeanText)
        If workText Is Nothing = True Then
            Return False
        End If

        Dim workDrawing As W.Drawing = GetWorkDrawingInBounds()
        If workDrawing Is Nothing Then
            Return False
        End If

        ' The answer's drawing is located the same way as in GetWorkDrawingInBounds: the first VML shape type
        ' leads to its enclosing AlternateContent, which holds the DrawingML drawing.
        Dim answerDrawing As W.Drawing = answerPara.Descendants(Of Shapetype)().FirstOrDefault.Ancestors(Of AlternateContent).FirstOrDefault.Descendants(Of W.Drawing).FirstOrDefault()
        If IsSameDrawing(workDrawing, answerDrawing) = False Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when any bound is missed. Missing elements and unparsable offsets raise
    ''' exceptions, which are also caught and turned into Nothing, so VerifyInner treats every such
    ''' case as a failure.
    ''' </summary>
    Private Function GetWorkDrawingInBounds() As W.Drawing
        Try
            Dim workPara As Paragraph = Me.WorkDocument.GetParagraph(MinMean.MeanText, False, True, True)

            ' The first VML shape type in the paragraph leads to its enclosing AlternateContent,
            ' and the first DrawingML drawing inside that is the one measured.
            Dim workShape = workPara.Descendants(Of Shapetype)().FirstOrDefault
            Dim workAltC As AlternateContent = workShape.Ancestors(Of AlternateContent).FirstOrDefault
            Dim workDrawing As W.Drawing = workAltC.Descendants(Of W.Drawing).FirstOrDefault

            Dim workHorizontal As DW.HorizontalPosition = workDrawing.Descendants(Of DW.HorizontalPosition).FirstOrDefault
            ' The horizontal offset is only meaningful relative to the column, and the vertical
            ' offset relative to the paragraph. Any other anchoring is rejected before the numbers
            ' are read.
            If workHorizontal.RelativeFrom.Value <> DW.HorizontalRelativePositionValues.Column Then
                Return Nothing
            End If
            ' For example, an offset of 0 passes because -43815 <= 0 <= 1863089, while 1900000
            ' fails.
            If ((MaxMean.PosH <= Long.Parse(workHorizontal.PositionOffset.Text)) And (Long.Parse(workHorizontal.PositionOffset.Text) <= MinMean.PosH)) = False Then
                Return Nothing
            End If

            Dim workVertical As DW.VerticalPosition = workDrawing.Descendants(Of DW.VerticalPosition).FirstOrDefault
            If workVertical.RelativeFrom.Value <> DW.VerticalRelativePositionValues.Paragraph Then
                Return Nothing
            End If
            If ((MaxMean.PosV <= Long.Parse(workVertical.PositionOffset.Text)) And (Long.Parse(workVertical.PositionOffset.Text) <= MinMean.PosV)) = False Then
                Return Nothing
            End If

            Dim workExtent As DW.Extent = workDrawing.Descendants(Of DW.Extent).FirstOrDefault
            ' Width must be from 1628775 to 5429250 and height from 257175 to 752475, in the
            ' extent's own units.
            If ((MinMean.ExtentCx <= workExtent.Cx.Value) And (workExtent.Cx.Value <= MaxMean.ExtentCx)) = False Then
                Return Nothing
            End If
            If ((MinMean.ExtentCy <= workExtent.Cy.Value) And (workExtent.Cy.Value <= MaxMean.ExtentCy)) = False Then
                Return Nothing
            End If
            ''図形を含むコンテンツの右下座標計算
            If workExtent.Cx.Value + Long.Parse(workHorizontal.PositionOffset.Text) < 3529965 Then
                Return Nothing
            End If
            ' The bottom edge must be from 462915 to 794385. A height of 257175 at offset 205740
            ' gives exactly 462915 and passes.
            If workExtent.Cy.Value + Long.Parse(workVertical.PositionOffset.Text) < 462915 Then
                Return Nothing
            End If
            If workExtent.Cy.Value + Long.Parse(workVertical.PositionOffset.Text) > 794385 Then
                Return Nothing
            End If


            Return workDrawing

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares the in-bounds work drawing with the answer's. It checks the effect extent, the text
    ''' box flag, black-and-white mode and preset geometry, then requires no fill and no outline,
    ''' and finally compares the VML fallback's stroke and fill attributes.
    ''' </summary>
    Private Function IsSameDrawing(ByVal workDrawing As W.Drawing, ByVal answerDrawing As W.Drawing) As Boolean
        Dim workEEx As DW.EffectExtent = workDrawing.Descendants(Of DW.EffectExtent).FirstOrDefault
        Dim ansEEx As DW.EffectExtent = answerDrawing.Descendants(Of DW.EffectExtent).FirstOrDefault
        ' Only the left and top effect edges are compared; the right and bottom edges are not.
        If ansEEx.LeftEdge.Value.Equals(workEEx.LeftEdge.Value) = False Then
            Return False
        End If
        If ansEEx.TopEdge.Value.Equals(workEEx.TopEdge.Value) = False Then
            Return False
        End If

        Dim workGD As A.GraphicData = workDrawing.Descendants(Of A.GraphicData).FirstOrDefault
        Dim ansGD As A.GraphicData = answerDrawing.Descendants(Of A.GraphicData).FirstOrDefault
        Dim workNVDSP As NonVisualDrawingShapeProperties = workGD.Descendants(Of NonVisualDrawingShapeProperties).FirstOrDefault
        Dim ansNVDSP As NonVisualDrawingShapeProperties = ansGD.Descendants(Of NonVisualDrawingShapeProperties).FirstOrDefault
        If workNVDSP Is Nothing Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workNVDSP.TextBox, ansNVDSP.TextBox, Nothing) = False Then
            Return False
        End If

        Dim workSpPr As ShapeProperties = workGD.Descendants(Of ShapeProperties).FirstOrDefault
        Dim ansSpPr As ShapeProperties = ansGD.Descendants(Of ShapeProperties).FirstOrDefault
        If workSpPr Is Nothing Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workSpPr.BlackWhiteMode, ansSpPr.BlackWhiteMode, Nothing) = False Then
            Return False
        End If

        Dim workPG As A.PresetGeometry = workSpPr.Elements(Of A.PresetGeometry).FirstOrDefault
        Dim ansPG As A.PresetGeometry = ansSpPr.Elements(Of A.PresetGeometry).FirstOrDefault
        If workPG Is Nothing Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workPG.Preset, ansPG.Preset, Nothing) = False Then
            Return False
        End If
        ' Only whether an adjust value list exists is compared, not the values inside it.
        If workPG.AdjustValueList Is Nothing Xor ansPG.AdjustValueList Is Nothing Then
            Return False
        End If

        ' The work shape must carry NoFill and no Outline element, whatever the answer shape
        ' holds.
        Dim workNoFill As A.NoFill = workSpPr.Elements(Of A.NoFill).FirstOrDefault
        If workNoFill Is Nothing Then
            Return False
        End If

        Dim workOutline As A.Outline = workSpPr.Elements(Of A.Outline).FirstOrDefault
        If workOutline IsNot Nothing Then
            Return False
        End If

        ' The element two levels above each drawing is searched for its VML shape, the fallback
        ' form of the same text box.
        Dim workShape As Vml.Shape = workDrawing.Parent.Parent.Descendants(Of Vml.Shape).FirstOrDefault
        If workShape Is Nothing Then
            Return False
        End If
        Dim ansShape As Vml.Shape = answerDrawing.Parent.Parent.Descendants(Of Vml.Shape).FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(workShape.StrokeColor, ansShape.StrokeColor, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workShape.StrokeWeight, ansShape.StrokeWeight, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workShape.Filled, ansShape.Filled, Nothing) = False Then
            Return False
        End If

        Return True
    End Function
End Class
''' <summary>テーブル内の各列の幅が同じであるか確認します。</summary>
Public Class Verifier1_4_4
    Inherits AbstractWordprocessingDocumentVerifier
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only the first table of each document is compared, column by column, through the table grid.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTables As IEnumerable(Of W.Table) = WorkDocument.GetTables
        ' A work document with no tables fails at once. The answer document is expected to hold a
        ' table.
        If workTables.Count = 0 Then
            Return False
        End If

        Dim workTable As W.Table = workTables.FirstOrDefault
        Dim ansTable As W.Table = AnswerDocument.GetTables.FirstOrDefault
        Dim workTableGrid As W.TableGrid = workTable.Elements(Of W.TableGrid).FirstOrDefault
        Dim ansTableGrid As W.TableGrid = ansTable.Elements(Of W.TableGrid).FirstOrDefault

        Dim workGridColumns As IEnumerable(Of W.GridColumn) = workTableGrid.Elements(Of W.GridColumn)
        Dim ansGridColumns As IEnumerable(Of W.GridColumn) = ansTableGrid.Elements(Of W.GridColumn)
        If workGridColumns.Count <> ansGridColumns.Count Then
            Return False
        End If

        ' Columns are paired by position, so the first work column is compared with the first
        ' answer column, and so on.
        For i = 0 To ansGridColumns.Count - 1
            If IsSameVal_OpenXmlSimpleType(workGridColumns(i).Width, ansGridColumns(i).Width, 50) = False Then
                Return False
            End If
        Next

        Return True

    End Function


End Class
''' <summary>段落内の対象テキスト範囲の段落記号を含む書式が変更されているか確認します。</summary>
Public Class Verifier1_4_5
    Inherits AbstractWordprocessingDocumentVerifier
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The text whose run, and the runs beside it, must match the answer's formatting.
    ''' </summary>
    Private Const TargetText As String = "18時間くらい"
    Protected Overrides Function VerifyInner() As Boolean
        Dim workPara As Paragraph = WorkDocument.GetParagraph(TargetText, True, True, True)
        If workPara Is Nothing Then
            Return False
        End If

        Dim ansPara As Paragraph = AnswerDocument.GetParagraph(TargetText, True, True, True)
        ' Picks the run whose first Text node equals the target exactly. A run split or merged
        ' differently from the answer is not found.
        Dim workRun = workPara.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Text).FirstOrDefault().Text.Equals(TargetText))
        Dim ansRun = ansPara.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Text).FirstOrDefault().Text.Equals(TargetText))

        If workRun Is Nothing Xor ansRun Is Nothing Then
            Return False
        End If
        ' When neither paragraph has such a run, there is nothing to compare and the check passes.
        If workRun Is Nothing And ansRun Is Nothing Then
            Return True
        End If

        Dim workRuns = workPara.Elements(Of Run)()
        Dim ansRuns = ansPara.Elements(Of Run)()
        Dim workrunIndex As Integer = workRuns.IndexOf(workRun)
        Dim ansrunIndex As Integer = ansRuns.IndexOf(ansRun)
        ' Compares the run before the target, the target run and the run after it. If the target
        ' is at index 2 in both paragraphs, indices 1, 2 and 3 are paired.
        For i = -1 To 1
            If IsSameRunStyle(workRuns(workrunIndex + i), ansRuns(ansrunIndex + i)) = False Then
                Return False
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' Compares bold, emphasis and colour. Two runs without run properties count as equal;
    ''' properties on only one of them count as a mismatch.
    ''' </summary>
    Private Function IsSameRunStyle(ByVal workRun As Run, ByVal answerRun As Run) As Boolean
        Dim workRP As RunProperties = workRun.RunProperties
        Dim ansRP As RunProperties = answerRun.RunProperties
        If workRP Is Nothing AndAlso ansRP Is Nothing Then
            Return True
        End If
        If workRP Is Nothing Xor ansRP Is Nothing Then
            Return False
        End If

        ' Bold is compared only by how many Bold elements are present, not by their values.
        If workRP.Elements(Of Bold).Count <> ansRP.Elements(Of Bold).Count Then
            Return False
        End If
        ' When neither run has emphasis, the method returns True without comparing colour. When
        ' the work run has emphasis, it must be the dot mark, and the answer's mark is not read.
        Dim workEm = workRP.Elements(Of Emphasis).FirstOrDefault
        Dim ansEm = ansRP.Elements(Of Emphasis).FirstOrDefault
        If workEm Is Nothing And ansEm Is Nothing Then
            Return True
        End If
        If workEm Is Nothing Then
            Return False
        End If
        If workEm.Val.Value <> EmphasisMarkValues.Dot Then
            Return False
        End If

        ' Colour is compared only when both runs have it. Theme colour, tint and value must all
        ' match.
        Dim workColor As W.Color = workRP.Elements(Of W.Color).FirstOrDefault
        Dim ansColor As W.Color = ansRP.Elements(Of W.Color).FirstOrDefault
        If workColor Is Nothing Xor ansColor Is Nothing Then
            Return False
        End If
        If workColor Is Nothing AndAlso ansColor Is Nothing Then
            Return True
        End If
        If IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, ansColor.ThemeColor, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workColor.ThemeTint, ansColor.ThemeTint, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(workColor.Val, ansColor.Val, Nothing) = False Then
            Return False
        End If
        Return True
    End Function
End Class
