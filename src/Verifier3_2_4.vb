' Checks that the picture named by FileName in the work document has a glow matching the answer's.
' It finds the picture's non-visual properties by name in both bodies, walks up to the enclosing
' Drawing, and takes the first effect list inside it. It then compares the first Glow's radius,
' its scheme color value, and that scheme color's saturation-modulation and alpha children. A
' missing work element or any mismatch returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Pictures are located by exact, case-sensitive equality between this name and the Name
    ''' attribute of their non-visual properties; only the first match in each body is used.
    ''' </summary>
    Const FileName As String = "じょうろ.png"
    '''<inheritdoc/>
    Protected Overrides Function VerifyInner() As Boolean

        '検証の実装
        '次の条件を満たしていれば正解とする。
        '(1)光彩：ゴールド、黄、18ptサイズ
        '(2)その他の設定はスキップ

        '対象の図の非表示プロパティを取得
        Dim pr As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties = WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties).Where(Function(nvpr) FileName.Equals(nvpr.Name)).FirstOrDefault()

        'nullチェック
        If pr Is Nothing Then
            Return False
        End If

        Dim prAns As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties = AnswerDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties).Where(Function(nvpr) FileName.Equals(nvpr.Name)).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(pr.Name, prAns.Name, Nothing) Then
            Return False
        End If

        ' Ancestors walks upward from the properties, so only the Drawing that contains this
        ' picture is inspected.
        Dim drawing As Drawing = pr.Ancestors(Of Drawing).FirstOrDefault()

        'nullチェック
        If drawing Is Nothing Then
            Return False
        End If

        Dim drawingAns As Drawing = prAns.Ancestors(Of Drawing).FirstOrDefault()

        'グロー
        Dim pathEffectList As DocumentFormat.OpenXml.Drawing.EffectList = drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList)().FirstOrDefault()

        'nullチェック
        If pathEffectList Is Nothing Then
            Return False
        End If

        Dim pathEffectListAns As DocumentFormat.OpenXml.Drawing.EffectList = drawingAns.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList)().FirstOrDefault()


        '光彩
        Dim pathGlow As DocumentFormat.OpenXml.Drawing.Glow =
            pathEffectList.Elements(Of DocumentFormat.OpenXml.Drawing.Glow)() _
            .FirstOrDefault()

        If pathGlow Is Nothing Then
            Return False
        End If

        Dim pathGlowAns As DocumentFormat.OpenXml.Drawing.Glow =
            pathEffectListAns.Elements(Of DocumentFormat.OpenXml.Drawing.Glow)() _
            .FirstOrDefault()

        ' Radius is in EMUs, so an 18 pt glow is 18 × 12700 = 228600; it is checked against the
        ' answer's value rather than a constant.
        If Not IsSameVal_OpenXmlSimpleType(pathGlow.Radius, pathGlowAns.Radius, Nothing) Then
            Return False
        End If

        ' Only a scheme-color glow is compared here; if the work glow has no SchemeColor, Nothing
        ' is passed to the helper.
        If Not IsSameVal_OpenXmlSimpleType(pathGlow.SchemeColor?.Val, pathGlowAns.SchemeColor.Val, Nothing) Then
            Return False
        End If

        ' Saturation modulation and alpha are each taken as the first element of their kind under
        ' the scheme color; other color transforms are not compared.
        If Not IsSameVal_OpenXmlLeafElement(pathGlow.SchemeColor.Elements(Of DocumentFormat.OpenXml.Drawing.SaturationModulation).FirstOrDefault(), pathGlowAns.SchemeColor.Elements(Of DocumentFormat.OpenXml.Drawing.SaturationModulation).FirstOrDefault()) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlLeafElement(pathGlow.SchemeColor.Elements(Of DocumentFormat.OpenXml.Drawing.Alpha).FirstOrDefault(), pathGlowAns.SchemeColor.Elements(Of DocumentFormat.OpenXml.Drawing.Alpha).FirstOrDefault()) Then
            Return False
        End If

        Return True

    End Function

End Class
