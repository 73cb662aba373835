' Checks that the task document has a red, unfilled oval drawn around one of two paragraphs, and
' that this oval matches the oval in the answer document. VerifyInner asks GetMinMean and
' GetMaxMean for a drawing. Each of these finds its paragraph by the text in its Means, walks from
' the VML oval up to the enclosing AlternateContent and down to the DrawingML Drawing, and returns
' that drawing only if its anchor offsets and extent fall within that Means's limits. The first
' drawing found, preferring the MinMean one, goes to IsSameDrawing along with the answer's first
' drawing. IsSameDrawing then compares effect extent, shape settings, fill and outline colour.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports V = DocumentFormat.OpenXml.Vml
Imports AlternateContent = DocumentFormat.OpenXml.AlternateContent

''' <summary>
''' Verifier3_7_1
''' </summary>
Public Class Verifier3_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' フォームの色(FF0000)
    ''' </summary>
    Private Const MeanColor As String = "FF0000"

    ''' <summary>
    ''' 楕円のMean情報(ネットワーク研修)
    ''' </summary>
    Private ReadOnly Property MaxMean As New Means("ネットワーク研修", 4629150, 790575, -619125, 269875)

    ''' <summary>
    ''' 楕円のMean情報(おすすめのコース)
    ''' </summary>
    Private ReadOnly Property MinMean As New Means("おすすめのコース", 1838325, 295275, -57150, 193675)

    ''' <summary>
    ''' オーバーライド元: AbstractOpenXmlDocumentVerifier
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        '課題文書から図形を取得
        Dim workMinMeanDrawing As Drawing = Me.GetMinMean()
        ' Each oval must pass its own position and size limits.
        Dim workMaxMeanDrawing As Drawing = Me.GetMaxMean()

        '導線を行った楕円情報がない場合
        If workMinMeanDrawing Is Nothing AndAlso workMaxMeanDrawing Is Nothing Then
            ' Fails only when neither oval passed its limits, so one passing oval is enough to
            ' continue.
            Return False
        End If

        'どちらかの図形情報を取得
        Dim firstElement As Drawing = If(workMinMeanDrawing Is Nothing, workMaxMeanDrawing, workMinMeanDrawing)

        '正文書から、図形有する段落を取得
        Dim ansPara As Paragraph = Me.AnswerDocument.GetParagraph(Me.MaxMean.MeanText, True, True, True)
        ' The answer paragraph is always located by MaxMean's text, so whichever oval was found in
        ' the task document is compared with the first drawing in the answer's ネットワーク研修 paragraph.
        Dim FirstAnswerAlternateContent As AlternateContent = ansPara.Descendants(Of AlternateContent).FirstOrDefault()
        Dim FirstAnswerDrawing As Drawing = FirstAnswerAlternateContent.Descendants(Of Drawing).FirstOrDefault()
        If Not Me.IsSameDrawing(firstElement, FirstAnswerDrawing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' お勧めのコースの図形を取得
    ''' </summary>
    ''' <returns></returns>
    <DebuggerStepThrough()>
    Private Function GetMinMean() As Drawing
        Try
            '課題文書を読み込み
            Dim workPara As Paragraph = Me.WorkDocument.GetParagraph(Me.MinMean.MeanText, False, True, True)

            ' If the paragraph holds no VML oval, workOval is Nothing and the next line throws,
            ' which the Catch turns into a Nothing result.
            Dim workOval As V.Oval = workPara.Descendants(Of V.Oval).FirstOrDefault()

            Dim workAlternateContent As AlternateContent = workOval.Ancestors(Of AlternateContent).FirstOrDefault()
            Dim workDrawing As Drawing = workAlternateContent.Descendants(Of Drawing).FirstOrDefault
            ''段落の子孫要素(DocumentFormat.OpenXml.Vml.Oval)の祖先要素(DocumentFormat.OpenXml.AlternateContent)の子孫要素(DocumentFormat.OpenXml.Wordprocessing.Drawing)を取得

            Dim workDrawingHorizontalPosition As HorizontalPosition = workDrawing.Descendants(Of HorizontalPosition).FirstOrDefault
            ' The horizontal anchor must be measured from the column. An offset relative to the
            ' page or margin rejects the oval whatever its value.
            If workDrawingHorizontalPosition.RelativeFrom.Value <> HorizontalRelativePositionValues.Column Then
                Return Nothing
            Else
                ' Offsets are in EMUs and may be negative. The oval passes only when its offset is
                ' at most MinMean.PosH (-57150): for example, -60000 passes and -50000 is
                ' rejected.
                If Long.Parse(workDrawingHorizontalPosition.PositionOffset.Text) > Me.MinMean.PosH Then
                    Return Nothing
                End If
            End If

            Dim workDrawingVerticalPosition As VerticalPosition = workDrawing.Descendants(Of VerticalPosition).FirstOrDefault
            ' The vertical anchor must be relative to the paragraph, with an offset of at most
            ' 193675; for example, 200000 rejects the oval.
            If workDrawingVerticalPosition.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then
                Return Nothing
            Else

                If Long.Parse(workDrawingVerticalPosition.PositionOffset.Text) > Me.MinMean.PosV Then
                    Return Nothing
                End If
            End If

            Dim workExtent As Extent = workDrawing.Descendants(Of Extent).FirstOrDefault

            ' For this oval the extent limits are minimums: it must be at least 1838325 wide and
            ' 295275 high, so cx 1800000 is rejected.
            If Me.MinMean.ExtentCx > workExtent.Cx.Value Then
                Return Nothing
            End If
            If Me.MinMean.ExtentCy > workExtent.Cy.Value Then
                Return Nothing
            End If

            Return workDrawing
        Catch ex As Exception
            '例外(NullReferenceException,FormatException)が発生する場合、図形がないと判定
            Return Nothing
        End Try '図形のサイズと場所を指定しているか。
    End Function

    ''' <summary>
    ''' ネットワーク研修の図形を取得
    ''' </summary>
    ''' <returns></returns>
    Private Function GetMaxMean() As Drawing

        Try
            '課題文書を読み込み
            Dim workPara As Paragraph = Me.WorkDocument.GetParagraph(Me.MaxMean.MeanText, False, True, True)
            Dim workOval As V.Oval = workPara.Descendants(Of V.Oval).FirstOrDefault

            Dim workAlternateContent As AlternateContent = workOval.Ancestors(Of AlternateContent).FirstOrDefault()
            Dim workDrawing As Drawing = workAlternateContent.Descendants(Of Drawing).FirstOrDefault
            ''段落の子孫要素(DocumentFormat.OpenXml.Vml.Oval)の祖先要素(DocumentFormat.OpenXml.AlternateContent)の子孫要素(DocumentFormat.OpenXml.Wordprocessing.Drawing)を取得
            Dim workDrawingHorizontalPosition As HorizontalPosition = workDrawing.Descendants(Of HorizontalPosition).FirstOrDefault
            If workDrawingHorizontalPosition.RelativeFrom.Value <> HorizontalRelativePositionValues.Column Then
                Return Nothing
            Else
                ' For this oval the horizontal offset must lie in a closed range from MaxMean.PosH
                ' (-619125) up to MinMean.PosH (-57150). For example, -300000 passes, -700000
                ' fails here, and -50000 fails at the next check.
                If Me.MaxMean.PosH > Long.Parse(workDrawingHorizontalPosition.PositionOffset.Text) Then
                    Return Nothing
                End If

                If Me.MaxMean.PosH <= Long.Parse(workDrawingHorizontalPosition.PositionOffset.Text) And Long.Parse(workDrawingHorizontalPosition.PositionOffset.Text) <= Me.MinMean.PosH Then
                Else
                    Return Nothing
                End If

            End If

            Dim workDrawingVerticalPosition As VerticalPosition = workDrawing.Descendants(Of VerticalPosition).FirstOrDefault
            If workDrawingVerticalPosition.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then
                Return Nothing
            Else

                ' Here PosV is a lower bound, so the offset must be at least 269875. In
                ' GetMinMean, PosV is an upper bound instead.
                If Me.MaxMean.PosV > Long.Parse(workDrawingVerticalPosition.PositionOffset.Text) Then
                    Return Nothing
                End If
            End If

            Dim workExtent As Extent = workDrawing.Descendants(Of Extent).FirstOrDefault
            ' For this oval the extent limits are maximums, at most 4629150 wide and 790575 high.
            ' This mirrors GetMinMean, where the limits are minimums.
            If workExtent.Cx.Value > Me.MaxMean.ExtentCx Then
                Return Nothing
            End If
            If workExtent.Cy.Value > Me.MaxMean.ExtentCy Then
                Return Nothing
            End If
            Return workDrawing
        Catch ex As Exception
            '例外(NullReferenceException,FormatException)が発生する場合、図形がないと判定
            Return Nothing
        End Try '図形のサイズと場所を指定しているか。
    End Function

    ''' <summary>
    ''' 課題文書と正文書の楕円情報
    ''' </summary>
    ''' <param name="workDrawing"></param>
    ''' <param name="answerDrawing"></param>
    ''' <returns></returns>
    Private Function IsSameDrawing(ByVal workDrawing As Drawing, ByVal answerDrawing As Drawing) As Boolean

        ''DrawingsのeffectExtentを比較
        Dim workEffectExtent As EffectExtent = workDrawing.Descendants(Of EffectExtent).FirstOrDefault()
        Dim answerEffectExtent As EffectExtent = answerDrawing.Descendants(Of EffectExtent).FirstOrDefault()

        ' Only the left and top effect extents are compared, and by exact value; the right and
        ' bottom edges may differ.
        If answerEffectExtent.LeftEdge.Value.Equals(workEffectExtent.LeftEdge.Value) = False Then
            Return False
        End If

        If answerEffectExtent.TopEdge.Value.Equals(workEffectExtent.TopEdge.Value) = False Then
            Return False
        End If

        ''DrawingのgraphicDataを取得
        Dim workGraphicData As A.GraphicData = workDrawing.Descendants(Of A.GraphicData).FirstOrDefault()
        Dim answerGraphicData As A.GraphicData = answerDrawing.Descendants(Of A.GraphicData).FirstOrDefault()

        ''GraphicDataのDrawingShapeの nonVisualDrawingPropertiesを取得
        Dim workNonVisualDrawing As NonVisualDrawingShapeProperties = workGraphicData.Descendants(Of NonVisualDrawingShapeProperties).FirstOrDefault
        Dim answerNonVisualDrawing As NonVisualDrawingShapeProperties = answerGraphicData.Descendants(Of NonVisualDrawingShapeProperties).FirstOrDefault
        ' A task drawing without non-visual shape properties is rejected outright. Otherwise its
        ' TextBox attribute, and later its BlackWhiteMode, are compared with the answer's through
        ' the base class helper.
        If workNonVisualDrawing Is Nothing Then
            Return False
        Else
            If Not Me.IsSameVal_OpenXmlSimpleType(workNonVisualDrawing.TextBox, answerNonVisualDrawing.TextBox, Nothing) Then
                Return False
            End If
        End If

        ''GraphicDataのDrawingShapeの shapePropertiesを取得
        Dim workShapeProperties As ShapeProperties = workGraphicData.Descendants(Of ShapeProperties).FirstOrDefault
        Dim answerShapeProperties As ShapeProperties = answerGraphicData.Descendants(Of ShapeProperties).FirstOrDefault
        If workShapeProperties Is Nothing Then
            Return False
        Else
            If Not Me.IsSameVal_OpenXmlSimpleType(workShapeProperties.BlackWhiteMode, answerShapeProperties.BlackWhiteMode, Nothing) Then
                Return False
            End If
        End If

        ' ShapePropertiesの下のPresetGeometryを取得する。
        Dim workPresetGeometry As A.PresetGeometry = workShapeProperties.Elements(Of A.PresetGeometry)().FirstOrDefault()
        Dim answerPresetGeometry As A.PresetGeometry = answerShapeProperties.Elements(Of A.PresetGeometry)().FirstOrDefault()
        If workPresetGeometry Is Nothing Then
            Return False
        Else
            If Not Me.IsSameVal_OpenXmlSimpleType(workPresetGeometry.Preset, answerPresetGeometry.Preset, Nothing) Then
                Return False
            End If

            ' Both preset geometries must either have or lack an adjust value list; the contents
            ' of the list are not compared.
            If (workPresetGeometry.AdjustValueList Is Nothing) Xor (answerPresetGeometry.AdjustValueList Is Nothing) Then
                Return False
            End If
        End If

        ' The oval must be unfilled, so a NoFill directly under the shape properties is required.
        ' The answer's fill is not consulted.
        Dim workNoFill As A.NoFill = workShapeProperties.Elements(Of A.NoFill).FirstOrDefault()
        If workNoFill Is Nothing Then
            Return False
        End If

        ' The colour comes from the first outline anywhere in the drawing. It must be a solid sRGB
        ' fill equal to MeanColor, compared case-sensitively, so "ff0000" does not match.
        Dim workOutline As A.Outline = workDrawing.Descendants(Of A.Outline).FirstOrDefault()
        Dim workSolidFill As A.SolidFill = workOutline.Elements(Of A.SolidFill).FirstOrDefault()
        Dim workRgbColorModelHex As A.RgbColorModelHex = workSolidFill.Elements(Of A.RgbColorModelHex).FirstOrDefault()

        If Not MeanColor.Equals(workRgbColorModelHex.Val.Value) Then
            Return False
        End If

        ' The subtree two levels above the Drawing is searched for a VML Shape. Any VML Shape
        ' found there rejects the drawing, while a VML Oval does not.
        Dim workVmlShape As V.Shape = workDrawing.Parent.Parent.Descendants(Of V.Shape).FirstOrDefault
        If Not IsNothing(workVmlShape) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 図表の導線情報の設定値
    ''' </summary>
    Private Class Means
        ''' <summary>
        ''' Values are set once by the constructor, and each getter compares against them in its own
        ''' direction. The same property can therefore act as a minimum in one getter and a maximum
        ''' in the other.
        ''' </summary>
        Public ReadOnly Property MeanText As String
        Public ReadOnly Property ExtentCx As Long
        Public ReadOnly Property ExtentCy As Long
        Public ReadOnly Property PosH As Long
        Public ReadOnly Property PosV As Long

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <param name="meanTextValue"></param>
        ''' <param name="extentCxValue"></param>
        ''' <param name="extentCyValue"></param>
        ''' <param name="posHValue"></param>
        ''' <param name="posVValue"></param>
        Public Sub New(ByVal meanTextValue As String, ByVal extentCxValue As Long, ByVal extentCyValue As Long, ByVal posHValue As Long, ByVal posVValue As Long)
            Me.MeanText = meanTextValue
            Me.ExtentCx = extentCxValue
            Me.ExtentCy = extentCyValue
            Me.PosH = posHValue
            Me.PosV = posVValue
        End Sub
    End Class
End Class
