' Checks that the formatting of three paragraphs in the work document matches the answer document.
' VerifyInner looks up each heading in targetTexts in both documents and passes the pair to
' IsSameTextEffect. That method compares alignment and then the run holding the whole heading
' through IsSameRun, which hands outline details to IsSameTextOutlineEffect. VerifyInner then
' looks up the TargetTextMistake paragraph and passes it to IsSameTextEffectMistake, which
' requires that paragraph to keep plain formatting. Every check returns False at the first
' difference, so the result is True only when all of them pass.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 文字列に適切な書式を設定する
''' </summary>
Public Class Verifier1_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Text of the paragraph that must stay plain: VerifyInner looks it up with the first
    ''' GetParagraph flag set, unlike the headings, and IsSameTextEffectMistake requires no
    ''' alignment on it and compares its first run with IsSameRunMistake.
    ''' </summary>
    Private Const TargetTextMistake = "私たち日本人の祖先は、"
    Private Const VerticalOffset = 0

    ''' <summary>
    ''' Headings checked in list order; each must exist in the work document and match the answer
    ''' paragraph's alignment and run formatting.
    ''' </summary>
    Private Shared ReadOnly targetTexts As List(Of String) = New List(Of String) From {
        "ザックリと日本の歴史", "旧石器時代から古墳時代"
    }

    ''' <summary>
    ''' Returns False as soon as any heading or the plain paragraph is missing from the work
    ''' document or differs from the answer; all headings are checked before the plain paragraph.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText In targetTexts

            ' Both documents are searched with the same text and flags, so each work paragraph is
            ' compared with its own counterpart in the answer.
            Dim workParagraph = WorkDocument.GetParagraph(targetText, False, False, True)
            Dim answerParagraph = AnswerDocument.GetParagraph(targetText, False, False, True)
            If workParagraph Is Nothing OrElse Not IsSameTextEffect(workParagraph, answerParagraph, targetText) Then
                Return False
            End If

        Next targetText

        ' The plain paragraph is compared by a separate set of rules rather than by
        ' IsSameTextEffect.
        Dim workParagraph1 = WorkDocument.GetParagraph(TargetTextMistake, True, False, True)
        Dim answerParagraph1 = AnswerDocument.GetParagraph(TargetTextMistake, True, False, True)
        If workParagraph1 Is Nothing OrElse Not IsSameTextEffectMistake(workParagraph1, answerParagraph1, TargetTextMistake) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when alignment matches and the run holding the whole heading matches the
    ''' answer's run under IsSameRun.
    ''' </summary>
    Private Function IsSameTextEffect(ByVal workParagraph As Paragraph, ByVal answerParagraph As Paragraph,
                             ByVal targetText As String) As Boolean

        ' A paragraph without Justification (the default alignment) matches only another without
        ' it. Only the alignment value is compared, e.g. center against center.
        If Not IsSameVal_OpenXmlSimpleType(workParagraph.ParagraphProperties?.Justification?.Val,
                                           answerParagraph.ParagraphProperties?.Justification?.Val) Then
            Return False
        End If


        ' A run matches only if its first Text element equals the whole target text. If the
        ' heading is split across runs, no run matches and the check fails.
        Dim workRun As Run = workParagraph.Elements(Of Run)().FirstOrDefault(Function(t) _
                              t.Elements(Of Text)().FirstOrDefault()?.InnerText = targetText)
        Dim answerRun As Run = answerParagraph.Elements(Of Run)().FirstOrDefault(Function(t) _
                              t.Elements(Of Text)().FirstOrDefault()?.InnerText = targetText)

        ' Only the work run is tested for Nothing before IsSameRun reads the properties of both
        ' runs.
        If workRun Is Nothing Then Return False
        If Not IsSameRun(workRun, answerRun) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Unlike IsSameTextEffect, alignment is not compared with the answer: any Justification
    ''' element on the work paragraph fails, whatever its value. It then compares only the first run
    ''' of each paragraph, whatever text that run holds.
    ''' </summary>
    Private Function IsSameTextEffectMistake(ByVal workParagraph As Paragraph, ByVal answerParagraph As Paragraph,
                             ByVal targetText As String) As Boolean

        If workParagraph.ParagraphProperties?.Justification IsNot Nothing Then
            Return False
        End If

        Dim workRun As Run = workParagraph.Elements(Of Run)().FirstOrDefault()
        Dim answerRun As Run = answerParagraph.Elements(Of Run)().FirstOrDefault()

        If Not IsSameRunMistake(workRun, answerRun) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Compares paragraph-mark formatting in the same order as IsSameRun: bold, colour, font size,
    ''' complex-script size, text outline and 3D. A property found on only one side fails at once.
    ''' Unlike IsSameRun, the 3D settings here are compared in detail through IsSameProperties3D.
    ''' </summary>
    Private Function IsSameParagraphMarkRunProperties(ByVal workParagraphMarkRunProperties _
                                                  As ParagraphMarkRunProperties,
                                                  ByVal answerParagraphMarkRunProperties As _
                                                  ParagraphMarkRunProperties) As Boolean

        Dim workBold As Bold = workParagraphMarkRunProperties.Elements(Of Bold)().FirstOrDefault()
        Dim answerBold As Bold = answerParagraphMarkRunProperties.Elements(Of Bold)().FirstOrDefault()
        If (workBold Is Nothing) Xor (answerBold Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workBold.Val, answerBold.Val, Nothing) Then
            Return False
        End If


        ' Theme colour and stored colour value are compared separately, so two colours with the
        ' same theme colour but different stored values fail.
        Dim workColor As Color = workParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
        Dim answerColor As Color = answerParagraphMarkRunProperties.Elements(Of Color)().FirstOrDefault()
        If (workColor Is Nothing) Xor (answerColor Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) Then
            Return False
        End If

        ' Font size values are in half-points, e.g. 28 means 14 pt; the complex-script size sits
        ' in its own element and is checked next.
        Dim workFontSize As FontSize = workParagraphMarkRunProperties.Elements(Of FontSize)().FirstOrDefault()
        Dim answerFontSize As FontSize = answerParagraphMarkRunProperties.Elements(Of FontSize)().FirstOrDefault()
        If (workFontSize Is Nothing) Xor (answerFontSize Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workFontSize.Val, answerFontSize.Val, Nothing) Then
            Return False
        End If

        Dim workFontSizeComplexScript As FontSizeComplexScript = _
            workParagraphMarkRunProperties.Elements(Of FontSizeComplexScript)().FirstOrDefault()
        Dim answerFontSizeComplexScript As FontSizeComplexScript = _
            answerParagraphMarkRunProperties.Elements(Of FontSizeComplexScript)().FirstOrDefault()
        If (workFontSizeComplexScript Is Nothing) Xor (answerFontSizeComplexScript Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workFontSizeComplexScript.Val, answerFontSizeComplexScript.Val, Nothing) Then
            Return False
        End If

        Dim workTextOutline As TextOutlineEffect = _
            workParagraphMarkRunProperties.Elements(Of TextOutlineEffect)().FirstOrDefault()
        Dim answerTextOutline As TextOutlineEffect = _
            answerParagraphMarkRunProperties.Elements(Of TextOutlineEffect)().FirstOrDefault()
        If (workTextOutline Is Nothing) Xor (answerTextOutline Is Nothing) Then
            Return False
        End If
        If Not IsSameTextOutlineEffect(workTextOutline, answerTextOutline) Then
            Return False
        End If

        Dim workProperties3D As Properties3D = workParagraphMarkRunProperties.Elements(Of Properties3D)().FirstOrDefault()
        Dim answerProperties3D As Properties3D = answerParagraphMarkRunProperties.Elements(Of Properties3D)().FirstOrDefault()
        If (workProperties3D Is Nothing) Xor (answerProperties3D Is Nothing) Then
            Return False
        End If
        If Not IsSameProperties3D(workProperties3D, answerProperties3D) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Each property gets a presence test, where a property set on only one run fails, followed by
    ''' a value comparison. RunProperties must be present on both runs or on neither, and the first
    ''' one on each run is used.
    ''' </summary>
    Private Function IsSameRun(ByVal workRun As Run, ByVal answerRun As Run) As Boolean

        Dim workRunProperties As RunProperties = workRun.Elements(Of RunProperties).FirstOrDefault()
        Dim answerRunProperties As RunProperties = answerRun.Elements(Of RunProperties).FirstOrDefault()
        If (workRunProperties Is Nothing) Xor (answerRunProperties Is Nothing) Then Return False

        ' RunFonts is optional, so the hint is read with ?. and may be Nothing on either side.
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties.RunFonts?.Hint, answerRunProperties.RunFonts?.Hint, Nothing) Then
            Return False
        End If

        Dim workBold As Bold = workRunProperties.Bold
        Dim answerBold As Bold = answerRunProperties.Bold
        If (workBold Is Nothing) Xor (answerBold Is Nothing) Then
            Return False
        End If
        ' Unlike the colour and size checks below, the bold value is compared only when both runs
        ' carry Bold.
        If (workBold IsNot Nothing) And (answerBold IsNot Nothing) AndAlso
            Not IsSameVal_OpenXmlSimpleType(workBold.Val, answerBold.Val, Nothing) Then
            Return False
        End If

        Dim workColor As Color = workRunProperties.Color
        Dim answerColor As Color = answerRunProperties.Color
        If (workColor Is Nothing) Xor (answerColor Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) Then
            Return False
        End If

        ' Same half-point units as in IsSameParagraphMarkRunProperties: a heading at 16 pt stores
        ' 32 on both runs to pass.
        Dim workFontSize As FontSize = workRunProperties.FontSize
        Dim answerFontSize As FontSize = answerRunProperties.FontSize
        If (workFontSize Is Nothing) Xor (answerFontSize Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workFontSize.Val, answerFontSize.Val, Nothing) Then
            Return False
        End If

        Dim workFontSizeComplexScript As FontSizeComplexScript = workRunProperties.FontSizeComplexScript
        Dim answerFontSizeComplexScript As FontSizeComplexScript = answerRunProperties.FontSizeComplexScript
        If (workFontSizeComplexScript Is Nothing) Xor (answerFontSizeComplexScript Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workFontSizeComplexScript.Val, answerFontSizeComplexScript.Val, Nothing) Then
            Return False
        End If

        ' Outline details such as width, dash and fill are compared in IsSameTextOutlineEffect.
        Dim workTextOutline As TextOutlineEffect = workRunProperties.TextOutlineEffect
        Dim answerTextOutline As TextOutlineEffect = answerRunProperties.TextOutlineEffect
        If (workTextOutline Is Nothing) Xor (answerTextOutline Is Nothing) Then
            Return False
        End If
        If Not IsSameTextOutlineEffect(workTextOutline, answerTextOutline) Then
            Return False
        End If

        ' For runs only the presence of 3D settings is compared; their material, extrusion and
        ' contour are checked only in IsSameParagraphMarkRunProperties.
        Dim workProperties3D As Properties3D = workRunProperties.Properties3D
        Dim answerProperties3D As Properties3D = answerRunProperties.Properties3D
        If (workProperties3D Is Nothing) Xor (answerProperties3D Is Nothing) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Passes only when the work run has none of colour, sizes, outline or 3D. The font hint and
    ''' bold are still compared with the answer.
    ''' </summary>
    Private Function IsSameRunMistake(ByVal workRun As Run, ByVal answerRun As Run) As Boolean

        ' Properties present on only one run fail, e.g. a work run with bold against an answer run
        ' with no properties.
        Dim workRunProperties As RunProperties = workRun.Elements(Of RunProperties).FirstOrDefault()
        Dim answerRunProperties As RunProperties = answerRun.Elements(Of RunProperties).FirstOrDefault()
        If (workRunProperties Is Nothing) Xor (answerRunProperties Is Nothing) Then Return False
        ' Neither run has properties: the plain state.
        If workRunProperties Is Nothing Then Return True

        ' Font hint and bold must still match the answer exactly, using the same checks as
        ' IsSameRun.
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties.RunFonts?.Hint, answerRunProperties.RunFonts?.Hint, Nothing) Then
            Return False
        End If

        Dim workBold As Bold = workRunProperties.Bold
        Dim answerBold As Bold = answerRunProperties.Bold
        If (workBold Is Nothing) Xor (answerBold Is Nothing) Then
            Return False
        End If
        If (workBold IsNot Nothing) And (answerBold IsNot Nothing) AndAlso
            Not IsSameVal_OpenXmlSimpleType(workBold.Val, answerBold.Val, Nothing) Then
            Return False
        End If

        ' From here only the work run is inspected, so the answer run's colour, sizes, outline or
        ' 3D make no difference to the result.
        Dim workColor As Color = workRunProperties.Color
        If workColor IsNot Nothing Then
            Return False
        End If

        Dim workFontSize As FontSize = workRunProperties.FontSize
        If workFontSize IsNot Nothing Then
            Return False
        End If

        Dim workFontSizeComplexScript As FontSizeComplexScript = workRunProperties.FontSizeComplexScript
        If workFontSizeComplexScript IsNot Nothing Then
            Return False
        End If

        Dim workTextOutline As TextOutlineEffect = workRunProperties.TextOutlineEffect
        Dim answerTextOutline As TextOutlineEffect = answerRunProperties.TextOutlineEffect
        If workTextOutline IsNot Nothing Then
            Return False
        End If

        Dim workProperties3D As Properties3D = workRunProperties.Properties3D
        If workProperties3D IsNot Nothing Then
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Compares the four outline attributes (alignment, cap type, compound line type and width) and
    ''' then three child elements. The no-fill marker and the round line join must be present on
    ''' both sides or on neither, and the preset dash must match in presence and value.
    ''' </summary>
    Private Function IsSameTextOutlineEffect(ByVal workTextOutline As TextOutlineEffect,
                                             ByVal answerTextOutline As TextOutlineEffect) As Boolean

        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Alignment, answerTextOutline.Alignment, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.CapType, answerTextOutline.CapType, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Compound, answerTextOutline.Compound, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.LineWidth, answerTextOutline.LineWidth, Nothing) Then
            Return False
        End If

        ' NoFillEmpty has no value of its own, so only its presence is compared.
        Dim workNoFillEmpty As NoFillEmpty = workTextOutline.Elements(Of NoFillEmpty).FirstOrDefault()
        Dim answerNoFillEmpty As NoFillEmpty = answerTextOutline.Elements(Of NoFillEmpty).FirstOrDefault()
        If (workNoFillEmpty Is Nothing) Xor (answerNoFillEmpty Is Nothing) Then
            Return False
        End If

        Dim workPresetLineDashProperties As PresetLineDashProperties =
                workTextOutline.Elements(Of PresetLineDashProperties).FirstOrDefault()
        Dim answerPresetLineDashProperties As PresetLineDashProperties =
                answerTextOutline.Elements(Of PresetLineDashProperties).FirstOrDefault()
        If (workPresetLineDashProperties Is Nothing) Xor (answerPresetLineDashProperties Is Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPresetLineDashProperties.Val, answerPresetLineDashProperties.Val, Nothing) _
          Then
            Return False
        End If

        ' The round line join is also a marker without a value, so only its presence counts.
        Dim workRoundEmpty As RoundEmpty = workTextOutline.Elements(Of RoundEmpty).FirstOrDefault()
        Dim answerRoundEmpty As RoundEmpty = answerTextOutline.Elements(Of RoundEmpty).FirstOrDefault()
        If (workRoundEmpty Is Nothing) Xor (answerRoundEmpty Is Nothing) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares material preset, extrusion height and contour width, then the contour's scheme
    ''' colour and its luminance modulation. Precondition: both elements hold ContourColor with a
    ''' SchemeColor that has a LuminanceModulation child, because that path is read without null
    ''' checks.
    ''' </summary>
    Private Function IsSameProperties3D(ByVal workProperties3D As Properties3D,
                                        ByVal answerProperties3D As Properties3D) As Boolean

        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.PresetMaterialType,
                                            answerProperties3D.PresetMaterialType, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ExtrusionHeight,
                                          answerProperties3D.ExtrusionHeight, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourWidth, answerProperties3D.ContourWidth, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourColor.SchemeColor.Val,
                                           answerProperties3D.ContourColor.SchemeColor.Val, Nothing) Then
            Return False
        End If

        ' Luminance modulation scales the brightness of the scheme colour; only the first such
        ' child on each side is compared.
        Dim workLuminanceModulation As LuminanceModulation =
                workProperties3D.ContourColor.SchemeColor.Elements(Of LuminanceModulation).FirstOrDefault()
        Dim answerLuminanceModulation As LuminanceModulation =
                        answerProperties3D.ContourColor.SchemeColor.Elements(Of LuminanceModulation).FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(workLuminanceModulation.Val, answerLuminanceModulation.Val, Nothing) Then
            Return False
        End If
        Return True

    End Function

End Class
