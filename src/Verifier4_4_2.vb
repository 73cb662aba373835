' Checks a header task by comparing each header part of the work document with the answer
' document's header part at the same position, and runs a separate mistake check on footers.
' VerifyInner pairs header parts by index and passes each pair to IsSameHeader, which looks only
' at the first paragraph of each header. For that paragraph it compares the paragraph properties,
' the first plain run (which must hold an anchored text box) and each content-control run in
' order. Any mismatch returns False at once, so the first failing property ends the check. The
' mistake check passes only when every footer's first paragraph exists and holds no direct run.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

'4.4.2 ヘッダーまたはフッターの追加と編集
Public Class Verifier4_4_2
    '【例題】ヘッダーに日付を挿入する
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Header parts are paired by their position in the enumeration, so both documents must list
    ''' them in the same order; e.g. two work headers against three answer headers fail on the count
    ''' before any content is read.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        'ヘッダー
        Dim workHeaderParts = WorkDocument.Document.MainDocumentPart.HeaderParts
        Dim answerHeaderParts = AnswerDocument.Document.MainDocumentPart.HeaderParts
        If workHeaderParts.Count <> answerHeaderParts.Count Then
            Return False
        End If
        For n = 0 To workHeaderParts.Count - 1

            Dim wHPart = workHeaderParts.ElementAt(n)
            Dim aHPart = answerHeaderParts.ElementAt(n)

            If Not IsSameHeader(wHPart, aHPart) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Passes when there are no footers at all; otherwise each footer must have a first paragraph
    ''' with no direct Run child. A footer whose first paragraph holds text in a direct run fails,
    ''' while runs nested deeper, such as inside content controls, are not seen by Elements.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workFooterParts = WorkDocument.Document.MainDocumentPart.FooterParts
        If workFooterParts.Count = 0 Then
            Return True
        End If

        For Each workFootPart In workFooterParts
            Dim workFooter = workFootPart.Footer

            Dim workParagraph = workFooter.Elements(Of Paragraph).FirstOrDefault
            If workParagraph Is Nothing Then
                Return False
            End If
            Dim workRun = workParagraph.Elements(Of Run).FirstOrDefault
            '↓なぜか元々ある板橋区とか鎌倉のFooterParagraphが取得できない↓
            If workRun IsNot Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Overridden to always report True; the base class reads this flag.
    ''' </summary>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Two absent Header elements count as equal and one absent as a mismatch. Only the first
    ''' paragraph of each header is compared, in this order: paragraph properties, content-control
    ''' run count, first plain run, then the content-control runs pairwise by index.
    ''' </summary>
    Private Function IsSameHeader(workHeaderPart As HeaderPart,
         answerHeaderPart As HeaderPart) As Boolean
        If workHeaderPart.Header Is Nothing Xor answerHeaderPart.Header Is Nothing Then
            Return False
        ElseIf workHeaderPart.Header Is Nothing AndAlso answerHeaderPart.Header Is Nothing Then
            Return True
        End If

        Dim workHeader = workHeaderPart.Header
        Dim answerHeader = answerHeaderPart.Header

        Dim workParagraph = workHeader.Elements(Of Paragraph).FirstOrDefault
        Dim answerParagraph = answerHeader.Elements(Of Paragraph).FirstOrDefault
        If IsSameParagraphProperties(workParagraph.ParagraphProperties,
            answerParagraph.ParagraphProperties) = False Then
            Return False
        End If

        ' Only direct SdtRun children are counted, so a content control nested inside another
        ' element of the paragraph takes no part in the comparison.
        Dim workSdtRuns = workParagraph.Elements(Of SdtRun)
        Dim answerSdtRuns = answerParagraph.Elements(Of SdtRun)
        If workSdtRuns.Count <> answerSdtRuns.Count Then
            Return False
        End If
        ' The first direct Run must exist in the work header, since IsSameParagraphRun fails on a
        ' missing work run, so a header paragraph that holds only content controls fails here.
        Dim workNormalRun = workParagraph.Elements(Of Run).FirstOrDefault
        Dim answerNormalRun = answerParagraph.Elements(Of Run).FirstOrDefault
        If IsSameParagraphRun(workNormalRun, answerNormalRun) = False Then
            Return False
        End If
        For n = 0 To workSdtRuns.Count - 1
            Dim workRun = workSdtRuns(n)
            Dim answerRun = answerSdtRuns(n)
            If IsSameSdtRun(workRun, answerRun) = False Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares run colour, the floating drawing's horizontal and vertical placement, and the
    ''' text of its text box. A missing work run, or one without the anchored text box, fails.
    ''' </summary>
    Private Function IsSameParagraphRun(workRun As Run, answerRun As Run) As Boolean
        If workRun Is Nothing Then
            Return False
        End If
        ' Run properties present on one side only fail; when both are absent the colour check is
        ' skipped and the comparison moves straight to the drawing.
        If workRun.RunProperties Is Nothing Xor
           answerRun.RunProperties Is Nothing Then
            Return False
        End If
        '通常のテキストはRun
        If workRun.RunProperties IsNot Nothing AndAlso
           answerRun.RunProperties IsNot Nothing Then

            Dim wColor = workRun.RunProperties.Color
            Dim aColor = answerRun.RunProperties.Color
            If wColor Is Nothing Xor aColor Is Nothing Then
                Return False
            ElseIf wColor IsNot Nothing AndAlso aColor IsNot Nothing Then
                If IsSameVal_OpenXmlSimpleType(wColor.Val,
                                              aColor.Val, Nothing) = False Then
                    Return False
                End If
                If IsSameVal_OpenXmlSimpleType(wColor.ThemeColor,
                                              aColor.ThemeColor, Nothing) = False Then
                    Return False
                End If
            End If
        End If

        ' Descendants searches the whole run, so a drawing wrapped deeper inside it is still
        ' found; only the first drawing on each side is compared.
        Dim workDrawing = workRun.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        Dim answerDrawing = answerRun.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        '図形描画プロパティ部分を比較しています
        Dim wXAnchor = workDrawing?.Elements(Of Anchor).FirstOrDefault
        ' A run without a drawing, or an inline picture, has no Anchor, so it fails here instead
        ' of being compared.
        If wXAnchor Is Nothing Then
            Return False
        End If
        Dim aXAnchor = answerDrawing.Elements(Of Anchor).FirstOrDefault
        Dim wHorizontal = wXAnchor.Elements(Of HorizontalPosition).FirstOrDefault
        If wHorizontal Is Nothing Then
            Return False
        End If
        Dim aHorizontal = aXAnchor.Elements(Of HorizontalPosition).FirstOrDefault
        ' Alignment is compared as element text, e.g. "center" against "center". Both
        ' positions must use alignment rather than an offset; a work offset fails.
        If IsSameVal_OpenXmlSimpleType(wHorizontal.RelativeFrom,
                 aHorizontal.RelativeFrom, Nothing) = False Then
            Return False
        ElseIf aHorizontal.HorizontalAlignment.InnerText.Equals(
                                wHorizontal.HorizontalAlignment?.InnerText) = False Then
            Return False
        End If

        ' Vertical placement follows the same rule as horizontal: the same RelativeFrom and the
        ' same alignment text, e.g. page-relative top in the answer needs page-relative top in the
        ' work.
        Dim wVertical = wXAnchor.Elements(Of VerticalPosition).FirstOrDefault
        If wVertical Is Nothing Then
            Return False
        End If
        Dim aVertical = aXAnchor.Elements(Of VerticalPosition).FirstOrDefault
        If IsSameVal_OpenXmlSimpleType(wVertical.RelativeFrom,
                 aVertical.RelativeFrom, Nothing) = False Then
            Return False
        ElseIf aVertical.VerticalAlignment.InnerText.Equals(
                  wVertical.VerticalAlignment?.InnerText) = False Then
            Return False

        End If

        '描画オブジェクト部分を比較しています
        Dim wGraphicData = wXAnchor.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault
        ' The work anchor must carry graphic data; an anchor lacking it fails before the text box
        ' is looked up.
        If wGraphicData Is Nothing Then
            Return False
        End If
        Dim aGraphicData = aXAnchor.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault

        '図形描画内テキスト部分を比較しています
        Dim wTextBox = wXAnchor.Descendants(Of TextBoxContent).FirstOrDefault
        If wTextBox Is Nothing Then
            Return False
        End If
        Dim aTextBox = aXAnchor.Descendants(Of TextBoxContent).FirstOrDefault
        ' Runs are gathered from anywhere inside the text box content, across all its paragraphs,
        ' and their counts must match exactly, so splitting one answer run into two work runs
        ' fails.
        Dim wRuns = wTextBox.Descendants(Of Run)
        Dim aRuns = aTextBox.Descendants(Of Run)
        If wRuns.Count <> aRuns.Count Then
            Return False
        End If
        ' Text is compared only where the answer run has no run properties; a formatted answer run
        ' is skipped, e.g. with answer runs [bold, plain] only the second pair's text is checked.
        ' Runs are paired by index, so their order matters.
        For n = 0 To aRuns.Count - 1
            If aRuns.ElementAt(n).RunProperties IsNot Nothing Then
            Else
                If wRuns.ElementAt(n).InnerText.Equals(aRuns.ElementAt(n).InnerText) = False Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    '基本的にVerifier2_3_1と同じ
    Private Function IsSameParagraphProperties(
        workParagraphProperties As ParagraphProperties,
        answerParagraphProperties As ParagraphProperties) As Boolean

        ' Both missing means equal. Style id, justification and paragraph-mark colour each follow
        ' the same rule: set on one side only fails, absent on both passes, set on both compares
        ' the values.
        If workParagraphProperties Is Nothing Xor
           answerParagraphProperties Is Nothing Then
            Return False
        ElseIf workParagraphProperties Is Nothing AndAlso
               answerParagraphProperties Is Nothing Then
            Return True
        End If

        Dim workParagraphStyleId = workParagraphProperties.ParagraphStyleId
        Dim answerParagraphStyleId = answerParagraphProperties.ParagraphStyleId
        If workParagraphStyleId Is Nothing Xor answerParagraphStyleId Is Nothing Then
            Return False
        ElseIf workParagraphStyleId IsNot Nothing AndAlso
               answerParagraphStyleId IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workParagraphStyleId.Val,
                                          answerParagraphStyleId.Val, Nothing) = False Then
                Return False
            End If
        End If

        Dim workJustification = workParagraphProperties.Justification
        Dim answerJustification = answerParagraphProperties.Justification
        If workJustification Is Nothing Xor answerJustification Is Nothing Then
            Return False
        ElseIf workJustification IsNot Nothing AndAlso
               answerJustification IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workJustification.Val,
                                          answerJustification.Val, Nothing) = False Then
                Return False
            End If
        End If

        Dim workParagraphMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties
        Dim answerParagraphMarkRunProperties = answerParagraphProperties.ParagraphMarkRunProperties
        If workParagraphMarkRunProperties Is Nothing Xor
            answerParagraphMarkRunProperties Is Nothing Then
            Return False
        ElseIf workParagraphMarkRunProperties IsNot Nothing AndAlso
               answerParagraphMarkRunProperties IsNot Nothing Then
            ' Only the paragraph mark's colour is compared; other paragraph-mark formatting such
            ' as size or bold plays no part.
            Dim wColor = workParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault
            Dim aColor = answerParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault
            If wColor Is Nothing Xor aColor Is Nothing Then
                Return False
            ElseIf wColor IsNot Nothing AndAlso aColor IsNot Nothing Then
                If IsSameVal_OpenXmlSimpleType(wColor.Val,
                                              aColor.Val, Nothing) = False Then
                    Return False
                End If
                If IsSameVal_OpenXmlSimpleType(wColor.ThemeColor,
                                              aColor.ThemeColor, Nothing) = False Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    'ヘッダーのSDTの編集は基本的にVerifier_2023_kyotoのVerifier5_3_3と同じ
    '違うのは、日付の文字色
    Private Function IsSameSdtRun(workSdtRun As SdtRun, answerSdtRun As SdtRun) As Boolean
        ' Both sides without properties return True at once, so the content text is not compared
        ' in that case.
        Dim workSdtProperties = workSdtRun.SdtProperties
        Dim answerSdtProperties = answerSdtRun.SdtProperties
        If workSdtProperties Is Nothing Xor answerSdtProperties Is Nothing Then
            Return False
        ElseIf workSdtProperties Is Nothing AndAlso answerSdtProperties Is Nothing Then
            Return True
        End If

        Dim workSdtRunProperties = workSdtProperties.Elements(Of RunProperties).FirstOrDefault
        Dim answerSdtRunProperties = answerSdtProperties.Elements(Of RunProperties).FirstOrDefault
        ' The colour's theme value and hex value must both match; a colour set on one side
        ' only fails.
        If IsSameVal_OpenXmlSimpleType(workSdtRunProperties?.Color?.ThemeColor,
                 answerSdtRunProperties?.Color?.ThemeColor, Nothing) = False Then
            Return False
        ElseIf IsSameVal_OpenXmlSimpleType(workSdtRunProperties?.Color?.Val,
                answerSdtRunProperties?.Color?.Val, Nothing) = False Then
            Return False
        End If

        ' An alias set on one side only fails; when both have one, the values must match.
        Dim workSdtAlias = workSdtProperties.Elements(Of SdtAlias).FirstOrDefault
        Dim answerSdtAlias = answerSdtProperties.Elements(Of SdtAlias).FirstOrDefault
        If workSdtAlias Is Nothing Xor answerSdtAlias Is Nothing Then
            Return False
        ElseIf workSdtAlias IsNot Nothing AndAlso answerSdtAlias IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workSdtAlias.Val,
            answerSdtAlias.Val, Nothing) = False Then
                Return False
            End If
        End If

        'SDTタグ内の中身の判定
        Dim workRun = workSdtRun.SdtContentRun
        Dim answerRun = answerSdtRun.SdtContentRun
        If workRun Is Nothing Xor answerRun Is Nothing Then
            Return False
        ElseIf workRun Is Nothing AndAlso answerRun Is Nothing Then
            Return True
        End If

        ' Content is compared as concatenated text, so the displayed value must match exactly; the
        ' same date written in a different format would fail.
        If workRun.InnerText.Equals(answerRun.InnerText) = False Then
            Return False
        End If
        Return True
    End Function

End Class
