' Checks the section that begins at the 参考：高山植物 heading. The paragraph just before the heading
' must carry a section break, and then the section properties closing the following section are
' located in both documents. The work document's closing section must have no explicit section
' type, and its page orientation must equal the answer's.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 該当範囲が用紙の向きのみ、変更されていないか
''' </summary>
Public Class Verifier5_3_3
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "参考：高山植物"

    Protected Overrides Function VerifyInner() As Boolean
        '参考：高山植物
        Dim UnderParagraph As Paragraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)

        If UnderParagraph Is Nothing Then
            Return False
        End If

        '参考の見出しの前の段落
        Dim meanHeadingParagraphIndex As Integer = WorkDocument.Body.Elements(Of Paragraph).IndexOf(UnderParagraph)
        ' The index counts the body's direct paragraphs only; for a heading at paragraph index 5,
        ' the break is looked for in paragraph 4.
        Dim UpParagraph As Paragraph = WorkDocument.Body.Elements(Of Paragraph)(meanHeadingParagraphIndex - 1)

        'セクション区切りの段落
        Dim UpSectionProperty As SectionProperties = UpParagraph.Descendants(Of SectionProperties).FirstOrDefault
        If UpSectionProperty Is Nothing Then
            Return False
        End If

        '同じセクション(セクション区切り)の最後の段落
        Dim WorkLastEndSection As SectionProperties = WorkDocument.Body.Descendants(Of SectionProperties).Where(Function(s) (s.RsidSect.Value = UpSectionProperty.RsidR.Value OrElse s.RsidSect.Value = UpSectionProperty.RsidSect.Value) AndAlso Not s.Equals(UpSectionProperty)).LastOrDefault
        '最終ページの判定
        If WorkLastEndSection Is Nothing Then
            ' With no match, the body-level SectionProperties, which describes the document's
            ' final section, is used instead.
            WorkLastEndSection = WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        End If

        '解答に対しても同じ処理
        Dim AnsUnderParagraph As Paragraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)
        '見出しの前の段落
        Dim ansMeanHeadingParagraphIndex As Integer = AnswerDocument.Body.Elements(Of Paragraph).IndexOf(AnsUnderParagraph)
        Dim AnsUpParagraph As Paragraph = AnswerDocument.Body.Elements(Of Paragraph)(ansMeanHeadingParagraphIndex - 1)

        'セクション区切りの段落
        Dim AnsUpSectionProperty As SectionProperties = AnsUpParagraph.Descendants(Of SectionProperties).FirstOrDefault

        '同じセクション(セクション区切り)の最後の段落
        Dim AnsLastSection As SectionProperties = AnswerDocument.Body.Descendants(Of SectionProperties).Where(Function(s) (s.RsidSect.Value = AnsUpSectionProperty.RsidR.Value OrElse s.RsidSect.Value = AnsUpSectionProperty.RsidSect.Value) AndAlso Not s.Equals(AnsUpSectionProperty)).LastOrDefault
        '最終ページの判定
        If AnsLastSection Is Nothing Then
            AnsLastSection = AnswerDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        End If

        'セクション区切りが変更されているか
        Dim typeW As SectionType = WorkLastEndSection.Elements(Of SectionType).FirstOrDefault
        ' Any SectionType element fails, even one stating next page; only an omitted type, which
        ' the standard reads as a next-page break, passes.
        If typeW IsNot Nothing Then
            Return False
        End If

        '用紙の向きが変更されていないか
        Dim pageW As PageSize = WorkLastEndSection.Elements(Of PageSize).FirstOrDefault
        If pageW Is Nothing Then
            Return False
        End If
        Dim pageA As PageSize = AnsLastSection.Elements(Of PageSize).FirstOrDefault
        If Not IsSameVal_OpenXmlSimpleType(pageW.Orient, pageA.Orient, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
