Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Grades the last table in the document against the answer's last table. It checks table and
''' row cell spacing, default cell margins, row and cell counts, cell text and cell width type.
''' </summary>
Public Class Verifier4_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Takes no arguments and calls the base constructor with none; the two documents being
    ''' compared are read later through the base members WorkDocument and AnswerDocument.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs a fixed sequence of checks and returns False at the first mismatch, so a later check
    ''' runs only after every earlier one has passed; True means the work document's last table
    ''' matched the answer's last table on every checked property.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' 最後に挿入された表を取得する
        Dim workTable As Table = WorkDocument.GetTables().LastOrDefault()
        ' The last table in each document is the one graded, so any earlier tables in either
        ' document are ignored.
        Dim answerTable As Table = AnswerDocument.GetTables().LastOrDefault()

        ' 表全体の標準の間隔の状態を取得
        Dim workTableCellSpacing As TableCellSpacing = workTable.Descendants(Of TableCellSpacing).FirstOrDefault()

        ' 表全体の標準の間隔が適切でない場合
        If workTableCellSpacing Is Nothing Then
            Return False
        End If
        ' Descendants searches the whole table subtree, so FirstOrDefault returns whichever
        ' spacing element comes first in document order, whether it sits in table, row or cell
        ' properties.
        Dim answerTableCellSpacing As TableCellSpacing = answerTable.Descendants(Of TableCellSpacing).FirstOrDefault()
        If IsSameVal_OpenXmlSimpleType(Of StringValue)(workTableCellSpacing.Width, answerTableCellSpacing.Width, Nothing) = False Then
            Return False
        End If

        ' ユーザー設定の情報を取得
        Dim workTableProperties As TableProperties = workTable.Descendants(Of TableProperties).FirstOrDefault()
        If workTableProperties Is Nothing Then
            Return False
        End If
        Dim answerTableProperties As TableProperties = answerTable.Descendants(Of TableProperties).FirstOrDefault()

        ' 上余白が標準の状態を満たさない場合
        If workTableProperties.TableCellMarginDefault?.TopMargin IsNot Nothing Then
            ' A top default cell margin that is present at all fails, whatever its value; a
            ' missing TableCellMarginDefault makes the null-conditional yield Nothing, which
            ' passes.
            Return False
        End If

        ' 下余白が標準の状態を満たさない場合
        If workTableProperties.TableCellMarginDefault?.BottomMargin IsNot Nothing Then
            ' The bottom margin follows the same rule: only its absence passes.
            Return False
        End If

        ' 左余白が適切でない場合
        If IsSameVal_OpenXmlSimpleType(Of Int16Value)(workTableProperties.TableCellMarginDefault?.TableCellLeftMargin?.Width, answerTableProperties.TableCellMarginDefault?.TableCellLeftMargin?.Width, Nothing) = False Then
            ' When TableCellMarginDefault or the margin element is missing, the null-conditional
            ' chain passes Nothing for that side rather than throwing.
            Return False
        End If

        ' 右余白が適切でない場合
        If IsSameVal_OpenXmlSimpleType(Of Int16Value)(workTableProperties.TableCellMarginDefault?.TableCellRightMargin?.Width, answerTableProperties.TableCellMarginDefault?.TableCellRightMargin?.Width, Nothing) = False Then
            Return False
        End If

        ' 表全体の行数を取得
        Dim workTableRowList As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        ' Elements returns only direct TableRow children, so rows of tables nested inside cells
        ' are not counted.
        Dim answerTableRowList As IEnumerable(Of TableRow) = answerTable.Elements(Of TableRow)()

        ' 表に含まれる行数が適切でない場合
        If workTableRowList.Count <> answerTableRowList.Count Then
            ' Equal row counts let the loop below index both row lists with the same i.
            Return False
        End If

        ' 全てのセルに対して以下を行う
        For i As Integer = 0 To answerTableRowList.Count - 1

            ' 一行分の行の列を取得
            Dim workTableRow As TableRow = workTableRowList(i)
            ' Indexing a sequence with parentheses uses the query indexer (ElementAtOrDefault),
            ' which walks the sequence to position i on each call.
            Dim answerTableRow As TableRow = answerTableRowList(i)

            ' 一行分の列数を取得
            Dim workTableCellList As IEnumerable(Of TableCell) = workTableRow.Elements(Of TableCell)()
            Dim answerTableCellList As IEnumerable(Of TableCell) = answerTableRow.Elements(Of TableCell)()

            ' 一行分の列に含まれるセルの数が適切でない場合
            If workTableCellList.Count <> answerTableCellList.Count Then
                ' Only TableCell elements are counted, so a merged cell spanning two columns
                ' counts as one.
                Return False
            End If

            ' 以前の列の間隔の状態を取得
            workTableCellSpacing = workTableRow.Descendants(Of TableCellSpacing).FirstOrDefault()

            ' 以前の列の間隔が適切でない場合
            If workTableCellSpacing Is Nothing Then
                Return False
            End If
            ' Each row's first spacing element is compared the same way as the table-level one, so
            ' one row with different spacing fails even when the table-level value matched.
            answerTableCellSpacing = answerTableRow.Descendants(Of TableCellSpacing).FirstOrDefault()

            ' 列の間隔の状態が適切でない場合
            If IsSameVal_OpenXmlSimpleType(Of StringValue)(workTableCellSpacing.Width, answerTableCellSpacing.Width, Nothing) = False Then

                Return False

            End If

            ' 各セルの文字列と幅の種類を確認する
            For j As Integer = 0 To answerTableCellList.Count - 1

                ' セルの内容を取得する
                Dim workTableCell As TableCell = workTableCellList(j)
                Dim answerTableCell As TableCell = answerTableCellList(j)

                ' セルの文字列を取得する
                ' 適切でない場合
                If answerTableCell.InnerText.Equals(workTableCell.InnerText) = False Then
                    ' InnerText joins all text under the cell, so formatting is ignored while any
                    ' text difference fails; for example "Total" against "total" returns False.
                    Return False
                End If

                ' セルのプロパティを取得する
                Dim workTableCellProperties As TableCellProperties = workTableCell.TableCellProperties

                ' プロパティが適切でない場合
                If workTableCellProperties Is Nothing Then
                    ' A work cell without properties, or without a width element under them, fails
                    ' because there is no width type to compare.
                    Return False
                End If
                Dim answerTableCellProperties As TableCellProperties = answerTableCell.TableCellProperties

                ' セルの幅を取得する
                Dim workTableCellWidth As TableCellWidth = workTableCellProperties.TableCellWidth
                If workTableCellWidth Is Nothing Then
                    Return False
                End If
                ' Only the width's Type is compared, not its numeric value, so cells of different
                ' sizes pass when their unit kind matches.
                Dim answerTableCellWidth As TableCellWidth = answerTableCellProperties.TableCellWidth

                ' セルの幅の種類が適切でない場合
                If IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TableWidthUnitValues))(workTableCellWidth.Type, answerTableCellWidth.Type, Nothing) = False Then

                    Return False

                End If

            Next

        Next

        ' 全てに対して条件を満たす場合
        Return True

    End Function

End Class
