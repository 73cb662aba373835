Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_5
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' A table is chosen only if one of its Text elements equals this string exactly, so the same
    ''' text split across several runs would not match.
    ''' </summary>
    Private Const TargetText As String = "日本の文化遺産"

    ''' <summary>
    ''' Takes the first table holding the target text in each document, and passes only when the
    ''' work table exists and each of its rows matches the answer's row in repeat-header setting.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '一本目の表を取得
        Dim workTable As Table = WorkDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count > 0)
        '二本目の表を取得
        Dim answerTable As Table = AnswerDocument.GetTables.Where(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count > 0).FirstOrDefault()

        ' With no matching table in the work document, verification fails before any comparison.
        If workTable Is Nothing Then
            Return False
        End If

        If Not IsSameTableHeader(workTable, answerTable) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 二つの表の繰り返し行設定が同じかを検証します
    ''' </summary>
    Private Function IsSameTableHeader(workTable As Table, answerTable As Table) As Boolean
        ' Only direct rows are compared, paired by index.
        Dim workRows = workTable.Elements(Of TableRow)()
        Dim answerRows = answerTable.Elements(Of TableRow)()

        '行数が違えば誤り
        If Not workRows.Count = answerRows.Count Then
            Return False
        End If

        ' Rows are paired by position, so reordered rows change the result even when the counts
        ' match.
        For i As Integer = 0 To workRows.Count - 1
            Dim workRow As TableRow = workRows(i)
            Dim answerRow As TableRow = answerRows(i)

            'どちらか片方にだけ行の詳細がある場合
            If workRow.TableRowProperties Is Nothing Xor answerRow.TableRowProperties Is Nothing Then
                Return False
            End If
            'どちらにも行の詳細がない場合はスルー
            If workRow.TableRowProperties Is Nothing AndAlso answerRow.TableRowProperties Is Nothing Then
                Continue For
            End If

            ' Both rows have properties at this point, and only the first TableHeader element of
            ' each is read.
            Dim workTableHeader = workRow.TableRowProperties.Elements(Of TableHeader).FirstOrDefault()
            Dim answerTableHeader = answerRow.TableRowProperties.Elements(Of TableHeader).FirstOrDefault()

            'どちらか片方にだけテーブルヘッダーがある場合はエラー
            If workTableHeader Is Nothing Xor answerTableHeader Is Nothing Then
                Return False
            End If

        Next

        ' Reached only when every row pair agrees on whether a header element is present.
        Return True
    End Function

End Class
