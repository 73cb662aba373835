' Compares the first table in the work document with the first table in the answer document, row
' by row and cell by cell, and returns False at the first difference. Row counts, cell counts per
' row, each cell's width setting and each cell's text must all match.
Imports System

Imports Zalrovan.Mos.Mos2019.Core
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>
''' 作成された表の位置や表のスタイルが、図表12のとおりになっている
''' </summary>
Public Class Verifier1_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Cells are paired by position, so a row whose cells appear in a different order fails even
    ''' when the same cells exist.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTable As Table = WorkDocument.GetTables().FirstOrDefault()
        Dim answerTable As Table = AnswerDocument.GetTables().FirstOrDefault()
        If workTable Is Nothing Then
            Return False
        End If

        ' 行数の確認
        Dim workTableRows As List(Of TableRow) = workTable.Elements(Of TableRow)().ToList()
        Dim answerTableRows As List(Of TableRow) = answerTable.Elements(Of TableRow)().ToList()
        ' Row counts must match first so that index i is valid in both lists; e.g. 5 rows against
        ' 6 fails here.
        If workTableRows.Count <> answerTableRows.Count Then
            Return False
        End If

        For i = 0 To workTableRows.Count - 1
            ' セルの数の確認
            Dim workCells As List(Of TableCell) = workTableRows(i).Elements(Of TableCell)().ToList()
            Dim answerCells As List(Of TableCell) = answerTableRows(i).Elements(Of TableCell)().ToList()
            If workCells.Count <> answerCells.Count Then
                Return False
            End If
            For j = 0 To workCells.Count - 1
                ' InnerText joins every piece of text in the cell without separators and Equals
                ' compares ordinally, so an extra space or a change of case fails.
                Dim workCell As TableCell = workCells(j)
                Dim answerCell As TableCell = answerCells(j)
                ' Cell properties and their width must be present on both cells or on neither.
                ' When both exist, width value and unit type are compared, so 2000 in twips
                ' against 2000 as a percentage fails.
                If (workCell.TableCellProperties Is Nothing) Xor (answerCell.TableCellProperties Is Nothing) Then
                    Return False
                End If
                If (workCell.TableCellProperties IsNot Nothing) And (answerCell.TableCellProperties IsNot Nothing) Then
                    Dim workCellWidth As TableCellWidth = workCell.TableCellProperties.TableCellWidth
                    Dim answerCellWidth As TableCellWidth = answerCell.TableCellProperties.TableCellWidth
                    If (workCellWidth Is Nothing) Xor (answerCellWidth Is Nothing) Then
                        Return False
                    End If
                    If (workCellWidth IsNot Nothing) And (answerCellWidth IsNot Nothing) Then
                        If Not IsSameVal_OpenXmlSimpleType(workCellWidth.Width, answerCellWidth.Width, Nothing) Then
                            Return False
                        End If
                        If Not IsSameVal_OpenXmlSimpleType(workCellWidth.Type, answerCellWidth.Type, Nothing) Then
                            Return False
                        End If
                    End If
                End If
                ' セルの中の文字列がWorkとSampleで一致するか判定する。
                If Not workCell.InnerText.Equals(answerCell.InnerText) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
End Class
