' Checks the work document's first table against the answer document's first table. It fails if
' the work document has more tables than the answer, or if the table is not where the paragraph
' after 参加・不参加 is found. Row and cell counts must match, and every cell's text must equal the
' answer's. The first two grid column widths are then checked. Each check returns False at the
' first mismatch, so a later check runs only after all earlier ones pass.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WD = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml
Imports A = DocumentFormat.OpenXml.Drawing

Public Class Verifier4_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText = "参加者氏名"
    Const TargetBeforeText = "参加・不参加"

    ''' <summary>
    ''' 問題で使用するVerify処理をここに記述
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        '表の数が同じかを確認
        If WorkDocument.GetTables.Count > AnswerDocument.GetTables.Count() Then Return False
        '１つ目の表を確定
        Dim workTable As W.Table = WorkDocument.GetTables.FirstOrDefault
        Dim answerTable As W.Table = AnswerDocument.GetTables.FirstOrDefault
        If workTable Is Nothing Then Return False
        'TargetBeforeTextの次にあるTextを第一行として指定する
        Dim workTargetTable = WorkDocument.GetParagraph(TargetBeforeText, True, False, True).NextSibling(Of W.Table)()
        Dim workTargetParagraph = WorkDocument.GetParagraph(TargetBeforeText, True, False, True).NextSibling(Of W.Paragraph)()
        ' Fails unless the first table's index among all body children equals the index of the
        ' paragraph following TargetBeforeText, counted among body paragraphs only. For example, a
        ' table at child index 3 passes when that paragraph is the body's paragraph number 3.
        If WorkDocument.Body.IndexOf(workTable) <> WorkDocument.Body.Elements(Of W.Paragraph).IndexOf(workTargetParagraph) Then Return False
        '作業ファイル・解答ファイルの第一行にあるテーブルの行数が同じかを確認
        Dim workTableRows = workTable.Elements(Of W.TableRow).ToList()
        Dim answerTableRows = answerTable.Elements(Of W.TableRow).ToList()
        ' Row counts must match before the loops below, because they index both row lists by the
        ' same position.
        If workTableRows.Count <> answerTableRows.Count Then Return False


        '行数が同じであれば、for文で一つずつ取り出す
        For Each Row In Enumerable.Range(0, workTableRows.Count())
            'Forの中で、該当行のTableRowを取得し、
            Dim workTableRowForEach = workTableRows(Row)
            Dim answerTableRowForEach = answerTableRows(Row)
            '行内にある列を調査し、取得する
            Dim workTableRowCells = workTableRowForEach.Elements(Of W.TableCell).ToList()
            Dim answerTableRowCells = answerTableRowForEach.Elements(Of W.TableCell).ToList()
            '列の数が同じかを確認
            If workTableRowCells.Count() <> answerTableRowCells.Count() Then Return False
            '列の数が同じであれば、for文でもう一度回して一つずつTableCellを所得する
            For Each Cell In Enumerable.Range(0, workTableRowCells.Count())
                Dim workTableCellForEach = workTableRowCells(Cell)
                Dim answerTableCellForEach = answerTableRowCells(Cell)
                '比較する関数を作り、値を取得して一致してない場合、処理を終了している
                If IsSameTableCellString(workTableCellForEach, answerTableCellForEach) = False Then Return False
            Next
        Next

        ' Descendants also collects grid columns from any table nested inside, not only this
        ' table's own grid.
        Dim workGridColumns = workTable.Descendants(Of W.GridColumn)()
        Dim answerGridColumns = answerTable.Descendants(Of W.GridColumn)()
        If workGridColumns.Count <> answerGridColumns.Count Then Return False
        For i = 0 To workGridColumns.Count - 1
            Dim workGridColumn = workGridColumns(i)
            Dim answerGridColumn = answerGridColumns(i)

            ' Only the first two grid columns get width checks; any further columns only have to
            ' exist in matching number.
            Select Case i
                Case 0
                    '既存の幅だと解答として不足であることを判定する文字列
                    If workGridColumn.Width.Value.Equals("2835") Then Return False
                    '範囲指定の比較
                    If IsSameVal_OpenXmlSimpleType(workGridColumn.Width, answerGridColumn.Width, 110) = False Then Return False
                Case 1
                    If IsSameVal_OpenXmlSimpleType(workGridColumn.Width, answerGridColumn.Width) = False Then Return False
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Cell equality is an exact, case- and whitespace-sensitive comparison of InnerText, which
    ''' joins all text in the cell without separators.
    ''' </summary>
    Private Function IsSameTableCellString(workTableCell As W.TableCell, answerTableCell As W.TableCell) As Boolean
        '文字列の検証
        If workTableCell.InnerText.Equals(answerTableCell.InnerText) = False Then Return False
        Return True
    End Function

End Class
