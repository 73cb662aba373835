' Checks the text-effect task by locating the paragraph that holds the target sentence in each
' document and inspecting the run carrying that sentence. The result depends only on the work run:
' it must exist and must not be hidden.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>1.5.2.文字の効果の設定</summary>
Public Class Verifier1_5_2
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetText As String = "わざわざスポーツジムに行かなくても、"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraph As Paragraph = MyBase.WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph As Paragraph = MyBase.AnswerDocument.GetParagraph(TargetText, True, False, True)

        If Not Me.IsSameTextEffect(workParagraph, answerParagraph) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameTextEffect(ByVal workParagraph As Paragraph, ByVal answerParagraph As Paragraph) As Boolean
        ' A run matches only when its first Text element equals the whole target text, so text
        ' split across runs is not found.
        Dim workRun As Run = workParagraph?.Elements(Of Run)().FirstOrDefault(Function(t) t.Elements(Of Text)().FirstOrDefault()?.InnerText = TargetText)
        Dim answerRun As Run = answerParagraph.Elements(Of Run)().FirstOrDefault(Function(t) t.Elements(Of Text)().FirstOrDefault()?.InnerText = TargetText)
        If workRun Is Nothing Then
            Return False
        End If
        Dim workRunProperties As RunProperties = workRun.Elements(Of RunProperties)().FirstOrDefault()

        ' A Vanish element marks the run as hidden, which fails the check.
        If workRunProperties?.Vanish IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
