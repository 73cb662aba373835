' Compares the paragraphs lying strictly between the boundary paragraphs found by TargetBeforeText
' and TargetAfterText in the work and answer documents. Table counts, paragraph counts and each
' paragraph's text by position must all match. Text is rebuilt from runs with tab characters kept,
' so a tab in a different place fails.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：表内のセルを操作する
''' ファイル名：4_3_1.vb
''' </summary>
Public Class Verifier4_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetBeforeText As String = "自己管理できているか、下の項目をチェックしてみましょう。"

    Private Const TargetAfterText As String = "規則正しい睡眠と休息を！"

    Protected Overrides Function VerifyInner() As Boolean

        '対象範囲内の表が全て削除、もしくは結合されていない
        'もしくはworkファイルに全ての表が存在する
        '上記でのみ検証を自動で行う
        If WorkDocument.GetTables().Count() <> AnswerDocument.GetTables().Count() Then Return False


        Dim workParagraphs As IEnumerable(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)
        ' Nothing means a boundary paragraph is missing; zero means the boundaries are adjacent,
        ' and both cases fail.
        If workParagraphs Is Nothing OrElse workParagraphs.Count = 0 Then Return False
        Dim answerParagraphs As IEnumerable(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText)

        'workParagrapshとanswerParagraphsの数が同じであること
        If workParagraphs.Count <> answerParagraphs.Count Then Return False

        For i As Integer = 0 To workParagraphs.Count - 1 Step 1
            Dim workParagraph As Paragraph = workParagraphs(i)
            Dim answerParagraph As Paragraph = answerParagraphs(i)
            'TAB含めて一致するか
            If Not IsSameParagraphText(workParagraph, answerParagraph) Then Return False
        Next

        Return True
    End Function


    '対象範囲内にある段落を全て取得します
    Private Function GetTargetParagraphList(document As WordprocessingDocument, beforeText As String, afterText As String) As IEnumerable(Of Paragraph)
        '範囲指定文字列が存在しないといけない
        Dim beforeParagraph = document.GetParagraph(beforeText, True, False, True)
        If beforeParagraph Is Nothing Then Return Nothing
        Dim beforeParagraphIdx As Integer = document.GetParagraphs.IndexOf(beforeParagraph)

        Dim afterParagraph = document.GetParagraph(afterText, True, False, True)
        If afterParagraph Is Nothing Then Return Nothing
        Dim afterParagraphIdx As Integer = document.GetParagraphs.IndexOf(afterParagraph)

        ' A deferred query that calls GetParagraphs again to find each paragraph's index and keeps
        ' only indexes strictly between the boundaries; for example, boundaries at 4 and 9 give
        ' paragraphs 5 through 8.
        Return document.GetParagraphs().Where(Function(t) document.GetParagraphs().IndexOf(t) > beforeParagraphIdx AndAlso afterParagraphIdx > document.GetParagraphs().IndexOf(t))

    End Function

    Private Function IsSameParagraphText(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        Dim workText = GetParagraphTextWithTab(workParagraph)
        Dim answerText = GetParagraphTextWithTab(answerParagraph)

        Return workText.Equals(answerText)
    End Function

    Private Function GetParagraphTextWithTab(paragraph As Paragraph) As String
        'タブ文字も含めたPargraph内テキストを取得します
        '範囲指定した段落のRunリストを取得して、文字列を結合します
        Dim text As New StringBuilder()

        ' Only direct child runs are read, so runs wrapped in other elements are skipped; a
        ' paragraph without runs yields an empty string.
        Dim runList As IEnumerable(Of Run) = paragraph.Elements(Of Run)
        If runList.Count = 0 Then Return String.Empty

        For Each run As Run In runList
            ' Per run, at most one tab is appended, before the first Text element's content,
            ' whatever the number or order of TabChar and Text elements in that run.
            If run.Elements(Of TabChar).FirstOrDefault IsNot Nothing Then
                text.Append(vbTab)
            End If
            If run.Elements(Of Text).FirstOrDefault IsNot Nothing Then
                text.Append(run.Elements(Of Text).FirstOrDefault.Text)
            End If
        Next

        Return text.ToString
    End Function

End Class
