' Compares the first table of the work document with the first table of the answer document and
' returns False at the first difference. It checks the table-level cell spacing width and the
' default top and bottom cell margins, and it requires that no default left or right margin is
' set. It then walks rows and cells in parallel by position. Row and cell counts, each row's own
' spacing, each cell's text and each cell's width type must all match. The work document must
' contain at least one table.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        'テーブル数
        If WorkDocument.GetTables().Count = 0 Then
            Return False
        End If
        ' Only the first table in each document is compared, and any later tables are ignored.
        Dim WorkTable As Table = WorkDocument.GetTables()(0)
        Dim AnswerTable As Table = AnswerDocument.GetTables()(0)

        '個別チェック
        'テーブル間隔
        Dim WorkTableCellSpacing As TableCellSpacing = WorkTable.Descendants(Of TableCellSpacing)().FirstOrDefault()

        If WorkTableCellSpacing Is Nothing Then
            Return False
        End If

        Dim AnswerTableCellSpacing As TableCellSpacing = AnswerTable.Descendants(Of TableCellSpacing)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(WorkTableCellSpacing.Width, AnswerTableCellSpacing.Width) Then
            Return False
        End If

        'セル間隔
        Dim WorkTableProp As TableProperties = WorkTable.Descendants(Of TableProperties)().FirstOrDefault()

        If WorkTableProp Is Nothing Then
            Return False
        End If

        Dim AnswerTableProp As TableProperties = AnswerTable.Descendants(Of TableProperties)().FirstOrDefault()

        ' The top and bottom default cell margins must match the answer's; one missing on only
        ' one side fails.
        If Not IsSameVal_OpenXmlSimpleType(WorkTableProp.TableCellMarginDefault?.TopMargin?.Width, AnswerTableProp.TableCellMarginDefault?.TopMargin?.Width) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(WorkTableProp.TableCellMarginDefault?.BottomMargin?.Width, AnswerTableProp.TableCellMarginDefault?.BottomMargin?.Width) Then
            Return False
        End If

        ' The work table must have no explicit default left or right cell margin at all, whatever
        ' the answer table holds.
        If WorkTableProp.TableCellMarginDefault?.TableCellLeftMargin IsNot Nothing Then
            Return False
        End If

        If WorkTableProp.TableCellMarginDefault?.TableCellRightMargin IsNot Nothing Then
            Return False
        End If

        '追加要素
        '行数
        Dim WorkTableRows As IEnumerable(Of TableRow) = WorkTable.Elements(Of TableRow)()
        Dim AnswerTableRows As IEnumerable(Of TableRow) = AnswerTable.Elements(Of TableRow)()

        ' Equal counts keep the positional loop below inside the work rows.
        If Not WorkTableRows.Count = AnswerTableRows.Count Then
            Return False
        End If

        ' Rows are paired by position, so row 0 of the work table is compared with row 0 of the
        ' answer table.
        For rowIndex = 0 To AnswerTableRows.Count - 1

            Dim WorkTableRow As TableRow = WorkTableRows(rowIndex)
            Dim AnswerTableRow As TableRow = AnswerTableRows(rowIndex)

            Dim WorkTableCells As IEnumerable(Of TableCell) = WorkTableRow.Elements(Of TableCell)()
            Dim AnswerTableCells As IEnumerable(Of TableCell) = AnswerTableRow.Elements(Of TableCell)()

            If Not WorkTableCells.Count = AnswerTableCells.Count Then
                Return False
            End If

            'セル間隔
            Dim WorkTableCellSpacingRow As TableCellSpacing = WorkTableRow.Descendants(Of TableCellSpacing).FirstOrDefault()

            If WorkTableCellSpacingRow Is Nothing Then
                Return False
            End If

            Dim AnswerTableCellSpacingRow As TableCellSpacing = AnswerTableRow.Descendants(Of TableCellSpacing).FirstOrDefault()

            If Not IsSameVal_OpenXmlSimpleType(WorkTableCellSpacingRow.Width, AnswerTableCellSpacingRow.Width) Then
                Return False
            End If

            For CellIndex = 0 To AnswerTableCells.Count - 1

                Dim WorkTableCell As TableCell = WorkTableCells(CellIndex)
                Dim AnswerTableCell As TableCell = AnswerTableCells(CellIndex)

                ' InnerText joins all text in the cell, so any changed character, including a
                ' space, fails.
                If Not AnswerTableCell.InnerText.Equals(WorkTableCell.InnerText) Then
                    Return False
                End If

                '追加するセルプロパティ確認

                'セル幅
                Dim WorkTableCellProp As TableCellProperties = WorkTableCell.TableCellProperties

                ' A work cell with no properties element fails, because every cell needs a width
                ' type.
                If WorkTableCellProp Is Nothing Then
                    Return False
                End If

                Dim AnswerTableCellProp As TableCellProperties = AnswerTableCell.TableCellProperties

                Dim workCellWidth As TableCellWidth = WorkTableCellProp.TableCellWidth

                If workCellWidth Is Nothing Then
                    Return False
                End If

                Dim AnswerCellWidth As TableCellWidth = AnswerTableCellProp.TableCellWidth

                ' Only the width unit type is compared here, not the numeric width.
                If Not IsSameVal_OpenXmlSimpleType(workCellWidth.Type, AnswerCellWidth.Type) Then
                    Return False
                End If

            Next

        Next

        ' Reached only when every row and every cell passed.
        Return True

    End Function
End Class
