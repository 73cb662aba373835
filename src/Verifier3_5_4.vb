' Checks formatting at two fixed paragraphs of the work document. The real check requires that the
' paragraph containing one sentence has no bold, color or font-size elements. The mistake check
' requires that the heading paragraph still has bold and font-size elements.
' IsNeedMistakeCheckAtReal is overridden to return True alongside VerifyInnerMistake, and the
' answer document is not used.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "お馴染みの森田花江先生をお迎えしての俳句教室も開催されます。"
    Const TargetMistakeText As String = "『渓谷散歩』講座一覧"

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        '対象取得
        Dim WorkTargetPara As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)

        '個別チェック 
        If WorkTargetPara.Descendants(Of Bold)().Count() <> 0 Then
            Return False
        End If

        If WorkTargetPara.Descendants(Of Color)().Count() <> 0 Then
            Return False
        End If

        If WorkTargetPara.Descendants(Of FontSize)().Count() <> 0 Then
            Return False
        End If

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        '対象取得
        Dim WorkTargetPara As Paragraph = WorkDocument.GetParagraph(TargetMistakeText, True, False, True)

        '個別チェック 
        If WorkTargetPara.Descendants(Of Bold)().Count() = 0 Then
            Return False
        End If

        If WorkTargetPara.Descendants(Of FontSize)().Count() = 0 Then
            Return False
        End If

        Return True

    End Function
End Class
