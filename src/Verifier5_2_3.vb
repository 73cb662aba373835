' Compares a work Word document with an answer document for one task. VerifyInner requires equal
' table counts and equal row counts in the table holding TargetTableText; VerifyInnerMistake,
' switched on by IsNeedMistakeCheckAtReal, compares row counts of the table holding
' CheckTableText.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 5.2 複雑なテーブルを作成する
''' 5.2 項目3 (コピーしてリンク)
''' </summary>
Public Class Verifier5_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Identifies the table checked by VerifyInner; a Text element must equal the whole string.
    ''' </summary>
    Private Const TargetTableText As String = "日本の自然遺産"
    ''' <summary>
    ''' Identifies the table whose rows VerifyInnerMistake compares.
    ''' </summary>
    Private Const CheckTableText As String = "世界遺産の種類"


    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal() As Boolean
        Get
            ' この問題はミス判定をする
            Return True
        End Get
    End Property


    Protected Overrides Function VerifyInner() As Boolean
        'テーブル数が変わっていないことをチェック
        Dim workTables As IEnumerable(Of Table) = WorkDocument.GetTables()
        Dim answerTables As IEnumerable(Of Table) = AnswerDocument.GetTables()

        ' An added or removed table fails at once: 4 tables against 3 returns False before any
        ' rows are counted.
        If workTables.Count <> answerTables.Count Then
            Return False
        End If

        '指定されたテーブルの行数が変わっていないことをチェック
        'ユーザー(作業)ドキュメントの中から条件のテーブルを取り出し
        Dim workTable As Table = workTables.FirstOrDefault(
                Function(t As Table) As Boolean
                    ' Takes the first table containing such a Text element; text split across runs
                    ' does not match.
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0
                End Function)
        'サンプル(模範)ドキュメントの中から条件のテーブルを取り出し（比較用）
        Dim answerTable As Table = answerTables.FirstOrDefault(
                Function(t As Table) As Boolean
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0
                End Function)

        ' Counts only direct TableRow children, so rows of nested tables are ignored; 6 against 6
        ' gives True.
        Return workTable.Elements(Of TableRow)().Count = answerTable.Elements(Of TableRow)().Count
    End Function


    ''' <summary>
    ''' 指定されたテーブルの行数が変わっていないことをチェック
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        'ユーザー(作業)ドキュメントの中から条件のテーブルを取り出し
        Dim workTable As Table = WorkDocument.GetTables().FirstOrDefault(
                Function(t As Table) As Boolean
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(CheckTableText)).Count > 0
                End Function)
        'サンプル(模範)ドキュメントの中から条件のテーブルを取り出し（比較用）
        Dim answerTable As Table = AnswerDocument.GetTables().FirstOrDefault(
                Function(t As Table) As Boolean
                    Return t.Descendants(Of Text).Where(Function(u) u.Text.Equals(CheckTableText)).Count > 0
                End Function)

        ' Same row comparison as VerifyInner, without the table-count check first.
        Return workTable.Elements(Of TableRow)().Count = answerTable.Elements(Of TableRow)().Count
    End Function

End Class
