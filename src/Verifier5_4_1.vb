' Checks two paragraphs found by their text: neither may contain any bold, colour or indentation
' element. A separate mistake check accepts the document when either MistakeTargetTextsA or
' MistakeTargetTextsB passes. Each list requires its paragraphs' paragraph-mark font sizes to
' equal those of the answer paragraphs. In Edit mode the answer paragraph is looked up by the same
' text; otherwise it is always looked up by the list B text at the same position.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 段落で太字や赤色の文字の書式が解除され、インデントされているか 
''' </summary>
Public Class Verifier5_4_1
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "このたびは、ビジネス"
    Private Shared ReadOnly TargetTexts As New List(Of String)(
                                      {
                                      "このたびは、ビジネス",
                                      "当日は、2Fで受付をお済ませいただき、教室にお入りください。"
                                      })

    ''' <summary>
    ''' The two lists differ only in the wording of the second heading, and in non-Edit mode they
    ''' are paired with MistakeTargetTextsB by position.
    ''' </summary>
    Private Shared ReadOnly MistakeTargetTextsA As New List(Of String)(
                                      {
                                      "申し込み確認書",
                                      "■3F　ビジネスセミナー"
                                      })
    Private Shared ReadOnly MistakeTargetTextsB As New List(Of String)(
                                      {
                                      "申し込み確認書",
                                      "■3F　ビジネス研修"
                                      })

    ''' <summary>
    ''' 実際データ用のチェック処理を行うか（デフォルトはEditMode）
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        For Each paragraphText As String In TargetTexts
            '対象の段落
            Dim wParagraph As Paragraph = WorkDocument.GetParagraph(paragraphText, True, True, True)
            If wParagraph Is Nothing Then
                Return False
            End If

            Dim wBolds As IEnumerable(Of Bold) = wParagraph.Descendants(Of Bold)
            ' Presence alone fails: a Bold element is counted even when its value turns bold off.
            If wBolds.Count <> 0 Then
                Return False
            End If

            Dim wColors As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Color) = wParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Color)
            If wColors.Count <> 0 Then
                Return False
            End If

            Dim wIndentation As IEnumerable(Of Indentation) = wParagraph.Descendants(Of Indentation)
            ' Any Indentation element in the paragraph fails, whatever its values.
            If wIndentation.Count <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' List B is tried only when list A fails, so the result is False only when both lists
        ' fail.
        If (VerifyInnerMistakeCheck(MistakeTargetTextsA) = False) Then
            If (VerifyInnerMistakeCheck(MistakeTargetTextsB) = False) Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Function VerifyInnerMistakeCheck(MistakeTargetTexts As List(Of String)) As Boolean
        Dim textIndex As Integer = 0

        For Each paragraphText As String In MistakeTargetTexts
            ' The same GetParagraph lookup is repeated on the next line to fetch the paragraph;
            ' this first call only ends the check when nothing is found.
            If WorkDocument.GetParagraph(paragraphText, False, True, True) Is Nothing Then
                Return False
            End If
            Dim wp As Paragraph = WorkDocument.GetParagraph(paragraphText, False, True, True)
            '解答の段落
            Dim ap As Paragraph
            If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Edit Then
                If AnswerDocument.GetParagraph(paragraphText, False, True, True) Is Nothing Then
                    Return False
                End If
                ap = AnswerDocument.GetParagraph(paragraphText, False, True, True)
            Else
                If AnswerDocument.GetParagraph(MistakeTargetTextsB(textIndex), False, True, True) Is Nothing Then
                    Return False
                End If
                ap = AnswerDocument.GetParagraph(MistakeTargetTextsB(textIndex), False, True, True)
            End If
            '段落記号のサイズ

            Dim wpProperty As ParagraphMarkRunProperties = wp.ParagraphProperties.ParagraphMarkRunProperties
            Dim apProperty As ParagraphMarkRunProperties = ap.ParagraphProperties.ParagraphMarkRunProperties
            Dim wSize As FontSize = wpProperty.Descendants(Of FontSize).FirstOrDefault
            Dim aSize As FontSize = apProperty.Descendants(Of FontSize).FirstOrDefault
            ' Both sizes are read from the paragraph mark's run properties, in half-points, and
            ' must be equal for normal and complex-script text alike.
            If wSize.Val.Value <> aSize.Val.Value Then
                Return False
            End If
            Dim wCsSize As FontSizeComplexScript = wpProperty.Descendants(Of FontSizeComplexScript).FirstOrDefault
            Dim aCsSize As FontSizeComplexScript = apProperty.Descendants(Of FontSizeComplexScript).FirstOrDefault
            If wCsSize.Val.Value <> aCsSize.Val.Value Then
                Return False
            End If
            textIndex = textIndex + 1
        Next
        Return True
    End Function

End Class
