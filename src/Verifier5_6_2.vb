' Requires every paragraph of the work document to carry paragraph mark run properties. Every run
' directly under a paragraph must name TargetFont for the ASCII, East Asian and high-ANSI font
' slots. The answer document is not used, and the first paragraph or run that fails returns False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetFileName As String = "学校文書の原稿.txt"

    Private Const TargetFont As String = "HG丸ｺﾞｼｯｸM-PRO"

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目：   学校文書の作成 ---
        '' (1-1) フォントが設定されていることを確認する.

        ''受験者が作成した文書中のすべての段落を取得.
        Dim targetParas = Me.WorkDocument.GetParagraphs

        For Each targetPara As Paragraph In targetParas
            ' Font の検証対象である段落の段落記号を検証.

            'まずは段落記号にフォント設定されていることを確認.
            If targetPara.ParagraphProperties Is Nothing Then
                Return False
            End If
            ' The mark properties only have to exist; their font is not compared.
            If targetPara.ParagraphProperties.ParagraphMarkRunProperties Is Nothing Then
                Return False
            End If

            ' 当該段落中のすべてのRunを取得.
            Dim runs = targetPara.Elements(Of Run)()
            For Each targetRun As Run In runs
                If targetRun.RunProperties?.RunFonts Is Nothing Then
                    Return False    '検証対象RunにFontの設定があること.
                End If

                ' Each slot is compared by exact string equality, so a run missing any one slot
                ' fails.
                If targetRun.RunProperties.RunFonts.Ascii Is Nothing OrElse Not targetRun.RunProperties.RunFonts.Ascii.Value.Equals(Verifier5_6_2.TargetFont) Then
                    Return False
                End If

                If targetRun.RunProperties.RunFonts.EastAsia Is Nothing OrElse Not targetRun.RunProperties.RunFonts.EastAsia.Value.Equals(Verifier5_6_2.TargetFont) Then
                    Return False
                End If

                If targetRun.RunProperties.RunFonts.HighAnsi Is Nothing OrElse Not targetRun.RunProperties.RunFonts.HighAnsi.Value.Equals(Verifier5_6_2.TargetFont) Then
                    Return False
                End If
            Next

        Next
        Return True
    End Function
End Class
