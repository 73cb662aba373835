' Verifies text effects on specific paragraphs by comparing them run by run with the answer
' document. VerifyInner finds the paragraph with the target text in both documents and passes it
' to IsSameTextEffect, which requires equal run counts and matching run formatting.
' VerifyInnerMistake applies the same per-run comparison to each listed paragraph that must keep
' the answer's formatting, walking the answer's runs by position. IsSameRun checks font hint,
' bold, colour, both font sizes, text outline and 3D properties, and hands the last two to
' dedicated comparers.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier4_3_4
  Inherits AbstractWordprocessingDocumentVerifier

  ''' <summary>
  ''' This text locates the paragraph graded by VerifyInner. It is a field rather than a constant,
  ''' so inside GetTargetTextRun the parameter of the same name shadows it.
  ''' </summary>
  Private targetText As String = "規則正しい睡眠と休息を！"

  ''' <summary>
  ''' These are the texts of paragraphs whose run formatting must still match the answer.
  ''' VerifyInnerMistake checks them in this order and stops at the first failure.
  ''' </summary>
  Private Shared ReadOnly MistakeTexts As List(Of String) = New List(Of String)(New String() {
    "ストレスは溜め込まないようにしている",
    "国民皆保険制度のもと"
  })

  Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
    Get
      Return True
    End Get
  End Property

  Protected Overrides Function VerifyInner() As Boolean
    ' The same flags are passed for both documents, so the work and answer lookups find their
    ' paragraphs the same way.
    Dim workParagraph As Paragraph = WorkDocument.GetParagraph(targetText, True, True, True)
    Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(targetText, True, True, True)
    ' Only the work paragraph is checked for Nothing, because the answer document is expected to
    ' contain the target text.
    If workParagraph Is Nothing Then Return False
    If Not IsSameTextEffect(workParagraph, answerParagraph) Then Return False

    Return True

  End Function

  Protected Overrides Function VerifyInnerMistake() As Boolean
    For Each s As String In MistakeTexts
      ' Each listed paragraph must exist in the work document, and a missing one fails the whole
      ' check at once.
      Dim workParagraph As Paragraph = WorkDocument.GetParagraph(s, True, True, True)
      Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(s, True, True, True)
      If workParagraph Is Nothing Then Return False
      Dim workRuns As IEnumerable(Of Run) = workParagraph.Elements(Of Run)()
      Dim answerRuns As IEnumerable(Of Run) = answerParagraph.Elements(Of Run)
      ' The loop runs over the answer's run count only, so extra work runs after that count are
      ' not examined. Runs are paired by position, so a run split differently shifts every later
      ' pair.
      For n = 0 To answerRuns.Count - 1
        ' Indexing the sequence yields Nothing when the work paragraph has fewer runs than the
        ' answer, and the next check turns that into a failure.
        Dim workRun As Run = workRuns(n)
        If workRun Is Nothing Then Return False
        Dim answerRun As Run = answerRuns(n)
        If Not IsSameRun(workRun, answerRun) Then Return False
      Next
    Next
    Return True

  End Function

  ''' <summary>
  ''' Unlike the mistake path, equal run counts are required first, so every work run is paired with
  ''' the answer run at the same position. For example, 3 runs against 3 compares pairs 0, 1 and 2,
  ''' while 3 against 4 fails without comparing any runs.
  ''' </summary>
  Private Function IsSameTextEffect(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
    Dim workRuns As IEnumerable(Of Run) = workParagraph.Elements(Of Run)()
    Dim answerRuns As IEnumerable(Of Run) = answerParagraph.Elements(Of Run)
    If Not workRuns.Count = answerRuns.Count Then Return False

    For n = 0 To answerRuns.Count - 1
      Dim workRun As Run = workRuns(n)
      Dim answerRun As Run = answerRuns(n)
      If Not IsSameRun(workRun, answerRun) Then Return False
    Next

    Return True

  End Function

    ''' <summary>
    ''' Compares the formatting stored on the paragraph mark: bold, colour, both font sizes, text
    ''' outline and 3D properties. For each of these, presence must agree between work and answer
    ''' before the values are compared.
    ''' </summary>
    Private Function IsSameParagraphMarkRunProperties(workParagraphMarkRunProperties As ParagraphMarkRunProperties, answerParagraphMarkRunProperties As ParagraphMarkRunProperties) As Boolean
    Dim wBold As Bold = workParagraphMarkRunProperties.Elements(Of Bold).FirstOrDefault()
    Dim aBold As Bold = answerParagraphMarkRunProperties.Elements(Of Bold).FirstOrDefault()
    If wBold Is Nothing Xor aBold Is Nothing Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wBold.Val, aBold.Val, Nothing) Then Return False

    Dim wColor As Color = workParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault()
    Dim aColor As Color = answerParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault()
    If wColor Is Nothing Xor aColor Is Nothing Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wColor.ThemeColor, aColor.ThemeColor, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wColor.Val, aColor.Val, Nothing) Then Return False

    Dim wFontSize As FontSize = workParagraphMarkRunProperties.Elements(Of FontSize).FirstOrDefault()
    Dim aFontSize As FontSize = answerParagraphMarkRunProperties.Elements(Of FontSize).FirstOrDefault()
    If wFontSize Is Nothing Xor aFontSize Is Nothing Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wFontSize.Val, aFontSize.Val, Nothing) Then Return False

    Dim wFontSizeComplexScript As FontSizeComplexScript = workParagraphMarkRunProperties.Elements(Of FontSizeComplexScript).FirstOrDefault()
    Dim aFontSizeComplexScript As FontSizeComplexScript = answerParagraphMarkRunProperties.Elements(Of FontSizeComplexScript).FirstOrDefault()
    If wFontSizeComplexScript Is Nothing Xor aFontSizeComplexScript Is Nothing Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wFontSizeComplexScript.Val, aFontSizeComplexScript.Val, Nothing) Then Return False


    ' Outline and 3D settings are Word 2010 extension elements, so they are read from the
    ' Office2010 namespace rather than the core run properties.
    Dim wTextOutlineEffect As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = workParagraphMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect).FirstOrDefault()
    Dim aTextOutlineEffect As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = answerParagraphMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect).FirstOrDefault()
    If wTextOutlineEffect Is Nothing Xor aTextOutlineEffect Is Nothing Then Return False
    If Not IsSameTextOutlineEffect(wTextOutlineEffect, aTextOutlineEffect) Then Return False


    Dim w3DProperties As DocumentFormat.OpenXml.Office2010.Word.Properties3D = workParagraphMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Office2010.Word.Properties3D).FirstOrDefault()
    Dim a3DProperties As DocumentFormat.OpenXml.Office2010.Word.Properties3D = answerParagraphMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Office2010.Word.Properties3D).FirstOrDefault()
    If w3DProperties Is Nothing Xor a3DProperties Is Nothing Then Return False
    If Not IsSameProperties3D(w3DProperties, a3DProperties) Then Return False

    Return True

  End Function


  ''' <summary>
  ''' Compares run-level formatting, and a run with no RunProperties matches only another run with
  ''' none. Each property must be present in both runs or absent in both, and values are compared
  ''' only when both exist.
  ''' </summary>
  Private Function IsSameRun(workRun As Run, answerRun As Run) As Boolean
    Dim wProp As RunProperties = workRun.Elements(Of RunProperties).FirstOrDefault()
    Dim aProp As RunProperties = answerRun.Elements(Of RunProperties).FirstOrDefault()
    If wProp Is Nothing Xor aProp Is Nothing Then Return False
    If wProp Is Nothing AndAlso aProp Is Nothing Then Return True
    ' The font hint is compared only when both runs carry RunFonts, so a RunFonts element on one
    ' side only does not fail the check.
    If Not wProp.RunFonts Is Nothing AndAlso Not aProp.RunFonts Is Nothing Then
      If Not IsSameVal_OpenXmlSimpleType(wProp.RunFonts.Hint, aProp.RunFonts.Hint, Nothing) Then Return False
    End If

    Dim wBold As Bold = wProp.Bold
    Dim aBold As Bold = aProp.Bold
    If wBold Is Nothing Xor aBold Is Nothing Then Return False
    If Not wBold Is Nothing AndAlso Not aBold Is Nothing Then
      If Not IsSameVal_OpenXmlSimpleType(wBold.Val, aBold.Val, Nothing) Then Return False
    End If

    Dim wColor As Color = wProp.Color
    Dim aColor As Color = aProp.Color
    If wColor Is Nothing Xor aColor Is Nothing Then Return False
    If Not wColor Is Nothing AndAlso Not aColor Is Nothing Then
      ' Theme colour and Val are compared separately, so both attributes must agree.
      If Not IsSameVal_OpenXmlSimpleType(wColor.ThemeColor, aColor.ThemeColor, Nothing) Then Return False
      If Not IsSameVal_OpenXmlSimpleType(wColor.Val, aColor.Val, Nothing) Then Return False
    End If

    Dim wFontSize As FontSize = wProp.FontSize
    Dim aFontSize As FontSize = aProp.FontSize
    If wFontSize Is Nothing Xor aFontSize Is Nothing Then Return False
    If Not wFontSize Is Nothing AndAlso Not aFontSize Is Nothing Then
      If Not IsSameVal_OpenXmlSimpleType(wFontSize.Val, aFontSize.Val, Nothing) Then Return False
    End If


    ' The regular and complex-script font sizes are separate elements, and each must agree on its
    ' own.
    Dim wFontSizeComplexScript As FontSizeComplexScript = wProp.FontSizeComplexScript
    Dim aFontSizeComplexScript As FontSizeComplexScript = aProp.FontSizeComplexScript
    If wFontSizeComplexScript Is Nothing Xor aFontSizeComplexScript Is Nothing Then Return False
    If Not wFontSizeComplexScript Is Nothing AndAlso Not aFontSizeComplexScript Is Nothing Then
      If Not IsSameVal_OpenXmlSimpleType(wFontSizeComplexScript.Val, aFontSizeComplexScript.Val, Nothing) Then Return False
    End If

    Dim wTextOutlineEffect As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = wProp.TextOutlineEffect
    Dim aTextOutlineEffect As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = aProp.TextOutlineEffect
    If wTextOutlineEffect Is Nothing Xor aTextOutlineEffect Is Nothing Then Return False
    If Not wTextOutlineEffect Is Nothing AndAlso Not aTextOutlineEffect Is Nothing Then
      If Not IsSameTextOutlineEffect(wTextOutlineEffect, aTextOutlineEffect) Then Return False
    End If

    Dim w3DProperties As DocumentFormat.OpenXml.Office2010.Word.Properties3D = wProp.Properties3D
    Dim a3DProperties As DocumentFormat.OpenXml.Office2010.Word.Properties3D = aProp.Properties3D
    If w3DProperties Is Nothing Xor a3DProperties Is Nothing Then Return False
    If Not w3DProperties Is Nothing AndAlso Not a3DProperties Is Nothing Then
      If Not IsSameProperties3D(w3DProperties, a3DProperties) Then Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Compares the outline's alignment, cap type, compound type and line width first. It then
  ''' requires the no-fill, preset dash and round join children to be present or absent together. Of
  ''' those children, only the preset dash's value is compared.
  ''' </summary>
  Private Function IsSameTextOutlineEffect(workTextOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, answerTextOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean
    If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Alignment, answerTextOutline.Alignment, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(workTextOutline.CapType, answerTextOutline.CapType, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Compound, answerTextOutline.Compound, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(workTextOutline.LineWidth, answerTextOutline.LineWidth, Nothing) Then Return False


    Dim wNoFillEmpty As DocumentFormat.OpenXml.Office2010.Word.NoFillEmpty = workTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.NoFillEmpty).FirstOrDefault()
    Dim aNoFillEmpty As DocumentFormat.OpenXml.Office2010.Word.NoFillEmpty = answerTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.NoFillEmpty).FirstOrDefault()
    If wNoFillEmpty Is Nothing Xor aNoFillEmpty Is Nothing Then Return False

    Dim wPresetLineDashProperties As DocumentFormat.OpenXml.Office2010.Word.PresetLineDashProperties = workTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.PresetLineDashProperties).FirstOrDefault()
    Dim aPresetLineDashProperties As DocumentFormat.OpenXml.Office2010.Word.PresetLineDashProperties = answerTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.PresetLineDashProperties).FirstOrDefault()
    If wPresetLineDashProperties Is Nothing Xor aPresetLineDashProperties Is Nothing Then Return False
    If Not IsSameVal_OpenXmlSimpleType(wPresetLineDashProperties.Val, aPresetLineDashProperties.Val, Nothing) Then Return False

    Dim wRoundEmpty As DocumentFormat.OpenXml.Office2010.Word.RoundEmpty = workTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.RoundEmpty).FirstOrDefault()
    Dim aRoundEmpty As DocumentFormat.OpenXml.Office2010.Word.RoundEmpty = answerTextOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.RoundEmpty).FirstOrDefault()
    If wRoundEmpty Is Nothing Xor aRoundEmpty Is Nothing Then Return False

    Return True

  End Function


  ''' <summary>
  ''' Nothing on both sides counts as equal and Nothing on one side as different; only then are
  ''' material, extrusion height and contour width compared.
  ''' </summary>
  Private Function IsSameProperties3D(workProperties3D As DocumentFormat.OpenXml.Office2010.Word.Properties3D, answerProperties3D As DocumentFormat.OpenXml.Office2010.Word.Properties3D) As Boolean
    If workProperties3D Is Nothing AndAlso answerProperties3D Is Nothing Then
      Return True
    End If
    If workProperties3D Is Nothing OrElse answerProperties3D Is Nothing Then
      Return False
    End If

    If Not IsSameVal_OpenXmlSimpleType(workProperties3D.PresetMaterialType, answerProperties3D.PresetMaterialType, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ExtrusionHeight, answerProperties3D.ExtrusionHeight, Nothing) Then Return False
    If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourWidth, answerProperties3D.ContourWidth, Nothing) Then Return False

    ' The contour colour is compared through its scheme colour value and then its luminance
    ' modulation child. The work colour must therefore use the same scheme colour with the same
    ' brightness adjustment as the answer.
    If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourColor.SchemeColor.Val, answerProperties3D.ContourColor.SchemeColor.Val, Nothing) Then Return False

    Dim wLuminanceModulation As DocumentFormat.OpenXml.Office2010.Word.LuminanceModulation = workProperties3D.ContourColor.SchemeColor.Elements(Of DocumentFormat.OpenXml.Office2010.Word.LuminanceModulation).FirstOrDefault()
    Dim aLuminanceModulation As DocumentFormat.OpenXml.Office2010.Word.LuminanceModulation = answerProperties3D.ContourColor.SchemeColor.Elements(Of DocumentFormat.OpenXml.Office2010.Word.LuminanceModulation).FirstOrDefault()
    If Not IsSameVal_OpenXmlSimpleType(wLuminanceModulation.Val, aLuminanceModulation.Val, Nothing) Then Return False

    Return True


  End Function


  ''' <summary>
  ''' Returns the first run whose entire inner text equals the given text. When no run matches, it
  ''' returns a new empty Run attached to no paragraph instead of Nothing.
  ''' </summary>
  Private Function GetTargetTextRun(paragraph As Paragraph, targetText As String) As Run
    Dim targetRun As New Run()

    For Each r In paragraph.Elements(Of Run)()
      If r.InnerText.Equals(targetText) Then
        targetRun = r
        Exit For
      End If
    Next

    Return targetRun

  End Function

End Class
