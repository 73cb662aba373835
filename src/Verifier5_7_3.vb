' Grades a header-and-footer task by comparing the worked Word document with the answer document.
' VerifyInner requires both documents to have the same number of header parts, then pairs them by
' position. IsSameHeader checks each header's first paragraph through the other IsSame helpers:
' paragraph properties, plain runs and content controls. VerifyInnerMistake applies the same
' count-then-pair pattern to footer parts. There it rejects any worked footer built with a table
' and otherwise compares the whole footer text.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 実データの採点時にミスした時検証する必要があるかを指し示すフラグ
    ''' </summary>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workHeaderParts = WorkDocument.Document.MainDocumentPart.HeaderParts
        Dim answerHeaderParts = AnswerDocument.Document.MainDocumentPart.HeaderParts

        '数が異なる場合
        If workHeaderParts.Count() <> answerHeaderParts.Count() Then
            Return False
        End If

        ' Headers are paired by position, so the nth worked header part is checked against the nth
        ' answer header part, and the first mismatch ends the loop.
        For index As Integer = 0 To workHeaderParts.Count() - 1
            Dim workHeader = workHeaderParts(index)
            Dim answerHeader = answerHeaderParts(index)

            If Not IsSameHeader(workHeader, answerHeader) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Compares footers with the same rule VerifyInner uses for headers: equal counts first, then
    ''' pairwise by index.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workFooterParts = WorkDocument.Document.MainDocumentPart.FooterParts
        Dim answerFooterParts = AnswerDocument.Document.MainDocumentPart.FooterParts

        '数が異なる場合
        If workFooterParts.Count() <> answerFooterParts.Count() Then
            Return False
        End If

        For index As Integer = 0 To workFooterParts.Count - 1
            Dim workFooter = workFooterParts(index)
            Dim answerFooter = answerFooterParts(index)

            If Not IsSameFooter(workFooter, answerFooter) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' ヘッダーパートを比較します
    ''' </summary>
    ''' <param name="workHeaderPart">Wordデータのヘッダーパート</param>
    ''' <param name="answerHeaderPart">解答データのヘッダーパート</param>
    ''' <returns>同じ場合True</returns>
    Private Function IsSameHeader(workHeaderPart As HeaderPart, answerHeaderPart As HeaderPart) As Boolean

        ' Xor is True when exactly one side lacks a Header element, which fails; when both lack
        ' one, the pair is treated as equal.
        If (workHeaderPart.Header Is Nothing) Xor (answerHeaderPart.Header Is Nothing) Then
            Return False
        ElseIf (workHeaderPart.Header Is Nothing) AndAlso (answerHeaderPart.Header Is Nothing) Then
            'ヘッダーが存在しない場合
            Return True
        End If
        ' Only the first paragraph of each header is examined, so later paragraphs never affect
        ' the result.
        Dim workHeaderParagraph = workHeaderPart.Header.Elements(Of Paragraph).FirstOrDefault()
        Dim answerHeaderParagraph = answerHeaderPart.Header.Elements(Of Paragraph).FirstOrDefault()

        '段落プロパティの比較
        If (Not IsSameParagraphProperties(workHeaderParagraph.ParagraphProperties, answerHeaderParagraph.ParagraphProperties)) Then
            Return False
        End If

        ' The number of content controls decides the branch: equal counts compare the controls one
        ' by one, and differing counts fall into the single layout accepted below.
        Dim workHeaderSdtRun = workHeaderParagraph.Elements(Of SdtRun)()
        Dim answerHeaderSdtRun = answerHeaderParagraph.Elements(Of SdtRun)()

        'SdtRunの数が異なる場合
        If workHeaderSdtRun.Count() <> answerHeaderSdtRun.Count() Then
            ' Differing counts pass only when the worked paragraph has exactly one content control
            ' and exactly two plain runs. The worked second plain run is then matched against the
            ' answer's second content control, so the answer paragraph is expected to hold at
            ' least two controls.
            Dim workHeaderRun = workHeaderParagraph.Elements(Of Run)
            Dim answerHeaderRun = answerHeaderParagraph.Elements(Of Run).FirstOrDefault()
            'SdtRunが1でRunが2つある場合以外はNG
            If Not (workHeaderSdtRun.Count() = 1 And workHeaderRun.Count() = 2) Then Return False

            ' The worked first run is compared with the answer's first run, and the worked file's
            ' only content control with the answer's first one.
            If Not IsSameParagraphRun(workHeaderRun(0), answerHeaderRun) Then Return False

            If Not IsSameSdtRun(workHeaderSdtRun(0), answerHeaderSdtRun(0)) Then Return False

            ' Colour is read from the worked second plain run's own properties, but on the answer
            ' side it comes from the run properties inside the second content control's
            ' properties. The null-conditional chain below hands Nothing to the comparer when
            ' either side lacks properties or colour.
            Dim runProp0 = workHeaderRun(1).Elements(Of RunProperties).FirstOrDefault()
            Dim runProp1 = answerHeaderSdtRun(1).SdtProperties.Elements(Of RunProperties).FirstOrDefault()

            'テキストの色「黒テキスト」の比較
            If Not IsSameVal_OpenXmlSimpleType(runProp0?.Color?.ThemeColor, runProp1?.Color?.ThemeColor, Nothing) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(runProp0?.Color?.Val, runProp1?.Color?.Val, Nothing) Then Return False

            'エイリアスの比較
            Dim sdtAlias0 = runProp0.Elements(Of SdtAlias)().FirstOrDefault()
            Dim sdtAlias1 = runProp1.Elements(Of SdtAlias)().FirstOrDefault()
            If (sdtAlias0 Is Nothing) Xor (sdtAlias1 Is Nothing) Then
                Return False
            ElseIf (sdtAlias0 IsNot Nothing) AndAlso (sdtAlias1 IsNot Nothing) Then
                If Not IsSameVal_OpenXmlSimpleType(sdtAlias0.Val, sdtAlias1.Val, Nothing) Then Return False
            End If


            'テキストの比較
            Dim sdtContentRun = answerHeaderSdtRun(1).SdtContentRun
            ' Last comes the text itself: the worked second run must equal the text inside the
            ' answer's second content control.
            If Not workHeaderRun(1).InnerText.Equals(sdtContentRun.InnerText) Then Return False

        Else
            '日付があった場合は、Runとして、[年月日]というテキストが来て、
            'その後にSdtRunが来ると期待しているので、SdtRunが0の場合Runに[年月日]があったら
            'NGとして出力する
            Dim workHeaderRun = workHeaderParagraph.Elements(Of Run).FirstOrDefault()
            Dim answerHeaderRun = answerHeaderParagraph.Elements(Of Run).FirstOrDefault()

            If Not IsSameParagraphRun(workHeaderRun, answerHeaderRun) Then Return False

            For iSdt As Integer = 0 To workHeaderSdtRun.Count - 1
                If Not IsSameSdtRun(workHeaderSdtRun(iSdt), answerHeaderSdtRun(iSdt)) Then Return False
            Next

        End If
        Return True
    End Function

    ''' <summary>
    ''' ヘッダーパート内のRunを比較します。
    ''' </summary>
    ''' <param name="workRun">Wordデータのくくりラン</param>
    ''' <param name="answerRun">解答データのくくりラン</param>
    ''' <returns> 同じならTrue</returns>
    Private Function IsSameParagraphRun(workRun As Run, answerRun As Run) As Boolean
        ' Run properties must both exist or both be missing. Only when both exist are the colour
        ' value and theme colour compared, and a Color missing on both sides is accepted.
        If (workRun.RunProperties Is Nothing) Xor (answerRun.RunProperties Is Nothing) Then
            Return False
        ElseIf (workRun.RunProperties IsNot Nothing) AndAlso (answerRun.RunProperties IsNot Nothing) Then
            Dim color0 = workRun.RunProperties.Color
            Dim color1 = answerRun.RunProperties.Color

            If (color0 Is Nothing) Xor (color1 Is Nothing) Then
                Return False
            ElseIf (color0 IsNot Nothing) AndAlso (color1 IsNot Nothing) Then
                If Not IsSameVal_OpenXmlSimpleType(color0.Val, color1.Val, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(color0.ThemeColor, color1.ThemeColor, Nothing) Then Return False
            End If
        End If

        ' String.Equals compares ordinally, so any difference in characters, case or spacing
        ' fails.
        If Not answerRun.InnerText.Equals(workRun.InnerText) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' ヘッダー内の段落を比較します
    ''' </summary>
    ''' <param name="workParagraphProperties">Wordデータの段落プロパティ</param>
    ''' <param name="answerParagraphProperties">解答データの段落プロパティ</param>
    ''' <returns>同じならTrue</returns>
    Private Function IsSameParagraphProperties(workParagraphProperties As ParagraphProperties, answerParagraphProperties As ParagraphProperties) As Boolean
        ' Two missing property blocks count as identical, so an unformatted header paragraph
        ' matches an unformatted answer paragraph.
        If (workParagraphProperties Is Nothing) Xor (answerParagraphProperties Is Nothing) Then
            Return False
        ElseIf (workParagraphProperties Is Nothing) AndAlso (answerParagraphProperties Is Nothing) Then
            '段落プロパティが存在しない場合
            Return True
        End If

        ' The paragraph-mark run properties are fetched here, but they are only checked after
        ' style and justification.
        Dim workParagraphMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties
        Dim answerParagraphMarkRunProperties = answerParagraphProperties.ParagraphMarkRunProperties

        'スタイルID
        Dim workParagraphStyleId = workParagraphProperties.ParagraphStyleId
        Dim answerParagraphStyleId = answerParagraphProperties.ParagraphStyleId

        ' Style, justification and mark colour each follow the same rule: one side missing fails,
        ' both missing passes, and both present compares the values.
        If (workParagraphStyleId Is Nothing) Xor (answerParagraphStyleId Is Nothing) Then
            Return False
        End If

        If (workParagraphStyleId IsNot Nothing) AndAlso (answerParagraphStyleId IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workParagraphStyleId.Val, answerParagraphStyleId.Val, Nothing) Then Return False

        End If

        '配置
        Dim workJustification = workParagraphProperties.Justification
        Dim answerJustification = answerParagraphProperties.Justification

        If (workJustification Is Nothing) Xor (answerJustification Is Nothing) Then
            Return False
        ElseIf (workJustification IsNot Nothing) AndAlso (answerJustification IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val, Nothing) Then Return False
        End If

        'マーク色
        If (workParagraphMarkRunProperties Is Nothing) Xor (answerParagraphMarkRunProperties Is Nothing) Then
            Return False
        ElseIf (workParagraphMarkRunProperties IsNot Nothing) AndAlso (answerParagraphMarkRunProperties IsNot Nothing) Then
            ' Only the first Color child of each mark's run properties is compared.
            Dim workcolor = workParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
            Dim answercolor = answerParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
            If (workcolor Is Nothing) Xor (answercolor Is Nothing) Then
                Return False
            ElseIf (workcolor IsNot Nothing) AndAlso (answercolor IsNot Nothing) Then
                If Not IsSameVal_OpenXmlSimpleType(workcolor.Val, answercolor.Val, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workcolor.ThemeColor, answercolor.ThemeColor, Nothing) Then Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' 日付を比較します
    ''' </summary>
    ''' <param name="workSdtRun">Wordデータの日付</param>
    ''' <param name="answerSdtRun">解答データの日付</param>
    ''' <returns>同じならTrue</returns>
    Private Function IsSameSdtRun(workSdtRun As SdtRun, answerSdtRun As SdtRun) As Boolean

        ' Two controls match when their properties, run colour, alias and content text agree. If
        ' both sides lack properties, the method returns True before any content text is read.
        Dim workProp = workSdtRun.SdtProperties
        Dim answerProp = answerSdtRun.SdtProperties

        If (workProp Is Nothing) Xor (answerProp Is Nothing) Then
            Return False
        ElseIf (workProp Is Nothing) AndAlso (answerProp Is Nothing) Then
            'プロパティ自体が解答にもない場合
            Return True
        End If

        Dim workRunProp = workProp.Elements(Of RunProperties).FirstOrDefault()
        Dim answerRunProp = answerProp.Elements(Of RunProperties).FirstOrDefault()

        'テキストの色「黒、テキスト」の比較
        If Not IsSameVal_OpenXmlSimpleType(workRunProp?.Color?.ThemeColor, answerRunProp?.Color?.ThemeColor, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workRunProp?.Color?.Val, answerRunProp?.Color?.Val, Nothing) Then Return False

        'エイリアス
        Dim wsdtAlias = workProp.Elements(Of SdtAlias)().FirstOrDefault()
        Dim asdtAlias = answerProp.Elements(Of SdtAlias)().FirstOrDefault()

        If (wsdtAlias Is Nothing) Xor (asdtAlias Is Nothing) Then
            Return False
        End If

        If (wsdtAlias IsNot Nothing) AndAlso (Not asdtAlias Is Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(wsdtAlias.Val, asdtAlias.Val, Nothing) Then Return False
        End If

        '実際の年月日の比較
        Dim workSdtContentRun = workSdtRun.SdtContentRun
        Dim answerSdtContentRun = answerSdtRun.SdtContentRun

        ' Content follows the same both-or-neither rule; when both are missing the controls pass
        ' without any date text being compared.
        If (workSdtContentRun Is Nothing) Xor (answerSdtContentRun Is Nothing) Then
            Return False
        ElseIf (workSdtContentRun Is Nothing) AndAlso (answerSdtContentRun Is Nothing) Then
            Return True
        End If

        ' The date is compared as displayed text, ordinally, so the same date written in a
        ' different format fails.
        If Not workSdtContentRun.InnerText.Equals(answerSdtContentRun.InnerText) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' フッターパートを比較します・
    ''' </summary>
    ''' <param name="workFooterPart">Wordデータのフッタパート</param>
    ''' <param name="answerFooterPart">解答データのフッターパート</param>
    ''' <returns>同じならTrue</returns>
    Private Function IsSameFooter(workFooterPart As FooterPart, answerFooterPart As FooterPart) As Boolean
        ' A Footer element present on only one side fails the comparison.
        If (workFooterPart.Footer Is Nothing) Xor (answerFooterPart.Footer Is Nothing) Then
            Return False
        ElseIf (answerFooterPart.Footer Is Nothing) AndAlso (answerFooterPart.Footer Is Nothing) Then
            Return True
        End If

        ' Only the worked footer is searched for a table, and any table there fails regardless of
        ' the answer.
        Dim workTbl = workFooterPart.Footer.Elements(Of Table).FirstOrDefault()

        'wordデータにテーブルを使っていたら
        If Not workTbl Is Nothing Then
            Return False
        End If

        ' The concatenated text of the whole footer is compared, so run formatting and paragraph
        ' splits do not affect the result, only the characters do.
        If Not answerFooterPart.Footer.InnerText.Equals(workFooterPart.Footer.InnerText) Then Return False

        Return True
    End Function
End Class
