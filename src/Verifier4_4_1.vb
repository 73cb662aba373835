Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WD = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml
Imports A = DocumentFormat.OpenXml.Drawing

''' <summary>
''' Passes when a footnote with the answer's text and style count directly follows the target
''' wording.
''' </summary>
Public Class Verifier4_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 脚注を設定する対象の文字列
    ''' </summary>
    ''' <remarks></remarks>
    ''' <summary>
    ''' 設定した脚注と文字列が続いていないと非推奨
    ''' </summary>
    ''' <remarks></remarks>
    Const TargetParagraphText = "テーブルワイン"
    ''' <summary>
    ''' Matched with EndsWith against one run's first text node, so the whole ending must sit in a
    ''' single run.
    ''' </summary>
    Const TargetBeforeFootNoteText = "の生産地の土地の気候や土壌によって左右されるため、指定地域の優良ワインか、日常的に飲むテーブルワイン"
    Const TargetFootNoteText = "価格が安く日常的に楽しめるワイン"

    ''' <summary>
    ''' 問題で使用するVerify処理をここに記述
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        '作業ファイルと解答ファイルのターゲットのパラグラフを取得
        Dim workParagraph As W.Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        ' Both documents are searched with identical text and flags, so the two paragraphs that
        ' IsSameFootnote compares correspond to each other.
        Dim answerParagraph As W.Paragraph = AnswerDocument.GetParagraph(TargetParagraphText, True, False, True)
        '脚注の情報を比較する
        If IsSameFootnote(workParagraph, answerParagraph, TargetBeforeFootNoteText) = False Then Return False
        Return True
    End Function


    ''' <summary>
    ''' 脚注の下に目的の文字列があるか確認する処理
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Private Function IsSameFootnote(workParagraph As W.Paragraph, answerParagraph As W.Paragraph, beforeFootNoteText As String) As Boolean

        '取得してきたパラグラフの配下にあるすべてのRunを取得する
        Dim WkPrRuns = workParagraph.Elements(Of W.Run)()
        ' Elements returns only the paragraph's direct child runs, so runs nested inside other
        ' containers are not in these lists, and the indexes used below refer to these lists.
        Dim AwPrRuns = answerParagraph.Elements(Of W.Run)()
        'パラグラフの第一Runに対してBeforeFootNoteTextが入っていなければFalse();
        Dim wkScrRun = WkPrRuns.Where(Function(t) t.Elements(Of W.Text).FirstOrDefault IsNot Nothing AndAlso t.Elements(Of W.Text).FirstOrDefault.Text.EndsWith(beforeFootNoteText)).FirstOrDefault
        ' Only the first Text node of each run is tested with EndsWith, and the first matching run
        ' is taken.
        Dim awScrRun = AwPrRuns.Where(Function(t) t.Elements(Of W.Text).FirstOrDefault IsNot Nothing AndAlso t.Elements(Of W.Text).FirstOrDefault.Text.EndsWith(beforeFootNoteText)).FirstOrDefault
        '整数型の変数にScrRuuのIndexを格納する
        If wkScrRun Is Nothing Then Return False
        ' Position of the matching run in the direct-child list; if it is the third run the index
        ' is 2, and the run expected to hold the footnote reference is at index 3.
        Dim wkRunIndex As Integer = WkPrRuns.IndexOf(wkScrRun)
        ' Same position lookup on the answer side.
        Dim awRunIndex As Integer = AwPrRuns.IndexOf(awScrRun)
        'ScrRunのNextではなく、Enumerable.ElementAtOrDefaultで第ｎ個のアイテムとして指定できる
        If WkPrRuns.ElementAtOrDefault(wkRunIndex + 1) Is Nothing Then Return False
        '指定がうまくいったら、Idを捜索し、変数に格納するelements(of W.runl)
        Dim wkScrRunNext As W.Run = WkPrRuns.ElementAtOrDefault(wkRunIndex + 1)
        ' The footnote reference must sit in the very next run; if another run lies between the
        ' wording and the reference, that run has no FootnoteReference and the check fails.
        Dim wkScrRunFirstFootNoteReference As W.FootnoteReference = wkScrRunNext.Elements(Of W.FootnoteReference).FirstOrDefault
        ' Fails when the run right after the wording is not a footnote reference.
        If wkScrRunFirstFootNoteReference Is Nothing Then Return False
        '解答の捜索
        Dim awScrRunNext As W.Run = AwPrRuns.ElementAtOrDefault(awRunIndex + 1)
        ' The answer's reference run is taken by the same index arithmetic.
        Dim awScrRunFirstFootNoteReference As W.FootnoteReference = awScrRunNext.Elements(Of W.FootnoteReference).FirstOrDefault

        '作業ファイルと解答ファイルのfootnote(脚注)を取得する
        Dim workfootnote As W.Footnote = GetFootnote(WorkDocument, CInt(wkScrRunFirstFootNoteReference.Id.Value))
        ' CInt narrows the reference Id to the Integer that GetFootnote compares against the
        ' Footnote Id values.
        Dim answerfootnote As W.Footnote = GetFootnote(AnswerDocument, CInt(awScrRunFirstFootNoteReference.Id.Value))
        ' A reference whose Id has no matching footnote in the work document fails.
        If workfootnote Is Nothing Then Return False
        'ユーザの設定している脚注の中のscrrunの中にschrRunPropertyがあるかを確認する
        If answerfootnote.Descendants(Of W.RunStyle)().Count() <> workfootnote.Descendants(Of W.RunStyle)().Count() Then Return False

        '脚注の文字列
        ' 文字列に設定されている改行やタブを除去して一致していればTrue
        If workfootnote.InnerText.Trim <> answerfootnote.InnerText.Trim Then Return False
        ' Reached when the RunStyle counts match and the texts agree after Trim, which strips
        ' whitespace only at both ends; for example, " wine" and "wine" compare equal.
        Return True
    End Function
    ''' <summary>
    ''' 設定している脚注を取得する
    ''' </summary>
    ''' <returns>該当する脚注。見つからない場合はNothing</returns>
    ''' <remarks></remarks>
    Protected Function GetFootnote(document As Zalrovan.Mos.Mos2019.Core.WordprocessingDocument, id As Integer) As W.Footnote

        ' Footnotes live in a separate part of the main document part, which is Nothing when the
        ' document has no footnotes.
        Dim footnotesPart As FootnotesPart = document.Document.MainDocumentPart.FootnotesPart
        If footnotesPart Is Nothing Then Return Nothing
        Dim footnotes As W.Footnotes = footnotesPart.Footnotes
        ' Returns the first footnote whose Id equals the requested id, or Nothing when none has
        ' it.
        If footnotes Is Nothing Then Return Nothing
        '脚注idを検索し指定しているフッタノートidと同じ場合には、
        Return footnotes.Elements(Of W.Footnote)().Where(Function(e) e.Id.Value = id).FirstOrDefault
    End Function

End Class
