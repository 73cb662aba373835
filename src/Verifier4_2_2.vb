Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WD = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml
Imports A = DocumentFormat.OpenXml.Drawing

''' <summary>
''' Passes when the picture's preset shape matches the answer's.
''' </summary>
Public Class Verifier4_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Name of the picture that VerifyInner looks up in both the work and the answer document; the
    ''' answer's preset shape is the reference that the work document must match.
    ''' </summary>
    Const TargetImageName As String = "フラワー3.jpg"

    ''' <summary>
    ''' 誤ってると思われる処理を検証する場合はTrueを返却
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            ' Returning True turns on the mistake check for this verifier, which repeats the same
            ' preset comparison on mistakeImageName.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The mistake check applies the same comparison to this other picture.
    ''' </summary>
    Const mistakeImageName As String = "押し花3.jpg"

    ''' <summary>
    ''' 設定している文字列が未設定時に実行される
    ''' 設定が完了している場合は、必ずTrueを返却する必要がある
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' 作業ファイルと解答ファイルのDrawingを取得します。
        Dim workDrawing As W.Drawing = WorkDocument.GetDrawing(mistakeImageName)
        ' A work document without the picture fails at once, before the answer document is read.
        If workDrawing Is Nothing Then Return False
        ' The answer document is looked up by the same picture name, so both sides refer to the
        ' same image.
        Dim answerDrawing As W.Drawing = AnswerDocument.GetDrawing(mistakeImageName)

        ' 作業ファイルと解答ファイルのPresetGeometryを取得します。
        Dim workPreset As A.PresetGeometry = workDrawing.Descendants(Of A.PresetGeometry)().FirstOrDefault
        ' FirstOrDefault keeps the first PresetGeometry in document order, so a drawing with
        ' several geometries is judged by its first one only.
        Dim answerPreset As A.PresetGeometry = answerDrawing.Descendants(Of A.PresetGeometry)().FirstOrDefault

        ' PresetGeometryのPreset属性が等しくなっていればOKとする
        If IsSameVal_OpenXmlSimpleType(workPreset.Preset, answerPreset.Preset) = False Then Return False

        ' Reached only when the two Preset values compare equal; for example, roundRect against
        ' ellipse returns False above, while roundRect against roundRect reaches here.
        Return True

    End Function


    ''' <summary>
    ''' 問題で使用するVerify処理をここに記述
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        ' 作業ファイルと解答ファイルのDrawingを取得します。
        Dim workDrawing As W.Drawing = WorkDocument.GetDrawing(TargetImageName)
        ' Fails when the work document has no drawing for TargetImageName.
        If workDrawing Is Nothing Then Return False
        ' The answer drawing is fetched with the same name and serves as the expected shape.
        Dim answerDrawing As W.Drawing = AnswerDocument.GetDrawing(TargetImageName)

        ' 作業ファイルと解答ファイルのPresetGeometryを取得します。
        Dim workPreset As A.PresetGeometry = workDrawing.Descendants(Of A.PresetGeometry)().FirstOrDefault
        ' Only the first preset shape under each drawing takes part in the comparison.
        Dim answerPreset As A.PresetGeometry = answerDrawing.Descendants(Of A.PresetGeometry)().FirstOrDefault

        ' PresetGeometryのPreset属性が等しくなっていればOKとする
        If IsSameVal_OpenXmlSimpleType(workPreset.Preset, answerPreset.Preset) = False Then Return False

        ' Pass means the work picture now carries the same preset shape as the answer picture.
        Return True
    End Function

End Class
