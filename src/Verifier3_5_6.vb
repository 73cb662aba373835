' Compares the indentation and line spacing of a range of paragraphs in the work document with the
' same range in the answer document. GetParagraphs collects each range from the paragraph matching
' a fixed opening text through the one matching a fixed closing text. The counts must agree, and
' then paragraphs are paired by position. Each pair is compared on left, right and first-line
' indentation, in both absolute and character units, and on line spacing value and rule. Turning
' on IsNeedMistakeCheckAtReal adds VerifyInnerMistake, which fails when a listed heading text
' carries its own indentation element.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Texts that GetCandidacyParagraphs expects to meet in this order, matched against a
    ''' paragraph's whole inner text.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As List(Of String) =
       New List(Of String) From {
                                 "手編みセーターの作り方"
                               }

    ''' <summary>
    ''' Headings that must not carry their own indentation; VerifyInnerMistake fails on the first
    ''' one found with an ind element.
    ''' </summary>
    Private Shared ReadOnly MistakeTexts As List(Of String) =
      New List(Of String) From {
                                "□準備するもの", "手編みセーターの作り方"
                               }


    ' 誤答チェックをする。
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property


    Protected Overrides Function VerifyInner() As Boolean

        ' Both documents use the same bounds, so index i in either list refers to the matching
        ' paragraph.
        Dim WorkParagraphs = GetParagraphs(WorkDocument, "秋の中央渓谷は", "皆さまのお申し込みをお待ちしています。")
        Dim AnswerParagraphs = GetParagraphs(AnswerDocument, "秋の中央渓谷は", "皆さまのお申し込みをお待ちしています。")

        ' A Nothing work list means a bounding text was not found, which fails before any pairwise
        ' comparison.
        If WorkParagraphs Is Nothing OrElse WorkParagraphs.Count <> AnswerParagraphs.Count Then
            ' 数が異なっていたらOUT
            Return False
        End If

        For i As Integer = 0 To AnswerParagraphs.Count - 1
            Dim workParagraph As Paragraph = WorkParagraphs(i)
            Dim answerParagraph As Paragraph = AnswerParagraphs(i)

            Dim workPPr As ParagraphProperties = workParagraph.ParagraphProperties
            If workPPr Is Nothing Then
                Return False
            End If

            Dim answerPPr As ParagraphProperties = answerParagraph.ParagraphProperties


            Dim workIndentation As Indentation = workPPr.Indentation
            ' A work paragraph without its own ind element fails before any values are compared.
            If workIndentation Is Nothing Then
                Return False
            End If

            Dim answerIndentation As Indentation = answerPPr.Indentation
            ' Each indentation attribute is compared on its own, and the first mismatch ends the
            ' whole check.
            If Not IsSameVal_OpenXmlSimpleType(workIndentation.Left, answerIndentation.Left, Nothing) Then
                Return False
            End If


            If Not IsSameVal_OpenXmlSimpleType(workIndentation.LeftChars, answerIndentation.LeftChars, Nothing) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(workIndentation.Right, answerIndentation.Right, Nothing) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(workIndentation.RightChars, answerIndentation.RightChars, Nothing) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(workIndentation.FirstLineChars, answerIndentation.FirstLineChars, Nothing) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(workIndentation.FirstLine, answerIndentation.FirstLine, Nothing) Then
                Return False
            End If

            If Not IsSameSpacingBetween(workPPr, answerPPr) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Texts that are not found, or that are found without pPr or ind, are skipped. If "□準備するもの"
    ''' has an ind element, the result is False whatever the second text holds; True means no listed
    ''' heading is indented.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        For Each mistakeText In MistakeTexts
            Dim paragraph As Paragraph = WorkDocument.GetParagraph(mistakeText, False, False, True)
            If paragraph Is Nothing Then
                Continue For
            End If

            Dim pPr As ParagraphProperties = paragraph.ParagraphProperties
            If pPr Is Nothing Then
                Continue For
            End If

            Dim indent As Indentation = pPr.Indentation
            If indent Is Nothing Then
                Continue For
            End If

            ' ① インデントの設定のチェック
            Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Walks the paragraphs once, advancing through TargetTexts in order, and collects the sibling
    ''' element right after each match. The exit at i equal to the count keeps TargetTexts(i) from
    ''' being read past its end. With no match, the count check returns Nothing.
    ''' </summary>
    Private Function GetCandidacyParagraphs(document As WordprocessingDocument) As List(Of Paragraph)
        Dim paragraphs = document.GetParagraphs()
        Dim i = 0

        Dim pList = New List(Of Paragraph)()

        For Each paragraph In paragraphs
            If TargetTexts(i).Equals(paragraph.InnerText) Then
                i = i + 1
                pList.Add(paragraph.ElementsAfter.First())
            End If

            If i = TargetTexts.Count() Then
                ' 全てみたら抜ける
                Exit For
            End If
        Next

        If pList.Count <> TargetTexts.Count() Then
            Return Nothing
        End If

        Return pList

    End Function

    ''' <summary>
    ''' 2つの文字列の間にある段落を取得する。
    ''' </summary>
    ''' <param name="document">取得対象のドキュメント</param>
    ''' <param name="StartText">開始文字</param>
    ''' <param name="EndText">終了文字</param>
    ''' <returns>段落リスト</returns>
    Private Function GetParagraphs(document As WordprocessingDocument,
                                   StartText As String, EndText As String) As List(Of Paragraph)

        Dim paragraphs As New List(Of Paragraph)

        Dim StartParagraph = document.GetParagraph(StartText, True, False, True)
        If StartParagraph Is Nothing Then
            Return Nothing
        End If

        Dim EndParagraph = document.GetParagraph(EndText, True, False, True)
        If EndParagraph Is Nothing Then
            Return Nothing
        End If

        Dim docParagraphs = document.GetParagraphs()
        Dim StartParagraphIndex = docParagraphs.IndexOf(StartParagraph)
        ' Positions come from the full paragraph list, and both bounds are included, so a start at
        ' 4 and an end at 9 gives six paragraphs.
        Dim EndParagraphIndex = docParagraphs.IndexOf(EndParagraph)

        For i As Integer = StartParagraphIndex To EndParagraphIndex
            paragraphs.Add(docParagraphs(i))
        Next

        Return paragraphs

    End Function

    ''' <summary>
    ''' The work paragraph must carry a spacing element. Line value and line rule are then compared,
    ''' so a value of 360 against 240 under the same rule fails.
    ''' </summary>
    Private Function IsSameSpacingBetween(workPPr As ParagraphProperties,
                                         answerPPr As ParagraphProperties) As Boolean

        If workPPr Is Nothing Then
            Return False
        End If

        If workPPr.SpacingBetweenLines Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.Line, answerPPr.SpacingBetweenLines.Line) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.LineRule, answerPPr.SpacingBetweenLines.LineRule) Then
            Return False
        End If

        Return True

    End Function

End Class
