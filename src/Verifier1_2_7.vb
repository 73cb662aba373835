' Checks a placed picture in the work document against the answer document, accepting either of
' two ways of locating it. VerifyInner tries IsVerifyInnerPattern_B first and falls back to
' IsVerifyInnerPattern_A, so the task passes if either one succeeds. Both patterns require the
' picture to sit in the paragraph that GetParagraph finds for AfterParagraphText. It must also be
' a floating anchor with the answer's wrapping, and it must share the answer's horizontal and
' vertical RelativeFrom and alignment. Pattern B also compares the embedded image's byte length,
' which it reaches through GetMainDocumentImagePart.
Imports DocumentFormat.OpenXml.Packaging
Imports System.IO.Packaging
Imports System.Reflection
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DP = DocumentFormat.OpenXml.Drawing.Pictures

Public Class Verifier1_2_7
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "陶器_bp.png"
    Private Const AfterParagraphText As String = "和食器の名称"

    Protected Overrides Function VerifyInner() As Boolean

        ' Pattern B adds the image check. When it fails, pattern A still passes a drawing found
        ' through GetDrawing if its paragraph and layout match.
        If IsVerifyInnerPattern_B(AfterParagraphText) = False Then
            If IsVerifyInnerPattern_A(TargetText) = False Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function IsVerifyInnerPattern_A(ByVal sTargetText As String) As Boolean

        Dim work_drawing As Drawing = WorkDocument.GetDrawing(sTargetText)

        If work_drawing Is Nothing Then
            Return False
        End If

        ' The answer drawing is looked up by the TargetText constant, whatever text was passed in
        ' as sTargetText.
        Dim answer_drawing As Drawing = AnswerDocument.GetDrawing(TargetText)

        '段落位置の検査
        Dim w_srcPara As Paragraph = work_drawing.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph).FirstOrDefault
        ' Both indexes come from the same GetParagraphs list, so equal values mean the drawing
        ' lives in the very paragraph that GetParagraph returns for AfterParagraphText.
        Dim work_index As Integer = WorkDocument.GetParagraphs.IndexOf(w_srcPara)


        Dim work_afterPara As DocumentFormat.OpenXml.Wordprocessing.Paragraph = WorkDocument.GetParagraph(AfterParagraphText, True, False, True)
        Dim work_afterIndex As Integer = WorkDocument.GetParagraphs.IndexOf(work_afterPara)

        If work_index.Equals(work_afterIndex) = False Then
            Return False
        End If

        '＊レイアウトの検査
        Dim work_anchor As DW.Anchor = work_drawing.Anchor
        Dim answer_anchor As DW.Anchor = answer_drawing.Anchor

        ' A missing anchor means the picture is placed inline with text, which fails the layout
        ' check outright.
        If work_anchor Is Nothing Then
            Return False
        End If

        Dim work_wrapSquare As DW.WrapSquare = work_anchor.Elements(Of DW.WrapSquare).FirstOrDefault

        ' Square wrapping is accepted only when its WrapText side setting matches the answer's,
        ' and the answer is expected to carry a WrapSquare as well.
        If work_wrapSquare IsNot Nothing Then
            Dim answer_wrapSquare As DW.WrapSquare = answer_anchor.Elements(Of DW.WrapSquare).FirstOrDefault

            If IsSameVal_OpenXmlSimpleType(work_wrapSquare.WrapText, answer_wrapSquare.WrapText, Nothing) = False Then
                Return False
            End If
        Else
            '訂正１　2015/6/26
            If work_anchor.BehindDoc.Value = True Then
                Return False
            End If
            '訂正１　ここまで

            Dim work_wrapNone As DW.WrapNone = work_anchor.Elements(Of DW.WrapNone).FirstOrDefault

            If work_wrapNone Is Nothing Then
                Return False
            End If
        End If

        ' The position element may sit anywhere under the anchor. Both the frame it is measured
        ' from and its alignment child must match the answer's, and the vertical check below
        ' repeats the same two steps.
        Dim work_HorizPos As DW.HorizontalPosition = work_anchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault

        If work_HorizPos Is Nothing Then
            Return False
        End If

        Dim answer_HorizPos As DW.HorizontalPosition = answer_anchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault

        If IsSameVal_OpenXmlSimpleType(work_HorizPos.RelativeFrom, answer_HorizPos.RelativeFrom, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlLeafElement(work_HorizPos.HorizontalAlignment, answer_HorizPos.HorizontalAlignment) = False Then
            Return False
        End If

        Dim work_VertPos As DW.VerticalPosition = work_anchor.Descendants(Of DW.VerticalPosition).FirstOrDefault

        If work_VertPos Is Nothing Then
            Return False
        End If

        Dim answer_VertPos As DW.VerticalPosition = answer_anchor.Descendants(Of DW.VerticalPosition).FirstOrDefault

        If IsSameVal_OpenXmlSimpleType(work_VertPos.RelativeFrom, answer_VertPos.RelativeFrom, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlLeafElement(work_VertPos.VerticalAlignment, answer_VertPos.VerticalAlignment) = False Then
            Return False
        End If

        Return True
    End Function

    Private Function IsVerifyInnerPattern_B(ByVal sParagraphText As String) As Boolean

        ' Here the drawing is the last one inside the paragraph that GetParagraph returns with
        ' different flags from the position lookup below. The null-conditional turns a missing
        ' paragraph into Nothing, and so into False.
        Dim work_drawing As Drawing = WorkDocument.GetParagraph(sParagraphText, False, True, True)?.Descendants(Of Drawing).LastOrDefault
        Dim answer_drawing As Drawing = AnswerDocument.GetDrawing(TargetText)

        If work_drawing Is Nothing Then
            Return False
        End If

        '段落位置の検査
        Dim w_srcPara As Paragraph = work_drawing.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph).FirstOrDefault
        Dim work_index As Integer = WorkDocument.GetParagraphs.IndexOf(w_srcPara)

        Dim work_afterPara As DocumentFormat.OpenXml.Wordprocessing.Paragraph = WorkDocument.GetParagraph(AfterParagraphText, True, False, True)
        Dim work_afterIndex As Integer = WorkDocument.GetParagraphs.IndexOf(work_afterPara)

        If work_index.Equals(work_afterIndex) = False Then
            Return False
        End If

        '＊レイアウトの検査
        Dim work_anchor As DW.Anchor = work_drawing.Anchor

        If work_anchor Is Nothing Then
            Return False
        End If

        Dim answer_anchor As DW.Anchor = answer_drawing.Anchor
        Dim work_wrapSquare As DW.WrapSquare = work_anchor.Elements(Of DW.WrapSquare).FirstOrDefault

        If work_wrapSquare IsNot Nothing Then
            Dim answer_wrapSquare As DW.WrapSquare = answer_anchor.Elements(Of DW.WrapSquare).FirstOrDefault

            If IsSameVal_OpenXmlSimpleType(work_wrapSquare.WrapText, answer_wrapSquare.WrapText, Nothing) = False Then
                Return False
            End If
        Else
            '訂正１　2015/6/26
            If work_anchor.BehindDoc.Value = True Then
                Return False
            End If
            '訂正１　ここまで

            Dim work_wrapNone As DW.WrapNone = work_anchor.Elements(Of DW.WrapNone).FirstOrDefault

            If work_wrapNone Is Nothing Then
                Return False
            End If
        End If

        Dim work_HorizPos As DW.HorizontalPosition = work_anchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault

        If work_HorizPos Is Nothing Then
            Return False
        End If

        Dim answer_HorizPos As DW.HorizontalPosition = answer_anchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault

        If IsSameVal_OpenXmlSimpleType(work_HorizPos.RelativeFrom, answer_HorizPos.RelativeFrom, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlLeafElement(work_HorizPos.HorizontalAlignment, answer_HorizPos.HorizontalAlignment) = False Then
            Return False
        End If

        Dim work_VertPos As DW.VerticalPosition = work_anchor.Descendants(Of DW.VerticalPosition).FirstOrDefault

        If work_VertPos Is Nothing Then
            Return False
        End If

        Dim answer_VertPos As DW.VerticalPosition = answer_anchor.Descendants(Of DW.VerticalPosition).FirstOrDefault

        If IsSameVal_OpenXmlSimpleType(work_VertPos.RelativeFrom, answer_VertPos.RelativeFrom, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlLeafElement(work_VertPos.VerticalAlignment, answer_VertPos.VerticalAlignment) = False Then
            Return False
        End If

        '＊イメージ画像の検査
        Dim work_BlipFill As DP.BlipFill = work_drawing.Descendants(Of DP.BlipFill).LastOrDefault
        Dim answer_BlipFill As DP.BlipFill = answer_drawing.Descendants(Of DP.BlipFill).LastOrDefault
        Dim work_ImagePart As ZipPackagePart = Me.GetMainDocumentImagePart(WorkDocument.Document.MainDocumentPart, work_BlipFill.Blip.Embed)
        Dim answer_ImagePart As ZipPackagePart = Me.GetMainDocumentImagePart(AnswerDocument.Document.MainDocumentPart, answer_BlipFill.Blip.Embed)

        ' The images count as the same when their part streams have equal length in bytes; their
        ' contents are not compared.
        If work_ImagePart.GetStream.Length <> answer_ImagePart.GetStream.Length Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves a relationship id to the package part of the matching image. It scans the main
    ''' document part's child parts, reads the non-public PackagePart property through reflection,
    ''' and takes its Part member late-bound, since GetValue returns Object. It returns Nothing when
    ''' no id matches, when the property is absent, or when the value is not a ZipPackagePart.
    ''' </summary>
    Private Function GetMainDocumentImagePart(ByVal pMainDocumentPart As MainDocumentPart, ByVal TargetRelationshipId As String) As ZipPackagePart

        For Each item As IdPartPair In pMainDocumentPart.Parts

            If String.Equals(TargetRelationshipId, item.RelationshipId) Then

                Dim pImagePart As ImagePart = CType(item.OpenXmlPart, ImagePart)
                Dim propInfo As PropertyInfo = pImagePart.GetType().GetProperty("PackagePart", BindingFlags.Instance Or BindingFlags.NonPublic)

                If propInfo Is Nothing = False Then

                    ' Open XML SDK 3 wraps the package part; its Part is the ZipPackagePart.
                    Dim value As Object = propInfo.GetValue(pImagePart).Part

                    If value Is Nothing = False Then

                        If TypeOf value Is ZipPackagePart Then
                            Return CType(value, ZipPackagePart)
                        End If

                    End If

                End If

            End If

        Next

        Return Nothing
    End Function
End Class
