' Checks a text-effects exercise in which a heading paragraph in the work document must carry the
' same run formatting as the answer document's heading. VerifyInner and VerifyInnerMistake each
' locate the paragraph in both documents and pass the pair to IsSameTextEffect. IsSameTextEffect
' pairs runs by position and compares each pair with IsSameRun. IsSameRun uses
' IsSameTextOutlineEffect for text outlines. IsSameParagraphMarkRunProperties and
' IsSameProperties3D apply the same element-by-element comparison to paragraph-mark properties and
' 3-D settings.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [5.2.1]を検証します
''' </summary>
Public Class Verifier5_2_1
	Inherits AbstractWordprocessingDocumentVerifier

	''' <summary>
	''' Heading text searched by VerifyInner.
	''' </summary>
	Private Const TargetText As String = "世界遺産について"
	''' <summary>
	''' Alternative heading text searched by VerifyInnerMistake.
	''' </summary>
	Private Const TargetMistakeText As String = "世界遺産とは"

	''' <summary>
	''' Overridden to True; VerifyInnerMistake below is the matching override, checking the
	''' alternative heading text.
	''' </summary>
	Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Verifierの主処理を行います
	''' </summary>
	Protected Overrides Function VerifyInner() As Boolean
		' The answer document has to contain the heading, since only a missing work paragraph is
		' handled as a failure here.
		Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetText, False, False, True)
		Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(TargetText, False, False, True)
		If workParagraph Is Nothing Then
			Return False
		End If

		If Not IsSameTextEffect(workParagraph, answerParagraph) Then
			Return False
		End If
		Return True
	End Function

	Protected Overrides Function VerifyInnerMistake() As Boolean
		' Same flow as VerifyInner, but the second GetParagraph argument is True here instead of
		' False; Verifier5_1_6 names that argument isLike.
		Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetMistakeText, True, False, True)
		Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(TargetMistakeText, True, False, True)
		If workParagraph Is Nothing Then
			Return False
		End If

		If Not IsSameTextEffect(workParagraph, answerParagraph) Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' The run counts must match first, so a paragraph split into a different number of runs fails
	''' even if its text reads the same. Run i of the work paragraph is then checked against run i
	''' of the answer. Descendants also reaches runs nested inside other elements, such as
	''' hyperlinks.
	''' </summary>
	Private Function IsSameTextEffect(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
		Dim workAllRuns As IEnumerable(Of Run) = workParagraph.Descendants(Of Run)()
		Dim answerAllRuns As IEnumerable(Of Run) = answerParagraph.Descendants(Of Run)()

		If Not workAllRuns.Count = answerAllRuns.Count Then
			Return False
		End If

		' 各ラン単位で検証
		For i As Integer = 0 To answerAllRuns.Count - 1
			If Not IsSameRun(workAllRuns(i), answerAllRuns(i)) Then
				Return False
			End If
		Next

		Return True
	End Function


	''' <summary>
	''' Compares bold, color, font size, complex-script size, text outline and 3-D settings of two
	''' paragraph-mark property sets. For each element, the Xor check fails when exactly one side
	''' has it, and the values are compared after that.
	''' </summary>
	Private Function IsSameParagraphMarkRunProperties(workParagraphMarkRunProperties As ParagraphMarkRunProperties, answerParagraphMarkRunProperties As ParagraphMarkRunProperties) As Boolean
		' 「太字」確認
		Dim workBold As Bold = workParagraphMarkRunProperties.Elements(Of Bold)().FirstOrDefault()
		Dim answerBold As Bold = answerParagraphMarkRunProperties.Elements(Of Bold)().FirstOrDefault()
		If workBold Is Nothing Xor answerBold Is Nothing Then
			Return False
		End If
		If Not IsSameVal_OpenXmlSimpleType(Of OnOffValue)(workBold.Val, answerBold.Val, Nothing) Then
			Return False
		End If

		' フォントの色確認
		Dim workColor As Color = workParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
		Dim answerColor As Color = answerParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
		If workColor Is Nothing Xor answerColor Is Nothing Then
			Return False
		End If
		' Color must match both as a theme color and as the explicit Val string.
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then
			Return False
		End If
		If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workColor.Val, answerColor.Val, Nothing) Then
			Return False
		End If

		' サイズの確認
		Dim workFontSize As FontSize = workParagraphMarkRunProperties.Elements(Of FontSize)().FirstOrDefault()
		Dim answerFontSize As FontSize = answerParagraphMarkRunProperties.Elements(Of FontSize)().FirstOrDefault()
		If workFontSize Is Nothing Xor answerFontSize Is Nothing Then
			Return False
		End If
		If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workFontSize.Val, answerFontSize.Val, Nothing) Then
			Return False
		End If

		' サイズ(複合)確認
		Dim workFontSizeComplex As FontSizeComplexScript = workParagraphMarkRunProperties.Elements(Of FontSizeComplexScript)().FirstOrDefault()
		Dim answerFontSizeComplex As FontSizeComplexScript = answerParagraphMarkRunProperties.Elements(Of FontSizeComplexScript)().FirstOrDefault()
		If workFontSizeComplex Is Nothing Xor answerFontSizeComplex Is Nothing Then
			Return False
		End If
		If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workFontSizeComplex.Val, answerFontSizeComplex.Val, Nothing) Then
			Return False
		End If

		' 文字の効果：
		' --文字の網掛け  開始色　で確認
		Dim workTextOutlineEffect As Office2010.Word.TextOutlineEffect = workParagraphMarkRunProperties.Elements(Of Office2010.Word.TextOutlineEffect)().FirstOrDefault()
		Dim answerTextOutlineEffect As Office2010.Word.TextOutlineEffect = answerParagraphMarkRunProperties.Elements(Of Office2010.Word.TextOutlineEffect)().FirstOrDefault()
		If workTextOutlineEffect Is Nothing Xor answerTextOutlineEffect Is Nothing Then
			Return False
		End If
		' The outline is compared in detail by the same helper IsSameRun uses.
		If Not IsSameTextOutlineEffect(workTextOutlineEffect, answerTextOutlineEffect) Then
			Return False
		End If

		' --3-D設定：
		' --面取り
		Dim workProperties3D As Office2010.Word.Properties3D = workParagraphMarkRunProperties.Elements(Of Office2010.Word.Properties3D)().FirstOrDefault()
		Dim answerProperties3D As Office2010.Word.Properties3D = answerParagraphMarkRunProperties.Elements(Of Office2010.Word.Properties3D)().FirstOrDefault()
		If workProperties3D Is Nothing Xor answerProperties3D Is Nothing Then
			Return False
		End If
		' 3-D settings are compared in detail by IsSameProperties3D.
		If Not IsSameProperties3D(workProperties3D, answerProperties3D) Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Decides in stages. No properties on either run, or no RunFonts on either, counts as a match
	''' at once. Otherwise the font hint must match, some properties must be absent from the work
	''' run, and the rest must equal the answer run's values.
	''' </summary>
	Private Function IsSameRun(workRun As Run, answerRun As Run) As Boolean
		Dim workRunProperties As RunProperties = workRun.Elements(Of RunProperties)().FirstOrDefault()
		Dim answerRunProperties As RunProperties = answerRun.Elements(Of RunProperties)().FirstOrDefault()
		If workRunProperties Is Nothing Xor answerRunProperties Is Nothing Then
			Return False
		End If

		' 初期状態: runProperties == Nothing で続行
		If workRunProperties Is Nothing AndAlso answerRunProperties Is Nothing Then
			Return True
		End If

		' この段落に文字書式無し(既定の段落フォント設定) runProperties.runFonts == Nothing で続行
		If workRunProperties.RunFonts Is Nothing AndAlso answerRunProperties.RunFonts Is Nothing Then
			Return True
		End If

		' 複合文字の判定
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of FontTypeHintValues))(workRunProperties.RunFonts?.Hint, answerRunProperties.RunFonts?.Hint, Nothing) Then
			Return False
		End If

		' 文字列確認
		' 太字、フォントの色、サイズ、サイズ(複合)、文字の効果：文字の網掛け  開始色、3-D設定：面取りは製作時に設定していないFormat値のため
		' 確認対象値がNO設定：優先されるべき DocxUtil.GetFormatProps(run).getXXX() の返り値は Nothing
		If workRunProperties.Bold IsNot Nothing Then
			Return False
		End If

		If workRunProperties.Color IsNot Nothing Then
			Return False
		End If

		Dim workFontSize As FontSize = workRunProperties.FontSize
		Dim answerFontSize As FontSize = answerRunProperties.FontSize
		' Missing on exactly one side fails, missing on both passes, and present on both requires
		' equal Val strings. For example, work "28" and answer "28" pass, while work "28" against
		' no size fails. The same pattern applies to the complex-script size and outline below.
		If workFontSize Is Nothing Xor answerFontSize Is Nothing Then
			Return False
		End If

		If workFontSize IsNot Nothing AndAlso answerFontSize IsNot Nothing Then
			If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workFontSize.Val, answerFontSize.Val, Nothing) Then
				Return False
			End If
		End If

		Dim workFontSizeComplex As FontSizeComplexScript = workRunProperties.FontSizeComplexScript
		Dim answerFontSizeComplex As FontSizeComplexScript = answerRunProperties.FontSizeComplexScript
		If workFontSizeComplex Is Nothing Xor answerFontSizeComplex Is Nothing Then
			Return False
		End If

		If workFontSizeComplex IsNot Nothing AndAlso answerFontSizeComplex IsNot Nothing Then
			If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workFontSizeComplex.Val, answerFontSizeComplex.Val, Nothing) Then
				Return False
			End If
		End If

		' When both runs have a text outline, IsSameTextOutlineEffect compares it in full.
		Dim workTextOutlineEffect As Office2010.Word.TextOutlineEffect = workRunProperties.TextOutlineEffect
		Dim answerTextOutlineEffect As Office2010.Word.TextOutlineEffect = answerRunProperties.TextOutlineEffect
		If workTextOutlineEffect Is Nothing Xor answerTextOutlineEffect Is Nothing Then
			Return False
		End If

		If workTextOutlineEffect IsNot Nothing AndAlso answerTextOutlineEffect IsNot Nothing Then
			If Not IsSameTextOutlineEffect(workTextOutlineEffect, answerTextOutlineEffect) Then
				Return False
			End If
		End If

		If workRunProperties.Properties3D IsNot Nothing Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Compares the outline attributes (alignment, cap type, compound type and width) first. Then
	''' no-fill and round-join markers must be present on both sides or on neither, and the preset
	''' dash style must match by value.
	''' </summary>
	Private Function IsSameTextOutlineEffect(workTextOutline As Office2010.Word.TextOutlineEffect, answerTextOutline As Office2010.Word.TextOutlineEffect) As Boolean
		' 配置
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.PenAlignmentValues))(workTextOutline.Alignment, answerTextOutline.Alignment, Nothing) Then Return False

		' 終端スタイル
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.LineCapValues))(workTextOutline.CapType, answerTextOutline.CapType, Nothing) Then Return False

		' ○重複線
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.CompoundLineValues))(workTextOutline.Compound, answerTextOutline.Compound, Nothing) Then Return False

		' 太さ
		If Not IsSameVal_OpenXmlSimpleType(Of Int32Value)(workTextOutline.LineWidth, answerTextOutline.LineWidth, Nothing) Then Return False

		' 色なし
		Dim workNoFill As Office2010.Word.NoFillEmpty = workTextOutline.Elements(Of Office2010.Word.NoFillEmpty)().FirstOrDefault()
		Dim answerNoFill As Office2010.Word.NoFillEmpty = answerTextOutline.Elements(Of Office2010.Word.NoFillEmpty)().FirstOrDefault()
		If workNoFill Is Nothing Xor answerNoFill Is Nothing Then Return False

		' 線種
		Dim workPresetLineDash As Office2010.Word.PresetLineDashProperties = workTextOutline.Elements(Of Office2010.Word.PresetLineDashProperties)().FirstOrDefault()
		Dim answerPresetLineDash As Office2010.Word.PresetLineDashProperties = answerTextOutline.Elements(Of Office2010.Word.PresetLineDashProperties)().FirstOrDefault()
		If workPresetLineDash Is Nothing Xor answerPresetLineDash Is Nothing Then Return False
		' ?. is used because both dash elements may be absent, which the Xor check above allows;
		' Nothing is then compared with Nothing.
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.PresetLineDashValues))(workPresetLineDash?.Val, answerPresetLineDash?.Val, Nothing) Then Return False

		' ○角を丸くする
		Dim workRound As Office2010.Word.RoundEmpty = workTextOutline.Elements(Of Office2010.Word.RoundEmpty)().FirstOrDefault()
		Dim answerRound As Office2010.Word.RoundEmpty = answerTextOutline.Elements(Of Office2010.Word.RoundEmpty)().FirstOrDefault()
		If workRound Is Nothing Xor answerRound Is Nothing Then Return False

		Return True
	End Function


	''' <summary>
	''' Compares material preset, extrusion height and contour width, then the contour's scheme
	''' color and its luminance modulation. Both elements need a ContourColor with a SchemeColor and
	''' a LuminanceModulation child, because these are read without null checks.
	''' </summary>
	Private Function IsSameProperties3D(workProperties3D As Office2010.Word.Properties3D, answerProperties3D As Office2010.Word.Properties3D) As Boolean
		' 面取り：--プリセット
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.PresetMaterialTypeValues))(workProperties3D.PresetMaterialType, answerProperties3D.PresetMaterialType, Nothing) Then
			Return False
		End If

		' --深さ
		If Not IsSameVal_OpenXmlSimpleType(Of Int64Value)(workProperties3D.ExtrusionHeight, answerProperties3D.ExtrusionHeight, Nothing) Then
			Return False
		End If

		' --輪郭
		' --輪郭：太さ
		If Not IsSameVal_OpenXmlSimpleType(Of Int64Value)(workProperties3D.ContourWidth, answerProperties3D.ContourWidth, Nothing) Then
			Return False
		End If

		' --輪郭：色
		If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of Office2010.Word.SchemeColorValues))(workProperties3D.ContourColor.SchemeColor.Val, answerProperties3D.ContourColor.SchemeColor.Val, Nothing) Then
			Return False
		End If

		' Luminance modulation scales the brightness of the contour's scheme color, so it must
		' match along with the color itself.
		Dim workColorBrightness As Office2010.Word.LuminanceModulation = workProperties3D.ContourColor.SchemeColor.Elements(Of Office2010.Word.LuminanceModulation)().FirstOrDefault()
		Dim answerColorBrightness As Office2010.Word.LuminanceModulation = answerProperties3D.ContourColor.SchemeColor.Elements(Of Office2010.Word.LuminanceModulation)().FirstOrDefault()
		If Not IsSameVal_OpenXmlSimpleType(Of Int32Value)(workColorBrightness.Val, answerColorBrightness.Val, Nothing) Then
			Return False
		End If

		Return True
	End Function
End Class
