' Accepts 高山植物 in one of two shapes. It may be a Hyperlink element whose anchor equals the answer
' document's. It may also be the result text of a field in the paragraph starting with
' TargetParagraphText, whose field code is exactly FieldCodeText. Either way, the paragraph
' holding the text is found by its position among the body's child elements, and that position
' must equal the position of the TargetParagraphText paragraph. GetRuns cuts out the runs between
' the field's begin and end marks, and GetRunsText joins their text.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text

''' <summary>
''' 文字列「高山植物」を含む段落はフィールド内の文字のままか
''' </summary>
Public Class Verifier5_3_1
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "高山植物"
    Private Const TargetParagraphText As String = "3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、"
    ''' <summary>
    ''' Compared by exact string equality, so the two spaces after HYPERLINK and the leading and
    ''' trailing spaces must all be present.
    ''' </summary>
    Private Const FieldCodeText As String = " HYPERLINK  \l ""_参考：高山植物"" "

    Protected Overrides Function VerifyInner() As Boolean
        Dim parentParagraph1 As DocumentFormat.OpenXml.Wordprocessing.Paragraph

        Dim workHyperLink As DocumentFormat.OpenXml.Wordprocessing.Hyperlink =
            WorkDocument.getHyperLink(TargetText, False)
        Dim parentParagraphIndex1 As Integer

        If workHyperLink IsNot Nothing Then
            '_参考：高山植物にリンクされているハイパーリンク
            Dim ansHyperLink As DocumentFormat.OpenXml.Wordprocessing.Hyperlink =
            AnswerDocument.getHyperLink(TargetText, False)
            parentParagraph1 = workHyperLink.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph).FirstOrDefault

            'ハイパーリンクが常に"_参考：高山植物"にリンクされていること
            parentParagraphIndex1 = WorkDocument.Body.ChildElements.IndexOf(parentParagraph1)
            ' Only the anchor, the internal bookmark target, is compared; the hyperlink's display
            ' text and formatting are not checked in this branch.
            If Not Me.IsSameVal_OpenXmlSimpleType(workHyperLink.Anchor, ansHyperLink.Anchor, Nothing) Then
                Return False
            End If
        Else
            '「高山植物」がフィールド内でフォーカスされた状態のとき
            '選択解除していないので文字の書式なし
            parentParagraph1 = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
            If parentParagraph1 Is Nothing Then
                Return False
            End If
            parentParagraphIndex1 = WorkDocument.Body.ChildElements.IndexOf(parentParagraph1)

            Dim wTextRuns As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Run) = GetRuns(parentParagraph1)
            If wTextRuns Is Nothing Then
                Return False
            End If
            ' GetRunsText reads only Text and TabChar, so the field-code and separator runs inside
            ' the range add nothing. For the runs begin, instruction, separate, 高山植物, end, the
            ' result is exactly 高山植物, and any extra character in the field result fails the
            ' equality below.
            Dim wText As String = GetRunsText(wTextRuns)

            If Not wText.Equals(TargetText) Then
                Return False
            End If

            ' Only the first FieldCode in the paragraph is examined, so it must belong to the
            ' hyperlink field.
            Dim fieldCodeElement As FieldCode = parentParagraph1.Descendants(Of FieldCode).FirstOrDefault

            If fieldCodeElement Is Nothing Then
                Return False
            End If

            If Not fieldCodeElement.Text.Equals(FieldCodeText) Then
                Return False
            End If
        End If
        '3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、
        Dim parentParagraph As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If parentParagraph Is Nothing Then
            Return False
        End If
        Dim parentParagraphIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(parentParagraph)

        '本文に移動していないかの判定
        If Not (parentParagraphIndex1 = parentParagraphIndex) Then
            Return False
        End If


        Return True
    End Function

    Private Function GetRuns(targetParagraph As Paragraph) As IEnumerable(Of Run)
        Dim allRuns As IEnumerable(Of Run) = targetParagraph.Descendants(Of Run)
        Dim FieldBeginIndex As Integer
        Dim FieldEndIndex As Integer
        'フィールドの開始要素のIndex番号取得
        Dim fieldBegin As Run = targetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)
        If fieldBegin Is Nothing Then
            Return Nothing
        End If
        FieldBeginIndex = allRuns.IndexOf(fieldBegin)

        'フィールドの終了要素のIndex番号取得
        Dim fieldEnd As Run = targetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)
        If fieldEnd Is Nothing Then
            Return Nothing
        End If
        FieldEndIndex = allRuns.IndexOf(fieldEnd)

        'フィールドの要素を取り出し
        Dim fieldRuns As IEnumerable(Of Run) = allRuns.Where(Function(r) FieldBeginIndex < allRuns.IndexOf(r) AndAlso allRuns.IndexOf(r) < FieldEndIndex)
        Return fieldRuns
    End Function
    ''' <summary>
    ''' 文字列を返す関数
    ''' </summary>
    ''' <param name="Runs"></param>
    ''' <returns></returns>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim retStr As New StringBuilder
        For Each r As Run In Runs
            ' Only the first Text of each run is taken; a run with no Text contributes a tab if it
            ' has a TabChar, otherwise nothing.
            Dim rText As DocumentFormat.OpenXml.Wordprocessing.Text = r.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text).FirstOrDefault
            If rText IsNot Nothing Then
                retStr.Append(rText.Text)
            Else
                Dim rTab As DocumentFormat.OpenXml.Wordprocessing.TabChar = r.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.TabChar).FirstOrDefault
                If rTab IsNot Nothing Then
                    retStr.Append(ControlChars.Tab)
                End If
            End If
        Next

        Return retStr.ToString
    End Function


End Class
