' Checks that the work document has a styled text watermark in its headers. The watermark must be
' a VML shape in a header run, centred horizontally and vertically relative to the margin, half
' transparent, and showing one of two given texts in a given font and size. VerifyInner follows a
' fixed chain (block, content, paragraph, run, picture, shape) in every header that has a
' content-control block, and every such header must pass. VerifyRealInner finds a single run
' instead, preferring the result of GetHeaderRunFromSdtBlock and falling back to
' GetHeaderRunFromSdtRun, and applies the same checks to that one shape.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Office
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Packaging

' I-1-2　図(スタイル付き透かし)の挿入
Public Class Verifier1_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "複製を禁ず"

    Private Const TargetText2 As String = "極秘"
    ''' <summary>
    ''' Style fragments are matched as substrings of the shape's style text, so their order and any
    ''' other properties in the style do not matter.
    ''' </summary>
    Private ShapeStylePositionH As String = "mso-position-horizontal:center"
    Private ShapeStylePositionHRel As String = "mso-position-horizontal-relative:margin"
    Private ShapeStylePositionV As String = "mso-position-vertical:center"
    Private ShapeStylePositionVRel As String = "mso-position-vertical-relative:margin"
    ''' <summary>
    ''' This fragment is used the opposite way from the four above: a style that contains it is
    ''' rejected.
    ''' </summary>
    Private ShapeStyleRotation As String = "rotation:315"

    ''' <summary>
    ''' The font family includes the literal double quotes that surround the font name in the style
    ''' text.
    ''' </summary>
    Private Const TextPathStyleFontFamily As String = "font-family:""ＭＳ 明朝"""
    Private Const TextPathStyleFontSize As String = "font-size:1pt"

    Protected Overrides Function VerifyInner() As Boolean

        ' Only headers that contain a content-control block at some depth are checked. Headers
        ' without one are ignored, and if no header has one the check fails.
        Dim headerParts As IEnumerable(Of HeaderPart) = WorkDocument.Document.MainDocumentPart.HeaderParts.Where(Function(t) t.Header.Descendants(Of SdtBlock)().FirstOrDefault() IsNot Nothing)

        If headerParts.Count() = 0 Then
            Return False
        End If

        ' Every selected header must pass, so one header with a differently built watermark fails
        ' the whole check.
        For Each headerPart As HeaderPart In headerParts

            Dim header As Header = headerPart.Header

            ' Elements looks only at direct children, so a header whose block was found by
            ' Descendants but is nested deeper returns False here.
            Dim sdtblock As SdtBlock = header.Elements(Of SdtBlock)().FirstOrDefault()
            If sdtblock Is Nothing Then
                Return False
            End If
            Dim sdtContentBlock As SdtContentBlock = sdtblock.SdtContentBlock
            If sdtContentBlock Is Nothing Then
                Return False
            End If
            Dim p As Paragraph = sdtContentBlock.Elements(Of Paragraph)().FirstOrDefault()
            If p Is Nothing Then
                Return False
            End If
            Dim r As Run = p.Elements(Of Run)().FirstOrDefault()
            If r Is Nothing Then
                Return False
            End If

            Dim pict As Picture = r.Elements(Of Picture)().FirstOrDefault()
            If pict Is Nothing Then
                Return False
            End If
            Dim shape As Shape = pict.Elements(Of Shape)().FirstOrDefault()

            If shape Is Nothing Then
                Return False
            End If
            Dim shapeStyle As String = shape.Style.InnerText
            If shapeStyle.Contains(ShapeStylePositionH) = False Then
                Return False
            End If
            If shapeStyle.Contains(ShapeStylePositionHRel) = False Then
                Return False
            End If
            If shapeStyle.Contains(ShapeStylePositionV) = False Then
                Return False
            End If
            If shapeStyle.Contains(ShapeStylePositionVRel) = False Then
                Return False
            End If
            If shapeStyle.Contains(ShapeStyleRotation) = True Then
                Return False
            End If

            Dim fill As Fill = shape.Elements(Of Fill)().FirstOrDefault()
            If fill Is Nothing Then
                Return False
            End If
            ' Opacity must be written exactly as .5, so an equivalent spelling such as 0.5 fails
            ' this string comparison.
            If ".5".Equals(fill.Opacity.InnerText) = False Then
                Return False
            End If

            Dim textPath As TextPath = shape.Elements(Of TextPath)().FirstOrDefault()
            If textPath Is Nothing Then
                Return False
            End If
            ' Either watermark text is accepted, but the match is exact, so extra surrounding
            ' spaces fail.
            If (TargetText.Equals(textPath.String.InnerText) Or TargetText2.Equals(textPath.String.InnerText)) = False Then
                Return False
            End If
            Dim txtPathStyle As String = textPath.Style.InnerText
            If txtPathStyle.Contains(TextPathStyleFontFamily) = False Then
                Return False
            End If
            If txtPathStyle.Contains(TextPathStyleFontSize) = False Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Accepts the watermark whether its run sits inside a block-level content control or inside a
    ''' run-level content control within a header paragraph. Only the single run chosen below is
    ''' checked.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean

        '「複製を禁ず」のテキストを含むスタイル付き透かしが挿入されていることを保証
        Dim headerParts As IEnumerable(Of HeaderPart) = WorkDocument.Document.MainDocumentPart.HeaderParts.Where(Function(t) t.Header.Descendants(Of SdtBlock)() IsNot Nothing)

        If headerParts.Count() = 0 Then
            Return False
        End If

        'WordのUIで挿入したスタイル付き透かしはSdtBlock内のRunとして作成されるため
        'SdtRun内にShapeが配置されていれば対象とする
        Dim workSdtBlockRun As Run = GetHeaderRunFromSdtBlock(headerParts)
        Dim workSdtRun As Run = GetHeaderRunFromSdtRun(headerParts)

        Dim targetRun As Run = Nothing

        ' A run from a block-level control takes priority, and the run-level one is used only when
        ' no block run was found.
        If workSdtBlockRun IsNot Nothing Then
            targetRun = workSdtBlockRun
        ElseIf workSdtRun IsNot Nothing Then
            targetRun = workSdtRun
        Else
            Return False
        End If

        ' The picture must be a direct child of the chosen run. Because each helper keeps the last
        ' run it finds, a chosen run without a picture fails even if another header holds the
        ' watermark.
        Dim pict As Picture = targetRun.Elements(Of Picture)().FirstOrDefault()

        If pict Is Nothing Then
            Return False
        End If
        Dim shape As Shape = pict.Elements(Of Shape)().FirstOrDefault()

        If shape Is Nothing Then
            Return False
        End If
        Dim shapeStyle As String = shape.Style.InnerText
        If shapeStyle.Contains(ShapeStylePositionH) = False Then
            Return False
        End If
        If shapeStyle.Contains(ShapeStylePositionHRel) = False Then
            Return False
        End If
        If shapeStyle.Contains(ShapeStylePositionV) = False Then
            Return False
        End If
        If shapeStyle.Contains(ShapeStylePositionVRel) = False Then
            Return False
        End If
        If shapeStyle.Contains(ShapeStyleRotation) = True Then
            Return False
        End If

        Dim fill As Fill = shape.Elements(Of Fill)().FirstOrDefault()
        If fill Is Nothing Then
            Return False
        End If
        If ".5".Equals(fill.Opacity.InnerText) = False Then
            Return False
        End If

        Dim textPath As TextPath = shape.Elements(Of TextPath)().FirstOrDefault()
        If textPath Is Nothing Then
            Return False
        End If
        If (TargetText.Equals(textPath.String.InnerText) Or TargetText2.Equals(textPath.String.InnerText)) = False Then
            Return False
        End If
        Dim txtPathStyle As String = textPath.Style.InnerText
        If txtPathStyle.Contains(TextPathStyleFontFamily) = False Then
            Return False
        End If
        If txtPathStyle.Contains(TextPathStyleFontSize) = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the first run of the first paragraph in the last content-control block found across
    ''' all headers, or Nothing. An incomplete block, one with no content, paragraph or run, ends
    ''' the search at once with Nothing and discards any run already found. For example, a complete
    ''' block A followed by a block B with no run yields Nothing.
    ''' </summary>
    Private Function GetHeaderRunFromSdtBlock(ByVal headerParts As IEnumerable(Of HeaderPart)) As Run

        Dim runFromSdtBlock As Run = Nothing

        For Each header As HeaderPart In headerParts

            Dim workHeader As Header = header.Header

            Dim workSdtBlocks As IEnumerable(Of SdtBlock) = workHeader.Elements(Of SdtBlock)()
            Dim workParagraph As Paragraph = workHeader.Elements(Of Paragraph)().FirstOrDefault()

            ' Only direct child blocks of the header are scanned here.
            If workSdtBlocks.Count() > 0 Then
                For Each sdtblock As SdtBlock In workSdtBlocks
                    If sdtblock IsNot Nothing Then
                        Dim sdtContentBlock As SdtContentBlock = sdtblock.Elements(Of SdtContentBlock)().FirstOrDefault()
                        If sdtContentBlock Is Nothing Then
                            Return Nothing
                        End If
                        Dim sdtContentParagraph As Paragraph = sdtContentBlock.Elements(Of Paragraph)().FirstOrDefault()
                        If sdtContentParagraph Is Nothing Then
                            Return Nothing
                        End If

                        Dim sdtContentRun As Run = sdtContentParagraph.Elements(Of Run)().FirstOrDefault()
                        If sdtContentRun Is Nothing Then
                            Return Nothing
                        End If

                        runFromSdtBlock = sdtContentRun
                    End If

                Next

            End If

        Next

        Return runFromSdtBlock

    End Function

    ''' <summary>
    ''' Looks only at run-level content controls that are direct children of each header's first
    ''' paragraph, and returns the first run inside the last such control, or Nothing. As in the
    ''' block helper, a control with no content or no run returns Nothing at once.
    ''' </summary>
    Private Function GetHeaderRunFromSdtRun(ByVal headerParts As IEnumerable(Of HeaderPart)) As Run

        Dim runFromSdtRun As Run = Nothing

        For Each header As HeaderPart In headerParts

            Dim workHeader As Header = header.Header

            Dim workSdtBlocks As IEnumerable(Of SdtBlock) = workHeader.Elements(Of SdtBlock)()
            Dim workParagraph As Paragraph = workHeader.Elements(Of Paragraph)().FirstOrDefault()

            If workParagraph IsNot Nothing Then
                Dim sdtRuns As IEnumerable(Of SdtRun) = workParagraph.Elements(Of SdtRun)()

                For Each sdtRun As SdtRun In sdtRuns
                    If sdtRun IsNot Nothing Then

                        ' Count on the content element counts its child elements, so an empty
                        ' control ends the search.
                        If sdtRun.SdtContentRun.Count() = 0 Then
                            Return Nothing
                        End If

                        Dim sdtContentRun As Run = sdtRun.SdtContentRun.Elements(Of Run)().FirstOrDefault()

                        If sdtContentRun Is Nothing Then
                            Return Nothing
                        End If

                        runFromSdtRun = sdtContentRun
                    End If

                Next

            End If

        Next

        Return runFromSdtRun

    End Function
End Class
