Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes when the table holding the target heading matches the model answer row by row and
''' cell by cell. Any mismatch returns False at once.
''' </summary>
Public Class Verifier5_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The heading text that both tables are located by, compared as a whole string against a
    ''' single Text element.
    ''' </summary>
    Private Const TargetTableText As String = "世界遺産の種類"

    ''' <summary>
    ''' Work and answer tables are found by the same rule and then walked in parallel. The first
    ''' difference ends the check with False, and True comes back only after every pair has been
    ''' examined.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        'ユーザー(作業)ドキュメントの中から条件のテーブルを取り出し
        Dim workTable As Table = WorkDocument.GetTables().FirstOrDefault(
                Function(t As Table) As Boolean
                    ' A table is picked when one Text element equals the heading exactly. If
                    ' the heading is split across several runs, no single Text matches.
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0
                End Function)
        'サンプル(模範)ドキュメントの中から条件のテーブルを取り出し（比較用）
        Dim answerTable As Table = AnswerDocument.GetTables().FirstOrDefault(
                Function(t As Table) As Boolean
                    ' The answer table is chosen by the same rule as the work table. If several
                    ' tables contain the heading, the first one GetTables yields is used.
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0
                End Function)

        'テーブルの中の行を取り出し
        Dim workRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        ' Elements returns only direct child rows, so rows of a nested table inside a cell are not
        ' counted or compared here.
        Dim answerRows As IEnumerable(Of TableRow) = answerTable.Elements(Of TableRow)()

        '行が違っていれば失敗
        If workRows.Count <> answerRows.Count Then
            ' Row counts must agree before the loop, because the loop below reads both sequences
            ' with the same index.
            Return False
        End If

        'それぞれの行で比較
        For index As Integer = 0 To workRows.Count - 1

            ' Rows and cells are paired by position, so an inserted row shifts every later
            ' comparison.
            Dim workRow As TableRow = workRows(index)
            Dim answerRow As TableRow = answerRows(index)

            'テーブルの中の行の中のセルを取り出し
            Dim workRowCells As IEnumerable(Of TableCell) = workRow.Elements(Of TableCell)()
            ' Only direct child cells are taken. A cell spanning two grid columns is still one
            ' element, which is why the span value is compared separately below.
            Dim answerRowCells As IEnumerable(Of TableCell) = answerRow.Elements(Of TableCell)()

            '列が違っていれば失敗
            If workRowCells.Count <> answerRowCells.Count Then
                ' Example: a work row with 3 cells against an answer row with 2 fails here, even
                ' if their combined text would be identical.
                Return False
            End If
            'それぞれの列で比較
            For cellIndex As Integer = 0 To workRowCells.Count - 1

                Dim workCell As TableCell = workRowCells(cellIndex)
                Dim answerCell As TableCell = answerRowCells(cellIndex)

                'セル書式の存在
                If Not (workCell.TableCellProperties Is Nothing) Xor Not (answerCell.TableCellProperties Is Nothing) Then
                    ' Xor is True when exactly one side has cell properties, for example the work
                    ' cell has them and the answer cell does not, and that counts as a mismatch.
                    Return False
                ElseIf Not (workCell.TableCellProperties Is Nothing) AndAlso Not (answerCell.TableCellProperties Is Nothing) Then
                    'セルの結合数
                    If Not (workCell.TableCellProperties.GridSpan Is Nothing) Xor Not (answerCell.TableCellProperties.GridSpan Is Nothing) Then
                        Return False
                    ElseIf Not (workCell.TableCellProperties.GridSpan Is Nothing) AndAlso Not (answerCell.TableCellProperties.GridSpan Is Nothing) Then
                        ' Both spans are present, so their values are compared with the base
                        ' helper. A span of 2 against a span of 3 fails.
                        If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.GridSpan.Val, answerCell.TableCellProperties.GridSpan.Val, Nothing) Then
                            Return False
                        End If
                    End If
                    'セル内での上下位置
                    If Not (workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Xor Not (answerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Then
                        ' 片方が上書きされていたら失敗
                        If Not (workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) AndAlso workCell.TableCellProperties.TableCellVerticalAlignment.Val.Equals(TableVerticalAlignmentValues.Center) Then
                            ' When only one side states a vertical alignment, the check fails only
                            ' if the work cell has it and its value is Center. An alignment
                            ' present only in the answer, or a non-center value in the work cell,
                            ' is let through.
                            Return False
                        End If
                    ElseIf Not (workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) AndAlso Not (answerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Then
                        If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.TableCellVerticalAlignment.Val, answerCell.TableCellProperties.TableCellVerticalAlignment.Val, Nothing) Then
                            Return False
                        End If
                    End If
                    'セル内での左右位置
                    Dim workJustification As Justification = workCell.Descendants(Of Justification)().FirstOrDefault()
                    ' Justification is searched among all descendants, so the first paragraph
                    ' alignment inside the cell stands for the whole cell.
                    Dim answerJustification As Justification = answerCell.Descendants(Of Justification)().FirstOrDefault()
                    If Not (workJustification Is Nothing) Xor Not (answerJustification Is Nothing) Then
                        Return False
                    ElseIf Not (workJustification Is Nothing) AndAlso Not (answerJustification Is Nothing) Then
                        ' The presence rule matches the span check: one side missing fails, and
                        ' both missing passes.
                        If Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val, Nothing) Then
                            Return False
                        End If
                    End If
                Else
                    ' When neither cell has properties, this cell's text comparison below is
                    ' skipped.
                    Continue For
                End If

                '結合の有無は値で判断できないため内容の一致をもって判定
                If Not workCell.InnerText.Equals(answerCell.InnerText) Then
                    ' InnerText joins all text in the cell, so only the characters must match, not
                    ' how they are split into runs or paragraphs.
                    Return False
                End If

            Next

        Next

        ' Reached only when every row and cell pair has passed. Cells without properties on both
        ' sides were never text-compared.
        Return True

    End Function

End Class
