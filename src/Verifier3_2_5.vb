' Checks the picture that follows the paragraph found by TargetText. The next sibling paragraph
' must end with a run holding exactly one Drawing, and that Drawing must have no Anchor child and
' no tight wrapping anywhere inside it. VerifyInner and VerifyRealInner run the same steps, and
' neither one reads the answer document.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    '検索対象テキスト
    Const TargetText As String = "害虫"

    '''<inheritdoc/>
    Protected Overrides Function VerifyInner() As Boolean

        '検証の実装
        '次の条件を満たしていれば正解とする。
        '(1)対象段落の次の段落の最後の実行に図が1個
        '(2)図が行内に配置されている
        '(3)折り返しが「外周」ではない
        '(4)その他の設定はスキップ

        Dim targetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, False, True, True)
        ' Each lookup that finds nothing returns False, so a missing target paragraph, following
        ' paragraph or run is judged incorrect.
        If targetParagraph Is Nothing Then
            Return False
        End If

        ' NextSibling(Of Paragraph) skips sibling elements of other types, so something such as a
        ' table between the two paragraphs does not stop the search.
        Dim nextParagraph As Paragraph = targetParagraph.NextSibling(Of Paragraph)()
        If nextParagraph Is Nothing Then
            Return False
        End If

        ' Only the last run is inspected, so a picture placed in an earlier run fails when the
        ' last run holds no drawing.
        Dim lastRun As Run = nextParagraph.Elements(Of Run)().LastOrDefault()
        If lastRun Is Nothing Then
            Return False
        End If

        Dim drawings As IEnumerable(Of Drawing) = lastRun.Elements(Of Drawing)()
        ' Zero drawings or two or more drawings in that run both fail.
        If drawings.Count() <> 1 Then
            Return False
        End If

        Dim targetDrawing As Drawing = drawings(0)

        'アンカーがあれば行内ではない
        Dim anchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = targetDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()
        If anchor IsNot Nothing Then
            Return False
        End If

        '折り返し「外周」
        Dim wrapTight As DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTight = targetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTight)().FirstOrDefault()
        If wrapTight IsNot Nothing Then
            Return False
        End If

        Return True

    End Function

    '実データでの確認
    Protected Overrides Function VerifyRealInner() As Boolean

        Dim targetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, False, True, True)
        If targetParagraph Is Nothing Then
            Return False
        End If

        Dim nextParagraph As Paragraph = targetParagraph.NextSibling(Of Paragraph)()
        If nextParagraph Is Nothing Then
            Return False
        End If

        Dim lastRun As Run = nextParagraph.Elements(Of Run)().LastOrDefault()
        If lastRun Is Nothing Then
            Return False
        End If

        Dim drawings As IEnumerable(Of Drawing) = lastRun.Elements(Of Drawing)()
        ' The same single-drawing rule applies: the last run must hold exactly one Drawing.
        If drawings.Count() <> 1 Then
            Return False
        End If

        Dim targetDrawing As Drawing = drawings(0)

        'アンカーがあれば行内ではない
        Dim anchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = targetDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()
        If anchor IsNot Nothing Then
            Return False
        End If

        '折り返し「外周」
        Dim wrapTight As DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTight = targetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTight)().FirstOrDefault()
        ' As in VerifyInner, tight wrapping found anywhere under the drawing fails the check.
        If wrapTight IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
