' Checks the work document's top-level body paragraphs: none may still contain 古都, and the number
' containing 京都 must equal the answer's count, e.g. 3 against 3. Paragraphs inside tables are not
' counted, since Elements reads only direct children.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

'4.7.3	ドキュメントを検索する
Public Class Verifier4_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        '「世界三大ミステリー」の文章中に「古都」という文字列がない
        If WorkDocument.Body.Elements(Of Paragraph)() _
                        .Count(Function(p) p.InnerText.Contains("古都")) > 0 Then
            Return False
        End If

        '「京都」という文字列を含む段落の数が解答と同じ
        If WorkDocument.Body.Elements(Of Paragraph)() _
                        .Count(Function(p) p.InnerText.Contains("京都")).Equals(
              AnswerDocument.Body.Elements(Of Paragraph)() _
                        .Count(Function(p) p.InnerText.Contains("京都"))) = False Then
            Return False
        End If

        Return True
    End Function

End Class
