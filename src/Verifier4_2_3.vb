' Verifies that the paragraph found by TargetText is bold with no underline or italic. It checks
' this first for the RunProperties of each run beneath the paragraph, then for the first
' RunProperties found in it. VerifyInnerMistake, turned on by IsNeedMistakeCheckAtReal, compares
' only that paragraph's run count between the work and answer documents. Each helper looks the
' paragraph up again in WorkDocument.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：段落単位の書式を設定する
''' ファイル名：4_2_3.vb
''' </summary>
Public Class Verifier4_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "山北駅前の大通りを右に進み、最初の十字路を左に曲がり、道なりに"

    ''' <summary> 実行結果 誤答チェックモード判定 </summary>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary> 検証メソッド </summary>
    Protected Overrides Function VerifyInner() As Boolean
        If Not Me.VerifyParagraph(TargetText) Then
            Return False
        End If

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' Looked up with the flags True, False, True, while the two helpers below pass True, True,
        ' True; a missing work paragraph fails.
        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then Return False
        Dim wRuns = workParagraph.Descendants(Of Run)()

        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        ' Only counts are compared, so a work paragraph split into three runs fails against an
        ' answer with two runs, even if every run is formatted alike.
        Dim aRuns = answerParagraph.Descendants(Of Run)()

        'ランの数が異なっていたらNG
        If wRuns.Count <> aRuns.Count Then Return False

        Return True
    End Function

    Private Function VerifyParagraph(targetText As String) As Boolean
        '太字の設定をしているか
        '下線設定をしていないか
        '斜体設定をしていないか
        Dim runPropertiesList As IEnumerable(Of RunProperties) = Me.GetRunPropertiesList(targetText)
        ' Nothing means the paragraph was not found; an empty list passes the loop and leaves the
        ' result to the second check.
        If runPropertiesList Is Nothing Then Return False
        For Each rp In runPropertiesList
            ' Every run must carry its own RunProperties with a Bold element; only the presence of
            ' Bold, Underline and Italic is tested, not their values.
            If rp Is Nothing Then Return False
            If rp.Bold Is Nothing Then Return False
            If rp.Underline IsNot Nothing Then Return False
            If rp.Italic IsNot Nothing Then Return False
        Next
        '太字の設定をしているか
        '下線設定をしていないか
        '斜体設定をしていないか
        Dim runProperties As RunProperties = Me.GetRunProperties(targetText)
        ' The same rules apply to a single RunProperties; a paragraph with no runs yields Nothing
        ' here and fails, which the loop above would let through.
        If runProperties Is Nothing Then Return False
        If runProperties.Bold Is Nothing Then Return False
        If runProperties.Underline IsNot Nothing Then Return False
        If runProperties.Italic IsNot Nothing Then Return False
        Return True
    End Function

    ' <summary>
    ' Paragraph配下の全RunのRunPropertiesを取得します.
    ' </summary>
    ' <param name="targetText">パラグラフを特定するための文字列</param>
    ' <returns>Paragraph配下のRunPropertiesのリスト</returns>
    Private Function GetRunPropertiesList(targetText As String) As List(Of RunProperties)
        Dim properties As New List(Of RunProperties)

        Dim paragraph = WorkDocument.GetParagraph(targetText, True, True, True)
        If paragraph Is Nothing Then Return Nothing
        Dim runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)()
        For Each run In runs
            properties.Add(run.RunProperties)
        Next

        Return properties
    End Function

    ' <summary>
    ' Paragraph配下の最初のRunPropertiesを取得します.
    ' </summary>
    ' <param name="targetText">パラグラフを特定するための文字列</param>
    ' <returns>Paragraph配下の最初のRunProperties</returns>
    Private Function GetRunProperties(targetText As String) As RunProperties

        Dim paragraph = WorkDocument.GetParagraph(targetText, True, True, True)
        If paragraph Is Nothing Then Return Nothing
        'RunPropertiesが存在するとは限らないので、事前に確認する必要がある
        Dim properties As RunProperties = paragraph.Descendants(Of RunProperties)().FirstOrDefault()
        If properties Is Nothing Then
            ' クリアされる可能性があります
            Dim run As Run = paragraph.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Text)().FirstOrDefault()?.Text = targetText)
            If run Is Nothing Then
                Return Nothing
            End If
            If run.RunProperties Is Nothing Then
                Return Nothing
            End If
            properties = run.RunProperties
        End If
        Return properties
    End Function

End Class
