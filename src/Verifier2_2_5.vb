' Finds the table whose text contains the target sentence in both documents and compares the two
' structurally. Rows, and then cells within each row, are paired by index, and their counts must
' agree. For each cell pair, it checks that the cell properties exist on both sides or neither. It
' then compares grid span, vertical alignment, the first justification and the cell text. Any
' difference returns False.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetTableText As String = "コミュニケーションの基本を学び、職場の人間関係やお客様対応などの対人関係能力をアップします。"

    Protected Overrides Function VerifyInner() As Boolean

        ' A table qualifies only if a single w:t element equals the constant exactly, so a
        ' sentence split across several runs would not match.
        Dim workTable = Me.WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)().Where(Function(u) u.Text.Equals(TargetTableText)).Count() > 0)
        Dim answerTable = AnswerDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)().Where(Function(u) u.Text.Equals(TargetTableText)).Count() > 0)

        If workTable Is Nothing Then Return False
        Dim workTableRows = workTable.Elements(Of TableRow)()
        Dim answerTableRows = answerTable.Elements(Of TableRow)()

        If workTableRows.Count() <> answerTableRows.Count() Then Return False

        For rowIndex = 0 To workTableRows.Count() - 1

            Dim workTableRow = workTableRows.ElementAtOrDefault(rowIndex)
            Dim answerTableRow = answerTableRows.ElementAtOrDefault(rowIndex)

            Dim workTableCells = workTableRow.Elements(Of TableCell)()
            Dim answerTableCells = answerTableRow.Elements(Of TableCell)()

            If workTableCells.Count() <> answerTableCells.Count() Then Return False

            For cellIndex = 0 To workTableCells.Count() - 1

                Dim workTableCell = workTableCells.ElementAtOrDefault(cellIndex)
                Dim answerTableCell = answerTableCells.ElementAtOrDefault(cellIndex)

                ' Xor is true when exactly one cell has cell properties, which counts as a
                ' mismatch.
                If workTableCell.TableCellProperties Is Nothing Xor answerTableCell.TableCellProperties Is Nothing Then Return False

                If workTableCell.TableCellProperties Is Nothing And answerTableCell.TableCellProperties Is Nothing Then

                    ' When neither cell has properties, the code moves straight to the next cell,
                    ' so justification and text are not compared for that pair.
                    Continue For

                Else
                    ' GridSpan holds how many grid columns a merged cell covers; for example, a
                    ' cell spanning 3 columns in the answer must also span 3 in the work.
                    If workTableCell.TableCellProperties.GridSpan Is Nothing Xor answerTableCell.TableCellProperties.GridSpan Is Nothing Then Return False

                    ' The empty branch means that both sides lacking the element counts as equal.
                    If workTableCell.TableCellProperties.GridSpan Is Nothing And answerTableCell.TableCellProperties.GridSpan Is Nothing Then

                    Else
                        If Not IsSameVal_OpenXmlSimpleType(workTableCell.TableCellProperties.GridSpan.Val, answerTableCell.TableCellProperties.GridSpan.Val, Nothing) Then Return False
                    End If

                    If workTableCell.TableCellProperties.TableCellVerticalAlignment Is Nothing Xor answerTableCell.TableCellProperties.TableCellVerticalAlignment Is Nothing Then Return False

                    If workTableCell.TableCellProperties.TableCellVerticalAlignment Is Nothing And answerTableCell.TableCellProperties.TableCellVerticalAlignment Is Nothing Then

                    Else
                        If Not IsSameVal_OpenXmlSimpleType(workTableCell.TableCellProperties.TableCellVerticalAlignment.Val, answerTableCell.TableCellProperties.TableCellVerticalAlignment.Val, Nothing) Then Return False
                    End If

                End If

                ' Only the first Justification found anywhere in the cell is compared, even if the
                ' cell has several paragraphs.
                Dim workJustification = workTableCell.Descendants(Of Justification)().FirstOrDefault()
                Dim answerJustification = answerTableCell.Descendants(Of Justification)().FirstOrDefault()

                If workJustification Is Nothing Xor answerJustification Is Nothing Then Return False

                If (workJustification IsNot Nothing AndAlso answerJustification IsNot Nothing) Then
                    If Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val, Nothing) Then Return False
                End If

                ' String.Equals is an ordinal, case-sensitive comparison of all text in the cell.
                If Not workTableCell.InnerText.Equals(answerTableCell.InnerText) Then Return False

            Next
        Next

        Return True
    End Function
End Class
