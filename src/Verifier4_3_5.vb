' Finds the drawing whose DocProperties name equals TargetGroupName in both documents and checks
' its anchor layout. Square wrapping must be present and have the same wrap-text setting as the
' answer. The vertical position must not use an alignment without an offset.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

Imports DW082DrawingObj = DocumentFormat.OpenXml.Drawing.Wordprocessing

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：グラフィックオブジェクトを操作する
''' ファイル名：4_3_5.vb
''' </summary>
Public Class Verifier4_3_5
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetGroupName As String = "テキスト ボックス 1"

    Protected Overrides Function VerifyInner() As Boolean

        ' 'テキスト ボックス 1' という名前が付けられたグループに属するObjectを文書内から検索することで、
        ' 対象グループのObjectを特定します
        Dim workDrawing = GetDrawingByGroupName(WorkDocument, TargetGroupName)
        If workDrawing Is Nothing Then Return False

        Dim answerDrawing = GetDrawingByGroupName(AnswerDocument, TargetGroupName)

        ' An inline drawing has no Anchor; the null-conditional access below turns that into a
        ' missing square wrap, so the check fails.
        Dim wAnchor = workDrawing.Anchor
        Dim aAnchor = answerDrawing.Anchor

        '・オブジェクトの折り返しを選択したテキストの折り返し方法に応じて設定していない場合

        '仕様書通りに設定されているか確認する
        '文字列の折り返し

        'テキスト ボックス 1group
        '四角のタグを設定していない場合
        Dim wWrapSquare = wAnchor?.Elements(Of DW082DrawingObj.WrapSquare)().FirstOrDefault()
        If wWrapSquare Is Nothing Then Return False
        Dim aWrapSquare = aAnchor.Elements(Of DW082DrawingObj.WrapSquare)().FirstOrDefault()

        '•	文字列の折り返しを設定していない場合
        If Not IsSameVal_OpenXmlSimpleType(wWrapSquare.WrapText, aWrapSquare.WrapText, Nothing) Then Return False

        '・	オブジェクトの位置を選択した位置に応じて設定していない場合
        Dim wVerticalPosition = wAnchor.Elements(Of DW082DrawingObj.VerticalPosition)().FirstOrDefault()

        ' The non-short-circuit And reads both properties; alignment set with no offset returns
        ' False, while any offset passes regardless of alignment.
        If wVerticalPosition.PositionOffset Is Nothing And wVerticalPosition.VerticalAlignment IsNot Nothing Then Return False

        Return True
    End Function

    Public Function GetDrawingByGroupName(document As WordprocessingDocument, groupName As String) As Drawing
        Dim drawingList As IEnumerable(Of Drawing) = document.Body.Descendants(Of Drawing)()
        Dim findDrawing As Drawing = Nothing

        For Each drawing As Drawing In drawingList

            ' Only the first DocProperties under each drawing is compared by name; the first
            ' matching drawing in body order is returned, and Nothing when none matches.
            Dim foundDocProperties As DW082DrawingObj.DocProperties = drawing.Descendants(Of DW082DrawingObj.DocProperties)().FirstOrDefault()
            If foundDocProperties Is Nothing Then
                Continue For ' let's move next.
            End If

            Dim isMatch As Boolean = groupName.Equals(foundDocProperties.Name)

            If isMatch Then
                findDrawing = drawing
                Exit For
            End If
        Next

        Return findDrawing
    End Function

End Class
