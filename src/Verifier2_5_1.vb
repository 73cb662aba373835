' Checks that three list paragraphs in the work document use the same numbering level definition
' as in the answer document. VerifyInner finds each paragraph by its text in both documents, in
' the order of TargetParagraphTextList, and pairs them by position. For each pair, GetLevel
' follows the paragraph's numbering reference to its level definition. IsSameParagraphLevel then
' compares the level text, start value and indentation. Any missing paragraph or any difference
' fails the check.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_1
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Shared across instances and filled on the first read of the property, so the three texts are
    ''' built once and then reused.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("踏み切りは前向きか、後ろ向きか")
                _targetParagraphTextList.Add("エッジで踏み切るか、トゥで突いて飛ぶか")
                _targetParagraphTextList.Add("左右どちらの足か、またエッジを使って踏み切るか")
            End If

            Return _targetParagraphTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        ' A Nothing list means at least one text was not found in that document.
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        If workParagraphList Is Nothing OrElse answerParagraphList Is Nothing Then
            Return False
        End If

        If workParagraphList.Count <> answerParagraphList.Count Then
            Return False
        End If

        For paraIdx As Integer = 0 To workParagraphList.Count - 1
            Dim workParagraph As Paragraph = workParagraphList(paraIdx)
            Dim answerParagraph As Paragraph = answerParagraphList(paraIdx)

            If Not IsSameParagraphLevel(workParagraph, answerParagraph) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function IsSameParagraphLevel(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        Dim workLevel As Level = GetLevel(WorkDocument, workParagraph)
        Dim answerLevel As Level = GetLevel(AnswerDocument, answerParagraph)

        ' A paragraph that is unnumbered in one document but numbered in the other fails, while
        ' one that is unnumbered in both counts as a match.
        If ((workLevel Is Nothing) Xor (answerLevel Is Nothing)) Then
            Return False
        End If

        If ((workLevel Is Nothing) AndAlso (answerLevel Is Nothing)) Then
            Return True
        End If

        If Not IsSameVal_OpenXmlLeafElement(Of LevelText)(workLevel.LevelText, answerLevel.LevelText) Then
            Return False
        End If

        ' Start values must be both present or both absent, and when both are present their Val
        ' must match.
        If Not ((workLevel.StartNumberingValue Is Nothing) Xor (answerLevel.StartNumberingValue Is Nothing)) Then
            If Not workLevel.StartNumberingValue Is Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int32Value)(workLevel.StartNumberingValue.Val, answerLevel.StartNumberingValue.Val) Then
                    Return False
                End If
            End If
        Else
            Return False
        End If

        ' The level's pPr, modeled as PreviousParagraphProperties, holds the indentation that the
        ' list level applies to its paragraphs.
        Dim workPreviousParagraphProperties As PreviousParagraphProperties = workLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
        Dim workIndentation As Indentation = workPreviousParagraphProperties.Indentation
        Dim answerPreviousParagraphProperties As PreviousParagraphProperties = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
        Dim answerIndentation As Indentation = answerPreviousParagraphProperties.Indentation

        ' A level without indentation in the work document fails; otherwise Left, Right and
        ' Hanging are compared pairwise with the answer.
        If workIndentation Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(workIndentation.Left, answerIndentation.Left) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(workIndentation.Right, answerIndentation.Right) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(workIndentation.Hanging, answerIndentation.Hanging) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the paragraphs in the same order as textList, or Nothing as soon as one text has no
    ''' paragraph, so callers never receive a partial list.
    ''' </summary>
    Private Function GetTargetParagraphList(document As WordprocessingDocument, textList As List(Of String), isLike As Boolean) As List(Of Paragraph)
        Dim ret = New List(Of Paragraph)

        For Each targetParagraphText As String In textList
            Dim foundParagraph As Paragraph = document.GetParagraph(targetParagraphText, isLike, False, True)

            If foundParagraph Is Nothing Then
                Return Nothing
            End If
            ret.Add(foundParagraph)
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Resolves a paragraph's list level through the Open XML chain: the numId in numPr selects a
    ''' NumberingInstance, its AbstractNumId selects an AbstractNum, and ilvl selects the Level by
    ''' LevelIndex. For example, numId 3 whose instance points to abstract 1, with ilvl 2, yields
    ''' the Level with index 2 of abstract 1. Any broken link returns Nothing.
    ''' </summary>
    Private Function GetLevel(document As WordprocessingDocument, targetParagraph As Paragraph) As Level
        If targetParagraph Is Nothing Then
            Return Nothing
        End If

        If targetParagraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If

        Dim numberingProps As NumberingProperties = targetParagraph.ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        If numberingProps Is Nothing Then
            Return Nothing
        End If

        Dim numberingRoot As Numbering = document.NumberingDefinitionsPart.RootElement
        Dim numberingInst As NumberingInstance = numberingRoot.Elements(Of NumberingInstance).FirstOrDefault(Function(ni) IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int32Value)(ni.NumberID, numberingProps.NumberingId.Val))
        If numberingInst Is Nothing Then
            Return Nothing
        End If

        Dim abstractNumIdElement As AbstractNumId = numberingInst.AbstractNumId
        If abstractNumIdElement Is Nothing Then
            Return Nothing
        End If

        Dim abstractNumElement As AbstractNum = numberingRoot.Elements(Of AbstractNum).FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int32Value)(an.AbstractNumberId, abstractNumIdElement.Val))
        If abstractNumElement Is Nothing Then
            Return Nothing
        End If

        Dim levelReference As NumberingLevelReference = numberingProps.NumberingLevelReference
        If levelReference Is Nothing Then
            Return Nothing
        End If

        Return abstractNumElement.Elements(Of Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int32Value)(l.LevelIndex, numberingProps.NumberingLevelReference.Val))
    End Function
End Class
