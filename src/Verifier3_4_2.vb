' Checks that the paragraphs holding 猫の習性 and 猫の身体 have the same paragraph style and
' paragraph-mark run style as in the answer document. VerifyInner compares only those two
' paragraphs. VerifyInnerMistake first requires that the style named Intense Reference is on no
' other paragraph and that no run uses the style named 参照2 as a character style; it then compares
' four paragraphs against the answer. Both methods read WorkDocument and AnswerDocument from the
' base verifier and stop at the first difference.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 指定された文字列に「参照2」スタイルが設定されていることを確認します。
''' </summary>
Public Class Verifier3_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    ' 正解名称定数
    Private Const TargetStyleName As String = "Intense Reference"
    Private Const TargetStyleNameJa As String = "参照2"
    ''' <summary>
    ''' Both methods compare these texts. In VerifyInnerMistake, a paragraph with the target style
    ''' must have text exactly equal to one of these entries, not merely containing one.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As New List(Of String)({"猫の習性", "猫の身体"})
    ''' <summary>
    ''' Adds the neighbouring paragraphs 毛繕い and 足 to the comparison, so restyling them counts as a
    ''' difference from the answer.
    ''' </summary>
    Private Shared ReadOnly MistakeTexts As New List(Of String)({"猫の習性", "毛繕い", "猫の身体", "足"})

#Region "Verify系処理"
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        For Each s In TargetTexts
            ' Each text is looked up in both documents with the same flags, so corresponding
            ' paragraphs are compared.
            Dim workPara As Paragraph = WorkDocument.GetParagraph(s, False, False, True)
            Dim answerPara As Paragraph = AnswerDocument.GetParagraph(s, False, False, True)

            Dim workParaStyleName As String = WorkDocument.GetStyleName(workPara)
            Dim answerParaStyleName As String = AnswerDocument.GetStyleName(answerPara)
            ' The paragraph style name must match before the run style is checked, and the first
            ' mismatch ends the loop with False.
            If Not workParaStyleName.Equals(answerParaStyleName) Then
                Return False
            End If

            ' Only the first run style in the paragraph properties is compared, and it must
            ' match the answer's. A paragraph without properties has no run style.
            Dim workRunStyle As RunStyle = workPara.ParagraphProperties?.Descendants(Of RunStyle)().FirstOrDefault()
            Dim workRunStyleName As String = WorkDocument.GetStyleName(workRunStyle)
            Dim answerRunStyle As RunStyle = answerPara.ParagraphProperties?.Descendants(Of RunStyle)().FirstOrDefault()
            Dim answerRunStyleName As String = AnswerDocument.GetStyleName(answerRunStyle)
            If Not workRunStyleName.Equals(answerRunStyleName) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 指定の文章の段落だけ異なるスタイルが設定されていることを確認する。
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim targetStyle As Style = WorkDocument.GetStyleByName(TargetStyleName)
        ' If no style named Intense Reference exists, targetStyle is Nothing and the filter yields
        ' no paragraphs, so this check passes. Matching is by style id, not by display name.
        Dim workParaProps As IEnumerable(Of ParagraphProperties) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of ParagraphProperties)().Where(Function(p) targetStyle IsNot Nothing AndAlso p.ParagraphStyleId IsNot Nothing AndAlso p.ParagraphStyleId.Val IsNot Nothing AndAlso p.ParagraphStyleId.Val.Value = targetStyle.StyleId.Value)

        For Each pProp As ParagraphProperties In workParaProps
            Dim para As OpenXmlElement = pProp.Parent
            ' For example, a paragraph reading 毛繕い with this style has InnerText 毛繕い, which is not
            ' in TargetTexts, so the method returns False.
            If Not TargetTexts.Contains(para.InnerText) Then
                Return False
            End If
        Next

        ' The Like pattern has no wildcard characters, so only a style whose name is literally 参照2
        ' is selected.
        Dim s2Styles As IEnumerable(Of Style) = WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles.Elements(Of Style).Where(Function(s) s.StyleName.Val.Value Like TargetStyleNameJa)
        For Each s2 As Style In s2Styles
            Dim workRunProps As IEnumerable(Of RunProperties) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of RunProperties).Where(Function(r) r.RunStyle IsNot Nothing AndAlso r.RunStyle.Val IsNot Nothing AndAlso r.RunStyle.Val.Value = s2.StyleId.Value)
            ' Any run anywhere in the body that uses this style as its run style fails the check,
            ' so the style must be applied only at paragraph level.
            If workRunProps.Count > 0 Then
                Return False
            End If
        Next

        ' Unlike VerifyInner, this also compares the paragraphs holding 毛繕い and 足, so their
        ' styles must match the answer's too.
        For Each s As String In MistakeTexts
            Dim workPara As Paragraph = WorkDocument.GetParagraph(s, False, False, True)
            Dim answerPara As Paragraph = AnswerDocument.GetParagraph(s, False, False, True)

            Dim workParaStyleName As String = WorkDocument.GetStyleName(workPara)
            Dim answerParaStyleName As String = AnswerDocument.GetStyleName(answerPara)
            If Not workParaStyleName.Equals(answerParaStyleName) Then
                Return False
            End If

            Dim workRunStyle As RunStyle = workPara.ParagraphProperties?.Descendants(Of RunStyle)().FirstOrDefault()
            Dim workRunStyleName As String = WorkDocument.GetStyleName(workRunStyle)
            Dim answerRunStyle As RunStyle = answerPara.ParagraphProperties?.Descendants(Of RunStyle)().FirstOrDefault()
            Dim answerRunStyleName As String = AnswerDocument.GetStyleName(answerRunStyle)
            If Not workRunStyleName.Equals(answerRunStyleName) Then
                Return False
            End If
        Next

        Return True
    End Function
#End Region
End Class
