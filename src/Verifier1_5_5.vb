' Checks one paragraph, found by its fixed text, for the expected run formatting, and separately
' checks the paragraphs on either side of it for underline. VerifyInner requires every non-blank
' run of the target paragraph to have run properties with a single underline and no italic, bold
' or strike elements. VerifyInnerMistake requires that no non-blank run in the paragraph just
' before or just after the target carries an underline element.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "生活面でも次の項目をこころがけましょう。"

    ''' <summary>
    ''' The result is False as soon as one run breaks a rule. If the paragraph has no runs with
    ''' visible text, the loop never runs and the result is True.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim target As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If target Is Nothing Then Return False
        With target
            ' Whitespace-only runs are skipped, so formatting on spaces or empty runs never
            ' affects the result.
            For Each textRun In .Elements(Of Run).Where(Function(r) Not String.IsNullOrWhiteSpace(r.InnerText))
                'rPrがない場合
                If textRun.RunProperties Is Nothing Then
                    Return False
                End If
                '斜体・太字・二重線が設定されていない
                If textRun.RunProperties.Underline Is Nothing OrElse Not textRun.RunProperties.Underline.Val = UnderlineValues.Single Then
                    Return False
                End If
                'w:i要素がない
                If Not textRun.RunProperties.Elements(Of Italic).Count = 0 Then
                    Return False
                End If
                'w:b要素がない
                If Not textRun.RunProperties.Elements(Of Bold).Count = 0 Then
                    Return False
                End If
                'w:u要素がある
                If textRun.RunProperties.Elements(Of Underline).Count = 0 Then
                    Return False
                End If

                '取り消し線がない
                If Not textRun.RunProperties.Elements(Of Strike).Count = 0 Then
                    Return False
                End If
            Next
        End With
        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim target As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If target Is Nothing Then Return False
        ' The position in GetParagraphs is used to reach the neighbouring paragraphs at index - 1
        ' and index + 1.
        Dim index = WorkDocument.GetParagraphs.IndexOf(target)
        'パターン２の文字列の変形
        For Each textRun In WorkDocument.GetParagraphs()(index - 1).Elements(Of Run).Where(Function(r) Not String.IsNullOrWhiteSpace(r.InnerText))
            'pPr/rPrが空でない場合
            If textRun.RunProperties Is Nothing Then
                Continue For
            End If
            'w:u要素がある
            If textRun.RunProperties.Elements(Of Underline).Count <> 0 Then
                Return False
            End If
        Next
        'パターン3の文字列の変形
        For Each textRun In WorkDocument.GetParagraphs()(index + 1).Elements(Of Run).Where(Function(r) Not String.IsNullOrWhiteSpace(r.InnerText))
            'pPr/rPrが空でない場合
            If textRun.RunProperties Is Nothing Then
                Continue For
            End If
            'w:u要素がある
            If textRun.RunProperties.Elements(Of Underline).Count <> 0 Then
                Return False
            End If

        Next
        Return True
    End Function

End Class
