' Grades the line spacing of the paragraph holding the target text against the matching paragraph
' in the answer document. VerifyInner compares the target paragraph itself. VerifyInnerMistake
' compares the paragraphs directly above and below it, pairing them by the same offset from the
' target in each document. Both paths go through IsSameSpacingBetweenLines, which looks up
' paragraphs by index in both documents' paragraph lists.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier4_1_3
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const TargetText As String = "参加・不参加"

  Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
    Get
      Return True
    End Get
  End Property

  Protected Overrides Function VerifyInner() As Boolean

    Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
    Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
    If workParagraph Is Nothing Then Return False

    ' Each index comes from its own document's paragraph list, so the two positions can differ;
    ' for example, work index 7 and answer index 5 compare those two paragraphs.
    Dim workIndex As Integer = WorkDocument.GetParagraphs.IndexOf(workParagraph)
    Dim answerIndex As Integer = AnswerDocument.GetParagraphs.IndexOf(answerParagraph)

    If Not IsSameSpacingBetweenLines(workIndex, answerIndex) Then Return False

    Return True

  End Function

  Protected Overrides Function VerifyInnerMistake() As Boolean

    Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
    Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
    Dim workIndex As Integer = WorkDocument.GetParagraphs.IndexOf(workParagraph)
    Dim answerIndex As Integer = AnswerDocument.GetParagraphs.IndexOf(answerParagraph)

    '上の行のSpacing Before
    If workIndex > 0 Then
      ' Neighbours keep the same offset in both documents, so work 7 with answer 5 compares work 6
      ' with answer 4 here. The bound checks use the work document's paragraph count.
      If Not IsSameSpacingBetweenLines(workIndex - 1, answerIndex - 1) Then Return False
    End If

    '下の行のSpacing After
    If workIndex < WorkDocument.GetParagraphs.Count - 1 Then
      If Not IsSameSpacingBetweenLines(workIndex + 1, answerIndex + 1) Then Return False
    End If

    Return True

  End Function

  ''' <summary>
  ''' Only Before, BeforeLines, After and AfterLines are compared, and every other spacing attribute
  ''' is ignored. Spacing missing in both documents counts as equal, and spacing missing on one side
  ''' only counts as different.
  ''' </summary>
  Private Function IsSameSpacingBetweenLines(workIndex As Integer, answerIndex As Integer) As Boolean
    Dim wSpacingBetweenLines As SpacingBetweenLines = WorkDocument.GetParagraphs()(workIndex).ParagraphProperties?.SpacingBetweenLines
    Dim aSpacingBetweenLines As SpacingBetweenLines = AnswerDocument.GetParagraphs()(answerIndex).ParagraphProperties?.SpacingBetweenLines
    If wSpacingBetweenLines Is Nothing Xor aSpacingBetweenLines Is Nothing Then Return False
    If wSpacingBetweenLines Is Nothing And aSpacingBetweenLines Is Nothing Then Return True
    If Not IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.Before, aSpacingBetweenLines.Before, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.BeforeLines, aSpacingBetweenLines.BeforeLines, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.After, aSpacingBetweenLines.After, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.AfterLines, aSpacingBetweenLines.AfterLines, Nothing) Then Return False
    Return True
  End Function


End Class
