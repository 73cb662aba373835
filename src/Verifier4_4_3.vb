' Checks a background-image task by locating, in each document, the first body AlternateContent
' whose text contains TargetText and comparing the VML shape in its fallback branch.
' GetAlternateContent feeds VerifyInner, and a work document without such a block fails at once.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

'4.4.3 画像を背景として挿入
Public Class Verifier4_4_3
    '【例題】画像を背景としてページの背面に配置する
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText = "ワインについての豆知識"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workAlternateContent = GetAlternateContent(WorkDocument)
        If workAlternateContent Is Nothing Then
            Return False
        End If
        Dim answerAlternateContent = GetAlternateContent(AnswerDocument)
        Dim workAlterFall = workAlternateContent.Elements(Of AlternateContentFallback)().FirstOrDefault
        Dim answerAlterFall = answerAlternateContent.Elements(Of AlternateContentFallback)().FirstOrDefault

        Dim workShape = workAlterFall.Descendants(Of Shape)().FirstOrDefault
        Dim answerShape = answerAlterFall.Descendants(Of Shape)().FirstOrDefault
        ' The whole VML style string of the fallback shape is compared as text, so the shape's
        ' layout settings must match the answer character for character.
        If answerShape.Style.InnerText.Equals(CStr(workShape.Style)) = False Then
            Return False
        End If
        Return True
    End Function

    Private Function GetAlternateContent(wordDoc As WordprocessingDocument) As AlternateContent
        Dim foundAlternateContent As AlternateContent = Nothing
        ' Descendants searches the whole body, so blocks inside tables are found too, and the
        ' first match wins.
        For Each ph In wordDoc.Body.Descendants(Of AlternateContent)()
            If ph.InnerText.Contains(TargetText) Then
                foundAlternateContent = ph
                Exit For
            End If
        Next
        Return foundAlternateContent
    End Function

End Class
