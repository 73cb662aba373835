' Checks that the passage between the paragraphs found by MeanTextStart and MeanTextEnd sits in
' its own two-column section. The paragraph just above the passage must carry a section break. The
' break that closes the passage is on the paragraph just below it, or is the document's final
' section properties when the passage ends the document. Work and answer are then compared for
' docGrid line pitch and type before the passage and column spacing inside it.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：文書にセクションを挿入する
''' ファイル名：4_2_4.vb
''' </summary>
Public Class Verifier4_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "プレストフラワーとは、"
    Private Const MeanTextEnd As String = "素晴らしさをお近くでご覧ください。"

    Protected Overrides Function VerifyInner() As Boolean


        Dim startParagraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        '冒頭段落が取得できない場合は終了
        If startParagraph Is Nothing Then Return False

        Dim endParagraph = WorkDocument.GetParagraph(MeanTextEnd, True, False, True)
        '末尾段落が取得できない場合は終了
        If endParagraph Is Nothing Then Return False

        Dim paragraphs = WorkDocument.GetParagraphs

        ' Indexes come from the full paragraph list, so the above and below paragraphs are
        ' neighbours in document order; ElementAtOrDefault gives Nothing when the index falls
        ' outside the list.
        Dim startTextIndex = paragraphs.IndexOf(startParagraph)
        Dim endTextIndex = paragraphs.IndexOf(endParagraph)

        Dim aboveTextParagraph = paragraphs.ElementAtOrDefault(startTextIndex - 1)
        Dim belowTextParagraph = paragraphs.ElementAtOrDefault(endTextIndex + 1)


        '例文前後にセクションが挿入されているか
        Dim aboveSectionProperty As ParagraphProperties = aboveTextParagraph.ParagraphProperties
        If aboveSectionProperty Is Nothing Then Return False
        ' The sectPr on the paragraph just before the passage closes the previous section. Its
        ' docGrid is compared later.
        Dim aboveSectionProperty2 As SectionProperties = aboveSectionProperty.SectionProperties
        If aboveSectionProperty2 Is Nothing Then Return False


        'workファイル
        Dim workColumns = New Columns()

        ' A paragraph after the passage carries the sectPr that closes the passage's section, so
        ' its columns describe the passage; for example, ColumnCount 2 passes and 3 fails.
        If belowTextParagraph IsNot Nothing Then
            Dim belowSectionProperty2 As ParagraphProperties = belowTextParagraph.ParagraphProperties
            If belowSectionProperty2 Is Nothing Then Return False

            Dim belowSectionProperty3 As SectionProperties = belowSectionProperty2.SectionProperties
            If belowSectionProperty3 Is Nothing Then Return False

            workColumns = belowSectionProperty3.Elements(Of Columns)().FirstOrDefault()
            '段数が2でない場合NG
            If workColumns Is Nothing Then Return False
            If workColumns.ColumnCount Is Nothing OrElse CType(2, Short) <> workColumns.ColumnCount.Value Then Return False
            ' Any separator attribute fails, because only its presence is tested and not its
            ' value.
            If workColumns.Separator IsNot Nothing Then Return False

        Else
            '最後の段落
            Dim workSectionProperty As SectionProperties = WorkDocument.GetSectionProperties
            If workSectionProperty Is Nothing Then Return False

            workColumns = workSectionProperty.Elements(Of Columns)().FirstOrDefault()
            '段数が2でない場合NG
            If workColumns Is Nothing Then Return False
            If workColumns.ColumnCount Is Nothing OrElse CType(2, Short) <> workColumns.ColumnCount.Value Then Return False

        End If

        '回答ファイル
        Dim answerStartParagraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim answerEndParagraph = AnswerDocument.GetParagraph(MeanTextEnd, True, False, True)
        Dim answerParagraphs = AnswerDocument.GetParagraphs

        Dim answerStartTextIndex = answerParagraphs.IndexOf(answerStartParagraph)
        Dim answerEndTextIndex = answerParagraphs.IndexOf(answerEndParagraph)

        ' 間隔ありの場合はセクション区切り挿入が行われるため、例文後のセクションブレークより比較値を取得
        Dim answerAboveTextParagraph = answerParagraphs.ElementAtOrDefault(answerStartTextIndex - 1)
        Dim answerAboveSectionProperty As ParagraphProperties = answerAboveTextParagraph.ParagraphProperties
        Dim answerAboveSectionProperty2 As SectionProperties = answerAboveSectionProperty.SectionProperties

        '例文後のセクションの書式取得
        Dim answerBelowTextParagraph = answerParagraphs.ElementAtOrDefault(answerEndTextIndex + 1)

        Dim answerBelowSectionProperty As New ParagraphProperties()
        Dim answerBelowSectionProperty2 As New SectionProperties()

        If answerBelowTextParagraph IsNot Nothing Then
            answerBelowSectionProperty = answerBelowTextParagraph.ParagraphProperties
            answerBelowSectionProperty2 = answerBelowSectionProperty.SectionProperties
        Else
            answerBelowSectionProperty2 = AnswerDocument.GetSectionProperties
        End If

        Dim answerColumns = answerBelowSectionProperty2.Elements(Of Columns)().FirstOrDefault()

        '行送りが一致しない場合、NG
        Dim workDocGrid = aboveSectionProperty2.Elements(Of DocGrid)().FirstOrDefault()
        Dim answerDocGrid = answerAboveSectionProperty2.Elements(Of DocGrid)().FirstOrDefault()
        ' Line pitch and grid type come from the section that closes before the passage, while
        ' Space comes from the section that holds the passage.
        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.LinePitch, answerDocGrid.LinePitch, Nothing) Then Return False
        'グリッド線の種類が異なっていたらNG
        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.Type, answerDocGrid.Type, Nothing) Then Return False
        '例文後の段の間隔が異なっていたらNG
        If Not IsSameVal_OpenXmlSimpleType(workColumns.Space, answerColumns.Space, Nothing) Then Return False

        Return True
    End Function

End Class
