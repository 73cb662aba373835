' Finds the shape with a fixed drawing name in both documents and compares the text box inside it.
' It compares the full text, the justification from the first paragraph properties and the first
' font size. GetDrawingbyName scans every drawing in the body and matches on the name in the
' document properties. Returns False if the work shape is missing or any compared value differs.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing

Public Class Verifier3_5_7
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetDrawingText As String = "中央町カルチャー教室"
    Private Const TargetDrawingName As String = "四角形: 角を丸くする 5"

    Protected Overrides Function VerifyInner() As Boolean

        '対象図形取得
        Dim WorkTargetDrawing As Drawing = GetDrawingbyName(WorkDocument, TargetDrawingName)
        Dim AnswerTargetDrawing As Drawing = GetDrawingbyName(AnswerDocument, TargetDrawingName)

        If WorkTargetDrawing Is Nothing Then
            Return False
        End If

        '段落取得
        Dim WorkDrawingTextBoxContent As TextBoxContent = WorkTargetDrawing.Descendants(Of TextBoxContent).FirstOrDefault()
        Dim AnswerDrawingTextBoxContent As TextBoxContent = AnswerTargetDrawing.Descendants(Of TextBoxContent).FirstOrDefault()

        '比較をはじめる

        'テキスト
        If Not AnswerDrawingTextBoxContent.InnerText.Equals(WorkDrawingTextBoxContent.InnerText) Then
            Return False
        End If

        '配置
        Dim WorkParaProp As ParagraphProperties = WorkDrawingTextBoxContent.Descendants(Of ParagraphProperties).FirstOrDefault()

        If WorkParaProp Is Nothing Then
            Return False
        End If

        Dim AnswerParaProp As ParagraphProperties = AnswerDrawingTextBoxContent.Descendants(Of ParagraphProperties).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(WorkParaProp.Justification.Val, AnswerParaProp.Justification.Val) Then
            Return False
        End If


        '大きさ
        Dim WorkFontSize As FontSize = WorkDrawingTextBoxContent.Descendants(Of FontSize).FirstOrDefault()

        If WorkFontSize Is Nothing Then
            Return False
        End If

        Dim AnswerFontSize As FontSize = AnswerDrawingTextBoxContent.Descendants(Of FontSize).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(WorkFontSize.Val, AnswerFontSize.Val) Then
            Return False
        End If

        Return True
    End Function

    Public Function GetDrawingbyName(document As WordprocessingDocument, name As String) As Drawing


        Dim drawingCollection As IEnumerable(Of Drawing) = document.Body.Descendants(Of Drawing)()
        Dim returnVal As Drawing = Nothing


        ' The loop stops at the first drawing whose name matches, so a later duplicate is ignored,
        ' and drawings without document properties are skipped.
        For Each Drawing As Drawing In drawingCollection

            Dim docProperties As DocProperties = Drawing.Descendants(Of DocProperties).FirstOrDefault()

            If docProperties Is Nothing Then
                Continue For
            End If

            ' CStr turns the name attribute into a string, which must match exactly, spaces
            ' included.
            If name.Equals(CStr(docProperties.Name)) Then

                returnVal = Drawing

                Exit For

            End If

        Next

        ' Returns Nothing when no drawing matches.
        Return returnVal

    End Function


End Class
