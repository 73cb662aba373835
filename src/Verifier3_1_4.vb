' Checks that a Word document puts the passage from the paragraph containing one fixed text to the
' paragraph containing another into a two-column layout. It finds both bounding paragraphs and
' then looks at their neighbours outside the range. The paragraph just before the range must have
' empty text. The paragraph just after the range carries the section properties that close the
' section holding the range. That section must have two columns of unequal width, a narrower
' second column and no separator line. Missing paragraphs or property elements make it return
' False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Both texts are looked up through GetParagraph with the same flags, and the matches become
    ''' the first and last paragraphs of the range.
    ''' </summary>
    Private Const MeanTextStart As String = "必要な道具と素材"
    Private Const MeanTextEnd As String = "目数段数カウンター"

    Protected Overrides Function VerifyInner() As Boolean

        '指定の文字列から指定の文字列までを含む段落を取得し
        Dim match_paragraph_Start As Paragraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If match_paragraph_Start Is Nothing Then
            Return False
        End If
        Dim match_paragraph_End As Paragraph = WorkDocument.GetParagraph(MeanTextEnd, True, False, True)
        If match_paragraph_End Is Nothing Then
            Return False
        End If

        Dim docParagraphs As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs()
        Dim match_paragraph_Start_index As Integer = docParagraphs.IndexOf(match_paragraph_Start)
        Dim match_paragraph_End_index As Integer = docParagraphs.IndexOf(match_paragraph_End)

        ' The neighbours just outside the range matter here: the preceding one must be empty, and
        ' the following one ends the section.
        Dim match_paragraph_Before As Paragraph = docParagraphs(match_paragraph_Start_index - 1)
        Dim match_paragraph_After As Paragraph = docParagraphs(match_paragraph_End_index + 1)

        Dim beforeParagraph = New WordprocessingDocument.ParagraphWrapper(WorkDocument, match_paragraph_Before)
        'before段落のテキスト表示が空白であること
        If Not String.IsNullOrEmpty(beforeParagraph.Text) Then
            Return False
        End If

        '所定の段落の前後を含む範囲において、2段組みが設定されていること
        Dim paraProBefore As ParagraphProperties = match_paragraph_Before.ParagraphProperties
        If paraProBefore Is Nothing Then
            Return False
        End If
        Dim paraProAfter As ParagraphProperties = match_paragraph_After.ParagraphProperties
        If paraProAfter Is Nothing Then
            Return False
        End If
        ' A sectPr inside a paragraph's pPr closes a section in WordprocessingML, so the columns
        ' of the section containing the range are read from it.
        Dim sp As SectionProperties = paraProAfter.SectionProperties
        If sp Is Nothing Then
            Return False
        End If
        Dim sectionProp As SectionProperties = paraProAfter.SectionProperties
        If sectionProp Is Nothing Then
            Return False
        End If
        Dim sectionColumns As Columns = sectionProp.Elements(Of Columns).FirstOrDefault()
        If sectionColumns Is Nothing Then
            Return False
        End If

        '列数 <cols num="2"> ２段（num がなければ１段）
        If sectionColumns.ColumnCount Is Nothing OrElse sectionColumns.ColumnCount.Value <> 2 Then
            Return False
        End If

        '等幅設定条件（equalWidth がなければ等幅）
        If sectionColumns.EqualWidth Is Nothing OrElse sectionColumns.EqualWidth.Value = True Then
            Return False
        End If


        Dim columnList As IEnumerable(Of Column) = sectionColumns.Elements(Of Column)()


        ' Column widths are in twips, so for example 6000 then 3000 passes because the second is
        ' smaller, while 4500 then 4500 fails.
        Dim firstColumnWidth As Integer = CType(columnList(0).Width.Value, Integer)
        Dim secondColumnWidth As Integer = CType(columnList(1).Width.Value, Integer)
        '２段目が狭い
        If secondColumnWidth >= firstColumnWidth Then
            Return False
        End If

        '区切り線指定
        If sectionColumns.Separator IsNot Nothing AndAlso sectionColumns.Separator.Value Then
            Return False
        End If

        Return True

    End Function

End Class
