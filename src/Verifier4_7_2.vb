' Checks that a run of paragraphs, bounded by a fixed opening text and a fixed closing text, has
' the same line spacing and left indentation as in the answer document. GetTargetParagraphList
' finds the two bounding paragraphs in each document and returns the paragraphs between them,
' widened by one on each side. VerifyInner then pairs work and answer paragraphs by position and
' fails a pair when only one side sets spacing or indentation. It also fails a pair when the line
' value, line rule or left indent differs.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Linq

Public Class Verifier4_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetBeforeText As String = "「九月二十日のころ、"
    Private Const TargetAfterText As String = "月見るけしきなり。」"

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraphs As IEnumerable(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)
        Dim ansParagraphs As IEnumerable(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText)
        ' Nothing means the opening or closing text was not found in the work document.
        If workParagraphs Is Nothing Then Return False

        For i = 0 To workParagraphs.Count - 1

            Dim workPara As Paragraph = workParagraphs(i)
            Dim ansPara As Paragraph = ansParagraphs(i)

            '行間の行数設定が不適切な場合は不正解
            Dim workSpacingBetweenLines As SpacingBetweenLines = workPara.ParagraphProperties?.SpacingBetweenLines
            Dim ansSpacingBetweenLines As SpacingBetweenLines = ansPara.ParagraphProperties?.SpacingBetweenLines

            ' Fails when only one side sets spacing. When neither side does, only the spacing
            ' comparison is skipped; the indent check below still runs.
            If (workSpacingBetweenLines Is Nothing) Xor (ansSpacingBetweenLines Is Nothing) = True Then
                Return False
            ElseIf workSpacingBetweenLines IsNot Nothing Then
                If IsSameVal_OpenXmlSimpleType(Of StringValue)(workSpacingBetweenLines.Line, ansSpacingBetweenLines.Line, Nothing) = False Then
                    Return False
                End If
                If IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LineSpacingRuleValues))(workSpacingBetweenLines.LineRule, ansSpacingBetweenLines.LineRule, Nothing) = False Then
                    Return False
                End If
            End If

            'インデントが不適切な場合は不正解
            Dim workIndentation As Indentation = workPara.ParagraphProperties?.Indentation
            Dim ansIndentation As Indentation = ansPara.ParagraphProperties?.Indentation

            If (workIndentation Is Nothing) Xor (ansIndentation Is Nothing) = True Then
                Return False
            ElseIf workIndentation Is Nothing AndAlso ansIndentation Is Nothing Then
                ' Indentation is the last check, so skipping here only moves to the next pair.
                Continue For
            Else
                If IsSameVal_OpenXmlSimpleType(Of StringValue)(workIndentation.Left, ansIndentation.Left, Nothing) = False Then
                    Return False
                End If
            End If

        Next

        'すべての確認項目にチェックが通った
        'Verifierの戻り値として True を返却
        Return True

    End Function

    Private Function GetTargetParagraphList(ByVal document As WordprocessingDocument, ByVal beforeText As String, ByVal afterText As String) As IEnumerable(Of Paragraph)

        Dim firstParagraph As Paragraph = document.GetParagraph(beforeText, True, True, True)
        If firstParagraph Is Nothing Then
            Return Nothing
        End If
        ' Subtracting one takes in the paragraph just before the opening one; if the opening
        ' paragraph is at index 10 and the closing one at 15, the range becomes 9 through 16,
        ' eight paragraphs.
        Dim firstParagraphIndex As Integer = (document.GetParagraphs().IndexOf(firstParagraph) - 1)

        Dim lastParagraph As Paragraph = document.GetParagraph(afterText, True, True, True)
        If lastParagraph Is Nothing Then
            Return Nothing
        End If
        Dim lastParagraphIndex As Integer = (document.GetParagraphs().IndexOf(lastParagraph) + 1)

        ' Each candidate's position is found again with IndexOf, so the filter compares positions,
        ' not text; the query is lazy and runs each time it is enumerated.
        Return document.GetParagraphs().Where(Function(t) firstParagraphIndex <= document.GetParagraphs().IndexOf(t) AndAlso document.GetParagraphs().IndexOf(t) <= lastParagraphIndex)

    End Function

End Class
