Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：文書の背景を設定する
''' ファイル名：4_2_5.vb
''' </summary>
Public Class Verifier4_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The RGB hex value is compared with ordinal String.Equals, so a background color stored as
    ''' lowercase "ffe599" would not match.
    ''' </summary>
    Private Const ColorCodeLightGold As String = "FFE599"

    ''' <summary>
    ''' Checks only the first background element of the main document part, which must have this
    ''' color, theme color Accent4 and theme tint "66"; any missing or differing attribute returns
    ''' False.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '仕様通り設定されているか(背景色、塗りつぶし効果)

        Dim documentBackground = WorkDocument.Document.MainDocumentPart.Document.Elements(Of DocumentBackground)().FirstOrDefault()
        ' A document without any background element fails at once.
        If documentBackground Is Nothing Then Return False


        '背景色が設定されていない場合NG
        If documentBackground.Color Is Nothing OrElse Not ColorCodeLightGold.Equals(documentBackground.Color.Value) Then Return False

        'テーマの色
        If documentBackground.ThemeColor Is Nothing OrElse documentBackground.ThemeColor.Value <> DocumentFormat.OpenXml.Wordprocessing.ThemeColorValues.Accent4 Then Return False

        '明るい色（アクセント 4）を設定していない場合NG
        If documentBackground.ThemeTint Is Nothing OrElse Not documentBackground.ThemeTint.Value.Equals("66") Then Return False

        ' Reached only when all three attributes matched.
        Return True
    End Function

End Class
