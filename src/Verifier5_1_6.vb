' Checks a multilevel-list exercise in which four fixed headings in the work document must use the
' same list level settings as the matching headings in the answer document. All four work headings
' must also share one numbering instance. VerifyInner finds the paragraphs with
' GetTargetParagraphList and resolves each paragraph's list Level with GetLevel. It then compares
' number format, level text and indentation pair by pair. The text lists are built once and cached
' in shared fields.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System
Imports System.Collections.Generic
Imports System.Linq


''' <summary>
''' [5.1.6]を検証します
''' </summary>
Public Class Verifier5_1_6
Inherits AbstractWordprocessingDocumentVerifier


' TargetParagraph（※） と AfterParagraph（．）は1対1の対応をしているので
' 比較のために TargetParagraph に影響を与えないよう注意する
Private Shared _targetParagraphTextList As List(Of String)
Private Shared _afterParagraphTextList As List(Of String)

''' <summary>
''' Order matters: VerifyInner pairs work and answer paragraphs by index and later reads entries 0
''' to 3 as the four list items, so this list holds exactly four texts.
''' </summary>
Private ReadOnly Property TargetParagraphTextList As List(Of String)
Get
If _targetParagraphTextList Is Nothing Then
	_targetParagraphTextList = New List(Of String)()
	_targetParagraphTextList.Add("脂溶性ビタミン")
	_targetParagraphTextList.Add("水溶性ビタミン")
	_targetParagraphTextList.Add("ミネラル")
	_targetParagraphTextList.Add("食物繊維")
End If
Return _targetParagraphTextList
End Get
End Property

''' <summary>
''' Second cached list, whose two texts also appear in TargetParagraphTextList; it is filled the
''' same lazy way.
''' </summary>
Private ReadOnly Property AfterParagraphTextList As List(Of String)
Get
If _afterParagraphTextList Is Nothing Then
	_afterParagraphTextList = New List(Of String)()
	_afterParagraphTextList.Add("ミネラル")
	_afterParagraphTextList.Add("食物繊維")
End If
Return _afterParagraphTextList
End Get
End Property

''' <summary>
    ''' Verifierの主処理を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
' Both documents are searched with the same texts, so index i in each list refers to the same
' heading; Nothing means at least one text was not found in the work document.
Dim workTargetParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.WorkDocument, TargetParagraphTextList, False)
Dim answerTargetParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.AnswerDocument, TargetParagraphTextList, False)

' The count check guards the paired indexing in the loop below.
If workTargetParagraphList Is Nothing OrElse Not workTargetParagraphList.Count = answerTargetParagraphList.Count Then
Return False
End If

Dim workAfterParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.WorkDocument, AfterParagraphTextList, False)

For i As Integer = 0 To workTargetParagraphList.Count - 1
Dim workTargetParagraph As Paragraph = workTargetParagraphList(i)
Dim answerTargetParagraph = answerTargetParagraphList(i)

' GetLevel returns Nothing when the paragraph has no numbering or any link of its numbering chain
' cannot be resolved, which fails the check.
Dim workLevel = GetLevel(Me.WorkDocument, workTargetParagraph)
Dim answerLevel = GetLevel(Me.AnswerDocument, answerTargetParagraph)
If workLevel Is Nothing Then
	Return False
End If

' Number format and level text of the work level must match the answer level exactly.
If Not IsSameVal_OpenXmlLeafElement(Of NumberingFormat)(workLevel.NumberingFormat, answerLevel.NumberingFormat) Then
	Return False
End If

If Not IsSameVal_OpenXmlLeafElement(Of LevelText)(workLevel.LevelText, answerLevel.LevelText) Then
	Return False
End If

' Indentation comes from the first PreviousParagraphProperties inside the level definition, not
' from the paragraph's own properties.
Dim workPreviousParagraphProperties As PreviousParagraphProperties = workLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
Dim workIndentation As Indentation = workPreviousParagraphProperties.Indentation
Dim answerPreviousParagraphProperties As PreviousParagraphProperties = answerLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
Dim answerIndentation As Indentation = answerPreviousParagraphProperties.Indentation

If workIndentation Is Nothing Then
	Return False
End If

' Left, right and hanging indents are compared as string values, so each must be written
' identically in both documents.
If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workIndentation.Left, answerIndentation.Left, Nothing) Then
	Return False
End If

If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workIndentation.Right, answerIndentation.Right, Nothing) Then
	Return False
End If

If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workIndentation.Hanging, answerIndentation.Hanging, Nothing) Then
	Return False
End If
Next

' Indexes 0 to 3 exist because the list was built from the four entries of TargetParagraphTextList
' and passed the loop above.
Dim workLevel1NumberingId As NumberingId = workTargetParagraphList(0).ParagraphProperties.NumberingProperties.NumberingId
Dim workLevel2NumberingId As NumberingId = workTargetParagraphList(1).ParagraphProperties.NumberingProperties.NumberingId
Dim workLevel3NumberingId As NumberingId = workTargetParagraphList(2).ParagraphProperties.NumberingProperties.NumberingId
Dim workLevel4NumberingId As NumberingId = workTargetParagraphList(3).ParagraphProperties.NumberingProperties.NumberingId

' All four headings must reference the same numbering instance ID, so they form one list rather
' than separate lists with identical formatting; for example IDs 3,3,3,3 pass and 3,3,4,3 fail.
If Not (workLevel1NumberingId.Val.Value = workLevel2NumberingId.Val.Value And
workLevel1NumberingId.Val.Value = workLevel3NumberingId.Val.Value And
workLevel1NumberingId.Val.Value = workLevel4NumberingId.Val.Value
) Then
Return False
End If

Return True
End Function

''' <summary>
''' Looks up one paragraph per text, in list order, and returns Nothing as soon as any text is
''' missing, so callers get either a complete, order-aligned list or Nothing.
''' </summary>
Private Function GetTargetParagraphList(document As WordprocessingDocument, textList As List(Of String), isLike As Boolean) As List(Of Paragraph)
Dim paragraphList As New List(Of Paragraph)()
For Each text As String In textList
Dim paragraph As Paragraph = document.GetParagraph(text, isLike, False, True)
If paragraph Is Nothing Then Return Nothing
paragraphList.Add(paragraph)
Next
Return paragraphList
End Function

''' <summary>
''' Resolves a paragraph's list level in three hops: its numbering ID selects a NumberingInstance,
''' that instance's AbstractNumId selects an AbstractNum, and the paragraph's level reference
''' selects the Level by index. Any missing link yields Nothing.
''' </summary>
Private Function GetLevel(document As WordprocessingDocument, paragraph As Paragraph) As Level
If paragraph Is Nothing Then Return Nothing
If paragraph.ParagraphProperties Is Nothing Then Return Nothing

Dim numberingProperties As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties)().FirstOrDefault()
If numberingProperties Is Nothing Then Return Nothing

' Both lookups below search this same numbering root element.
Dim numbering As Numbering = document.NumberingDefinitionsPart.RootElement
Dim numberingInstance As NumberingInstance = numbering.Elements(Of NumberingInstance)().FirstOrDefault(
Function(ni) IsSameVal_OpenXmlSimpleType(Of Int32Value)(ni.NumberID, numberingProperties.NumberingId.Val, Nothing))
If numberingInstance Is Nothing Then Return Nothing

Dim abstractNumId As AbstractNumId = numberingInstance.AbstractNumId
If abstractNumId Is Nothing Then Return Nothing

Dim abstractNum As AbstractNum = numbering.Elements(Of AbstractNum)().FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(Of Int32Value)(an.AbstractNumberId, abstractNumId.Val, Nothing))
If abstractNum Is Nothing Then Return Nothing

Dim numberingLevelReference As NumberingLevelReference = numberingProperties.NumberingLevelReference
If numberingLevelReference Is Nothing Then Return Nothing

' For example, a level reference of 1 picks the Level whose LevelIndex is 1, which is the second
' list level.
Return abstractNum.Elements(Of Level)().FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(Of Int32Value)(l.LevelIndex, numberingProperties.NumberingLevelReference.Val, Nothing))
End Function

End Class
