Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Checks the paragraph containing targetText in the work document against the matching paragraph
''' in the answer document.
''' </summary>
Public Class Verifier5_4_5
       Inherits AbstractWordprocessingDocumentVerifier

       ' 段落から検索する「©和阿土ビジネススクール」
       Private Const targetText As String = "©和阿土ビジネススクール"


       Protected Overrides Function VerifyInner() As Boolean

           'Wordファイルの段落を取得
           Dim workParagraph = WorkDocument.GetParagraph(targetText, False, True, True)
           ' If the work document has no matching paragraph, the check fails immediately.
           If (workParagraph Is Nothing) Then
               Return False
           End If

           'モデルファイルの段落を取得
           Dim answerParagraph = AnswerDocument.GetParagraph(targetText, False, True, True)

           ' Elements only returns direct child runs, so runs inside hyperlinks or content
           ' controls are neither counted nor checked.
           Dim workRuns = workParagraph.Elements(Of Run)
           Dim answerRuns = answerParagraph.Elements(Of Run)

           ' 内包するテキストRunの数を確認
           If workRuns.Count() <> answerRuns.Count() Then
               Return False
           End If
           ' 日本語フォントの確認
           If Not workRuns(0).RunProperties.RunFonts.Ascii.Value.Equals(answerRuns(0).RunProperties.RunFonts.Ascii.Value) Then
               Return False
           End If

           ' The work's EastAsia font is compared with the answer's Ascii font, so all three work
           ' font slots must equal that one name.
           If Not workRuns(0).RunProperties.RunFonts.EastAsia.Value.Equals(answerRuns(0).RunProperties.RunFonts.Ascii.Value) Then
               Return False
           End If

           If Not workRuns(0).RunProperties.RunFonts.HighAnsi.Value.Equals(answerRuns(0).RunProperties.RunFonts.Ascii.Value) Then
               Return False
           End If

           ' This is reached only when the run count and all three first-run font slots match.
           Return True
       End Function

   End Class
