' Compares the table of contents that follows the "目次" paragraph in the work and answer documents.
' Both verifiers take the paragraph after that heading and collect entries with GetTocParagraphs.
' They then require equal entry counts, equal hyperlink text for each entry and equal counts of
' Bold elements inside each hyperlink. VerifyRealInner differs only at the second entry, where
' either of two fixed titles is accepted in place of the answer's text.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_7_3
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TocStartText As String = "目次"

    Protected Overrides Function VerifyInner() As Boolean
        ' The null-conditional yields Nothing when the work document lacks the heading; the answer
        ' side is dereferenced directly, so it relies on the heading being found there.
        Dim workStartParagraph = WorkDocument.GetParagraph(TocStartText, False, False, True)?.NextSibling(Of Paragraph)
        Dim answerStartParagraph = AnswerDocument.GetParagraph(TocStartText, False, False, True).NextSibling(Of Paragraph)

        If workStartParagraph Is Nothing Then
            Return False
        End If

        Dim workTocParagraphs = GetTocParagraphs(workStartParagraph)
        Dim answerTocParagraphs = GetTocParagraphs(answerStartParagraph)

        ' A missing or extra entry fails here, before any per-entry comparison, which also keeps
        ' index i valid in both lists.
        If workTocParagraphs.Count <> answerTocParagraphs.Count Then
            Return False
        End If

        For i As Integer = 0 To workTocParagraphs.Count - 1
            Dim workTocParagraph = workTocParagraphs(i)
            Dim answerTocParagraph = answerTocParagraphs(i)
            Dim workTitleText = GetText(workTocParagraph.GetFirstChild(Of Hyperlink))
            Dim answerTitleText = GetText(answerTocParagraph.GetFirstChild(Of Hyperlink))
            ' String.Equals is ordinal and case-sensitive, so titles must match character for
            ' character.
            If Not workTitleText.Equals(answerTitleText) Then
                Return False
            End If

            Dim workBolds = workTocParagraph.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()
            Dim answerBolds = answerTocParagraph.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()

            ' Only the number of Bold elements under the first hyperlink must match; their values
            ' and positions are not compared.
            If workBolds.Count <> answerBolds.Count Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' ボールド検証を追加した新しい検証
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim workStartParagraph = WorkDocument.GetParagraph(TocStartText, False, False, True)?.NextSibling(Of Paragraph)
        Dim answerStartParagraph = AnswerDocument.GetParagraph(TocStartText, False, False, True).NextSibling(Of Paragraph)

        If workStartParagraph Is Nothing Then
            Return False
        End If

        Dim workTocParagraphs = GetTocParagraphs(workStartParagraph)
        Dim answerTocParagraphs = GetTocParagraphs(answerStartParagraph)

        If workTocParagraphs.Count <> answerTocParagraphs.Count Then
            Return False
        End If

        For i As Integer = 0 To workTocParagraphs.Count - 1
            Dim workTocParagraph = workTocParagraphs(i)
            Dim answerTocParagraph = answerTocParagraphs(i)
            Dim workTitleText = GetText(workTocParagraph.GetFirstChild(Of Hyperlink))
            Dim answerTitleText = GetText(answerTocParagraph.GetFirstChild(Of Hyperlink))
            ' Index 1 is the second collected entry; for it the answer's title is not consulted,
            ' though the Bold count below is still compared.
            If i = 1 Then
                '2ページ目の目次:データのみのため、条件を緩和
                If Not (workTitleText.Equals("五味五色の効能と代表的な食べ物1") Or workTitleText.Equals("五味五色の効能と代表的な食べ物2")) Then
                    Return False
                End If

            Else
                If Not workTitleText.Equals(answerTitleText) Then
                    Return False
                End If

            End If


            Dim workBolds = workTocParagraph.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()
            Dim answerBolds = answerTocParagraph.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()

            If workBolds.Count <> answerBolds.Count Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks forward through sibling paragraphs from startParagraph, adding each one that has a
    ''' Hyperlink child and stopping at the first that has none. Example: three hyperlink paragraphs
    ''' followed by a plain paragraph gives a list of three.
    ''' </summary>
    Private Function GetTocParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim paragraphs As New List(Of Paragraph)
        Dim targetParagraph = startParagraph
        While targetParagraph.GetFirstChild(Of Hyperlink) IsNot Nothing
            paragraphs.Add(targetParagraph)
            targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        End While

        Return paragraphs
    End Function

End Class
