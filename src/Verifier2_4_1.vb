' Passes when a .docx with a fixed name exists directly in the user's Documents folder and the
' work document has a paragraph matching "アイスクリームミックス". VerifyInner and VerifyRealInner differ
' only in the file name they look for.
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports Zalrovan.Mos.Mos2019.Core.WordprocessingDocument
Public Class Verifier2_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Used by VerifyInner; VerifyRealInner uses searchFileNameReal instead.
    ''' </summary>
    Private Const searchFileName As String = "w2-4-1"
    Private Const searchFileNameReal As String = "w2-4_アイスクリーム_bp"
    Private Const TargetText As String = "アイスクリームミックス"

    '誤字・脱字もチェックする処理
    Protected Overrides Function VerifyInner() As Boolean

        '作業フォルダのパス（マイドキュメント)
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' Built by plain concatenation, e.g. the Documents folder plus "\w2-4-1.docx"; subfolders
        ' are not searched.
        Dim searchFilePath As String = path + "\" + searchFileName & ".docx"

        'ファイル
        If File.Exists(searchFilePath) = False Then
            Return False
        End If

        '段落に指定テキストが存在するか
        If (WorkDocument.GetParagraph(TargetText, True, True, True) Is Nothing) Then
            Return False
        End If

        Return True
    End Function

    '正しい問題
    Protected Overrides Function VerifyRealInner() As Boolean

        '作業フォルダのパス（マイドキュメント)
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim searchFilePath As String = path + "\" + searchFileNameReal & ".docx"

        'ファイル
        If File.Exists(searchFilePath) = False Then
            Return False
        End If

        '段落に指定テキストが存在するか
        If (WorkDocument.GetParagraph(TargetText, True, True, True) Is Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
