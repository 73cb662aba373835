' Verifies a text-change task. VerifyInner fails while the body still holds tracked formatting
' changes or tracked insertions, and passes once a paragraph matching ご家族でご参加ください。 is found.
' VerifyInnerMistake separately requires the run holding さつまいも掘り会 to carry a bold element.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports WD = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml
Imports A = DocumentFormat.OpenXml.Drawing

Public Class Verifier4_1_6
    Inherits AbstractWordprocessingDocumentVerifier

    Const FormatChangeText = "ご家族お揃いで必ずご参加ください"
    Const TargetText = "ご家族でご参加ください。"

    ''' <summary>
    ''' 誤ってると思われる処理を検証する場合はTrueを返却
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Const TargetMistakeText = "さつまいも掘り会"

    ''' <summary>
    ''' 設定している文字列が未設定時に実行される
    ''' 設定が完了している場合は、必ずTrueを返却する必要がある
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        '作業ファイルの設定された文字列の取得
        Dim workParagraph As W.Paragraph = WorkDocument.GetParagraph(TargetMistakeText, True, False, True)
        '太字に変更されているかを確認
        Dim workRun As W.Run = workParagraph?.Elements(Of W.Run)().FirstOrDefault(Function(t) t.Descendants(Of W.Text)().Where(Function(u) u.Text.Equals(TargetMistakeText)).Count() > 0)

        '変更指定確認
        If workRun?.RunProperties?.Bold Is Nothing Then Return False

        Return True
    End Function
    ''' <summary>
    ''' 問題で使用するVerify処理をここに記述
    ''' </summary>
    ''' <returns>True:検証成功　False:検証失敗理由</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        'すべてのRunのChangeProperityを取得し、RunChangeProperityがあれば、Falseになるようにしておく。
        Dim workRunPropertiesChanges = WorkDocument.Body.Descendants(Of W.RunPropertiesChange)()
        ' Any remaining rPrChange, meaning formatting changed under tracking and not yet accepted,
        ' fails the check.
        If workRunPropertiesChanges.Count <> 0 Then Return False
        'すべてのエレメントのInsertRunを取得し、あればFalseになるようにしておく。
        Dim workInsertedRuns = WorkDocument.Body.Descendants(Of W.InsertedRun)()
        ' Any tracked insertion still present anywhere in the body also fails, so changes must be
        ' accepted rather than left as revisions.
        If workInsertedRuns.Count() <> 0 Then Return False
        'ターゲットになる文字を取得
        Dim workTargetParagraph = WorkDocument.GetParagraph(TargetText, True, True, True)
        If workTargetParagraph Is Nothing Then Return False
        Return True
    End Function
End Class
