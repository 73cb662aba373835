' Checks the text box containing 入場無料！ against the answer: wrapping style, exact size, horizontal
' and vertical placement, and the VML shape id. Each axis passes either by using the answer's
' relativeFrom together with the same align element, or by using one other fixed reference frame
' with an offset inside a window around HorizontalOffset or VerticalOffset. Drawings are found in
' both documents by their text. A missing drawing, position element or shape in the work document
' returns False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WD = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml
Imports A = DocumentFormat.OpenXml.Drawing

Public Class Verifier4_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Const targetText = "入場無料！"

    ''' <summary>
    ''' 垂直オフセット値
    ''' </summary>
    ''' <remarks></remarks>
    Const VerticalOffset = 12065
    ''' <summary>
    ''' 水平オフセット値
    ''' </summary>
    ''' <remarks></remarks>
    Const HorizontalOffset = 4277995

    ''' <summary>
    ''' 問題で使用するVerify処理をここに記述
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        ' 作業ファイルと解答ファイルの「wps:txbx」要素（DocumentFormat.OpenXml.Vml.Shape）を特定する
        Dim workDrawing As W.Drawing = WorkDocument.GetDrawingByText(targetText)
        If workDrawing Is Nothing Then Return False
        Dim ansDrawing As W.Drawing = AnswerDocument.GetDrawingByText(targetText)

        ' <wp:anchor>
        Dim workAnchor As WD.Anchor = workDrawing.Anchor
        Dim ansAnchor As WD.Anchor = ansDrawing.Anchor

        ' 折り返し
        Dim workSquare = workAnchor.Elements(Of WD.WrapSquare).FirstOrDefault
        ' With square wrapping, its wrapText side setting must equal the answer's. Otherwise the
        ' box must be in front of text, meaning behindDoc is false and a wrapNone element is
        ' present.
        If workSquare IsNot Nothing Then
            Dim ansSquare = ansAnchor.Elements(Of WD.WrapSquare).FirstOrDefault
            If IsSameVal_OpenXmlSimpleType(workSquare.WrapText, ansSquare.WrapText) = False Then Return False
        Else
            ' 全面
            If workAnchor.BehindDoc.Value = True Then Return False
            Dim workWrapNone = workAnchor.Elements(Of WD.WrapNone).FirstOrDefault
            If workWrapNone Is Nothing Then Return False
        End If

        ' 作業ファイルと解答ファイルの「<wp:extent cx="3992880" cy="533400"/>」を特定し、同値であること
        If workAnchor.Extent.Cx.Value <> ansAnchor.Extent.Cx.Value Then Return False
        ' Width and height must equal the answer's extent exactly, in EMUs.
        If workAnchor.Extent.Cy.Value <> ansAnchor.Extent.Cy.Value Then Return False

        ' 作業ファイルと解答ファイルの「<wp:positionH relativeFrom = "margin" >」を特定する
        Dim workPositionH = workAnchor.Descendants(Of WD.HorizontalPosition).FirstOrDefault
        If workPositionH Is Nothing Then Return False
        Dim ansPositionH = ansAnchor.Descendants(Of WD.HorizontalPosition).FirstOrDefault
        ' When the work box uses the same horizontal relativeFrom as the answer, its align element
        ' must match the answer's. Otherwise only a column-relative offset is accepted.
        If (IsSameVal_OpenXmlSimpleType(workPositionH.RelativeFrom, ansPositionH.RelativeFrom)) Then
            ' 「<wp:align>right</wp:align>」要素を特定し、「right」と設定されていること
            If IsSameVal_OpenXmlLeafElement(workPositionH.HorizontalAlignment, ansPositionH.HorizontalAlignment) = False Then Return False
        Else
            ' 「<wp:posOffset>～</wp:posOffset>」要素を特定する
            If workPositionH.RelativeFrom.Value <> WD.HorizontalRelativePositionValues.Column Then Return False
            If workPositionH.PositionOffset Is Nothing Then Return False
            ' Integer.Parse throws on non-numeric offset text instead of returning False. The
            ' window is HorizontalOffset ± 30000: 4277995 - 30000 = 4247995 up to 4307995, both
            ' ends included.
            Dim offset = Integer.Parse(workPositionH.PositionOffset.Text)
            ' ・「4247995」～「4307995」であること
            If offset < (HorizontalOffset - 30000) OrElse (HorizontalOffset + 30000) < offset Then Return False
        End If

        ' 作業ファイルと解答ファイルの「<wp:positionV relativeFrom = "line" >」を特定する
        Dim workPositionV = workAnchor.Descendants(Of WD.VerticalPosition).FirstOrDefault
        If workPositionV Is Nothing Then Return False
        Dim ansPositionV = ansAnchor.Descendants(Of WD.VerticalPosition).FirstOrDefault
        ' The vertical axis uses the same scheme: a matching relativeFrom requires an equal align
        ' element, and any other frame must be paragraph-relative.
        If (IsSameVal_OpenXmlSimpleType(workPositionV.RelativeFrom, ansPositionV.RelativeFrom)) Then
            ' 「<wp:align>inside</wp:align>」要素を特定し、「inside」と設定されていること
            If IsSameVal_OpenXmlLeafElement(workPositionV.VerticalAlignment, ansPositionV.VerticalAlignment) = False Then Return False
        Else
            ' 「<wp:posOffset>～</wp:posOffset>」要素を特定する
            If workPositionV.RelativeFrom.Value <> WD.VerticalRelativePositionValues.Paragraph Then Return False
            If workPositionV.PositionOffset Is Nothing Then Return False
            ' The window is VerticalOffset ± 20000: 12065 - 20000 = -7935 up to 32065 inclusive,
            ' so small negative offsets pass.
            Dim offset = Integer.Parse(workPositionV.PositionOffset.Text)
            ' ・「-7935」～「32065」であること
            If offset < (VerticalOffset - 20000) OrElse (VerticalOffset + 20000) < offset Then Return False
        End If

        ' 作業ファイルと解答ファイルの「Id属性」を特定し、同値であること
        Dim workShape As V.Shape = workDrawing.Parent.Parent.Descendants(Of V.Shape)().FirstOrDefault
        If workShape Is Nothing Then Return False
        Dim ansShape As V.Shape = ansDrawing.Parent.Parent.Descendants(Of V.Shape)().FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(workShape.Id, ansShape.Id) = False Then Return False

        Return True
    End Function


End Class
