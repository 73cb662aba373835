' Checks that the paragraphs found by five fixed texts carry list numbering that matches the
' answer document. VerifyInner collects those paragraphs in both documents through
' GetTargetParagraphList and pairs them by position. It fails any work paragraph whose numbering
' id equals that of one of the paragraphs found by the six "before" texts. For each pair, GetLevel
' follows the paragraph's numbering reference into the numbering part to find its level
' definition. The two levels' number format, level text and left, right and hanging indentation
' must then match. Both text lists are shared fields built lazily on first use.
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shared by every instance: filled on the first property access, then reused and never
    ''' cleared.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private Shared _beforeParagraphTextList As List(Of String)

    Private ReadOnly Property TargetParagraphTextList() As List(Of String)
        Get
            ' The insertion order matters because VerifyInner pairs work and answer paragraphs by
            ' index, and both lists are searched in this same order.
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("ほつれ止め")
                _targetParagraphTextList.Add("棒針キャップ")
                _targetParagraphTextList.Add("段数リング")
                _targetParagraphTextList.Add("段数マーカー")
                _targetParagraphTextList.Add("目数段数カウンター")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

    Private ReadOnly Property BeforeParagraphTextList() As List(Of String)
        Get
            ' These texts find the paragraphs whose numbering ids the target paragraphs must not
            ' reuse.
            If _beforeParagraphTextList Is Nothing Then
                _beforeParagraphTextList = New List(Of String)
                _beforeParagraphTextList.Add("12～14玉（1玉40g巻の場合）")
                _beforeParagraphTextList.Add("9号2本、12号2本")
                _beforeParagraphTextList.Add("10号／0号（作り目や肩はぎなどに使用）")
                _beforeParagraphTextList.Add("輪針" & vbTab & "9号（40cm）（えりのゴム編みに使用）")
                _beforeParagraphTextList.Add("とじ針、まち針")
                _beforeParagraphTextList.Add("はさみ、メジャー")
            End If
            Return _beforeParagraphTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        ' Texts that are not found are skipped, so each list holds only found paragraphs, in
        ' search-text order; for example, one missing text in the work document leaves four
        ' entries.
        Dim targetParagraphs As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        Dim answerParagraphs As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        ' Pairing is by index, so a text found in only one document would misalign every later
        ' pair; unequal counts fail at once.
        If targetParagraphs.Count <> answerParagraphs.Count Then
            Return False
        End If

        ' Collected once outside the loop because the same set is checked against every target
        ' paragraph.
        Dim beforeParagraphs As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, BeforeParagraphTextList, True)
        For i As Integer = 0 To targetParagraphs.Count - 1
            Dim targetParagraph As Paragraph = targetParagraphs(i)
            Dim answerParagraph As Paragraph = answerParagraphs(i)

            For Each beforeParagraph As Paragraph In beforeParagraphs

                '番号付けを開始するリストが不適切な場合に不正解
                Dim targetNumberingProp As NumberingProperties =
                    targetParagraph.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()
                Dim beforeNumberingProp As NumberingProperties =
                    beforeParagraph.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()
                ' An equal numId means the target paragraph continues the earlier list instead of
                ' starting its own numbering, so the check fails.
                If IsSameVal_OpenXmlSimpleType(Of Int32Value)(targetNumberingProp?.NumberingId?.Val, beforeNumberingProp?.NumberingId?.Val, Nothing) = True Then
                    Return False
                End If
            Next

            ' GetLevel returns Nothing when any link from the paragraph to its level definition is
            ' missing, which counts as no numbering format.
            Dim targetLevel As Level = GetLevel(WorkDocument, targetParagraph)
            Dim answerLevel As Level = GetLevel(AnswerDocument, answerParagraph)

            '番号書式が設定されていない場合は不正解
            If targetLevel Is Nothing Then
                Return False
            End If

            ' The format and the level text together decide the number shown in front of each
            ' item, so both must match the answer.
            If IsSameVal_OpenXmlLeafElement(Of NumberingFormat)(targetLevel.NumberingFormat, answerLevel.NumberingFormat) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlLeafElement(Of LevelText)(targetLevel.LevelText, answerLevel.LevelText) = False Then
                Return False
            End If

            ' Indentation is read from the paragraph properties inside the level definition, not
            ' from the paragraph itself, so direct paragraph indentation is not examined.
            Dim targetIndentation As Indentation = targetLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault().Indentation
            Dim answerIndentation As Indentation = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault().Indentation

            'インデントが設定されていない場合は不正解
            If targetIndentation Is Nothing Then
                Return False
            End If

            ' The values are compared as attribute strings, so they must match textually.
            If IsSameVal_OpenXmlSimpleType(Of StringValue)(targetIndentation.Left, answerIndentation.Left, Nothing) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlSimpleType(Of StringValue)(targetIndentation.Right, answerIndentation.Right, Nothing) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlSimpleType(Of StringValue)(targetIndentation.Hanging, answerIndentation.Hanging, Nothing) = False Then
                Return False
            End If

        Next

        'すべての確認項目にチェックが通った
        'Verifierの戻り値として True を返却
        Return True

    End Function

    ''' <summary>
    ''' Returns one paragraph per text that GetParagraph finds, in textList order; an empty textList
    ''' or no matches yields an empty list, not Nothing.
    ''' </summary>
    Private Function GetTargetParagraphList(ByVal document As WordprocessingDocument, ByVal textList As List(Of String), ByVal isLike As Boolean) As List(Of Paragraph)
        Dim result As List(Of Paragraph) = New List(Of Paragraph)
        For Each text As String In textList
            Dim targetParagraph As Paragraph = document.GetParagraph(text, isLike, False, True)
            If targetParagraph Is Nothing Then
                Continue For
            End If
            result.Add(targetParagraph)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 指定の段落に設定されている番号書式を取得します。
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLevel(ByVal document As WordprocessingDocument, ByVal paragraph As Paragraph) As Level
        ' Each step returns Nothing as soon as a link in the chain is absent, so callers get
        ' either a Level or Nothing and no partial result.
        If paragraph Is Nothing Then
            Return Nothing
        End If
        If paragraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If

        '段落に設定されている NumberingProperties を取得します。
        '段落に番号書式が設定されている場合、 NumberingProperties を取得可能です。
        Dim targetNumberingProp As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        If targetNumberingProp Is Nothing Then
            Return Nothing
        End If

        '番号付きリストの定義ファイルを取得します。
        Dim numberingDefinition As Numbering = document.NumberingDefinitionsPart.RootElement

        '設定されている NumberingId 属性の値と一致する NumberingInstance を取得
        Dim targetNumberingInstance As NumberingInstance =
            numberingDefinition.Elements(Of NumberingInstance).FirstOrDefault(
                Function(ni) IsSameVal_OpenXmlSimpleType(Of Int32Value)(ni.NumberID, targetNumberingProp.NumberingId.Val, Nothing)
            )
        If targetNumberingInstance Is Nothing Then
            Return Nothing
        End If

        '念のため AbstractNumId 要素の存在を確認
        Dim targetAbstractNumId As AbstractNumId = targetNumberingInstance.AbstractNumId
        If targetAbstractNumId Is Nothing Then
            Return Nothing
        End If

        '設定されている値と一致する AbstractNum を取得
        '取得した要素に設定されている値と一致する Level を取得
        '※NumberingId 属性の値については簡易的にチェックを行うために判定処理に含めていない
        Dim targetAbstractNum As AbstractNum = numberingDefinition.Elements(Of AbstractNum).FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(Of Int32Value)(an.AbstractNumberId, targetAbstractNumId.Val, Nothing))
        If targetAbstractNum Is Nothing Then
            Return Nothing
        End If

        '段落と連番付きリストの関連付け
        '※ 段落が連番付きリストの定義をもたない場合に returnを行うために NumberingLevelReference は null チェック以外の値チェックは行わない
        Dim targetNumberingLevelReference As NumberingLevelReference = targetNumberingProp.NumberingLevelReference
        If targetNumberingLevelReference Is Nothing Then
            Return Nothing
        End If

        ' Picks the Level whose LevelIndex equals the paragraph's ilvl; for example, ilvl 0
        ' selects the lvl with index 0. Level overrides inside the NumberingInstance are not
        ' consulted.
        Return targetAbstractNum.Elements(Of Level)().FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(Of Int32Value)(l.LevelIndex, targetNumberingProp.NumberingLevelReference.Val, Nothing))

    End Function

End Class
