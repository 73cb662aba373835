' Checks that the paragraph containing the target date text in the work document matches the same
' paragraph in the answer document run by run. The runs must agree in count and in text, and any
' highlight colour set on either side must agree. Any difference returns False.
Option Strict Off

Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' プロジェクト別模擬試験問題Resumeの問題 4-1-5で使用するVerifier
''' </summary>
Public Class Verifier4_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 解答が行われているべき段落のテキスト。
    ''' </summary>
    Private Const TargetText As String = "10月23日"

    Protected Overrides Function VerifyInner() As Boolean

        ' Both documents are searched with the same options, so the two paragraphs are found the
        ' same way. Only a missing work paragraph is treated as a failed answer.
        Dim wkTargetP As Paragraph = WorkDocument.GetParagraph(TargetText, True, True, True)
        Dim ansTargetP As Paragraph = AnswerDocument.GetParagraph(TargetText, True, True, True)
        If wkTargetP Is Nothing Then Return False

        Dim wkRuns As IEnumerable(Of Run) = wkTargetP.Elements(Of Run)
        Dim ansRuns As IEnumerable(Of Run) = ansTargetP.Elements(Of Run)

        ' Run counts must agree first, so that the loop can pair each work run with the answer run
        ' at the same position.
        If Not wkRuns.Count.Equals(ansRuns.Count) Then
            Return False
        End If
        For i As Integer = 0 To ansRuns.Count - 1
            If Not ansRuns(i).InnerText.Equals(wkRuns(i).InnerText) Then
                Return False
            End If
            ' When neither run has properties, there is no highlight to compare. If only one has
            ' properties, the null-conditional reads below give Nothing for the other side.
            If wkRuns(i).RunProperties Is Nothing AndAlso ansRuns(i).RunProperties Is Nothing Then
                Continue For
            End If
            Dim wkHighlight As Highlight = wkRuns(i).RunProperties?.Highlight
            Dim ansHighlight As Highlight = ansRuns(i).RunProperties?.Highlight
            If wkHighlight Is Nothing AndAlso ansHighlight Is Nothing Then
                Continue For
            ElseIf Not IsSameVal_OpenXmlSimpleType(wkHighlight?.Val, ansHighlight?.Val, Nothing) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
