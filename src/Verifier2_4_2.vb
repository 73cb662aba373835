' Decides whether the phrase in TargetText is bold but neither italic nor underlined. VerifyInner
' runs this check on the loaded work document through CheckDocxFile, which reads the run
' properties that GetRunProperties locates. VerifyRealInner first looks in the user's Personal
' folder for the named file. A .docx there leads to the same Open XML check. A .doc is opened in
' Word by CheckDocFile, which also requires every occurrence of the MeanTextStarts fragments to be
' non-bold. With neither file present, the check fails.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Runtime.InteropServices

Public Class Verifier2_4_2
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetText = "アイスクリームミックス"
    ''' <summary>
    ''' Starting fragments of the surrounding sentence; only CheckDocFile uses them, and each found
    ''' occurrence must not be bold.
    ''' </summary>
    Private ReadOnly MeanTextStarts As List(Of String) = New List(Of String) From {
        "これを",
        "といいます。"
    }
    Private Const searchFileName = "w2-4_アイスクリーム_bp"

    Protected Overrides Function VerifyInner() As Boolean
        If Not CheckDocxFile() Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Dim dir = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ' The .docx file takes precedence when both exist, and its path only gates the check,
        ' because CheckDocxFile reads the already loaded work document.
        If IO.File.Exists($"{dir}\{searchFileName}.docx") Then
            Return CheckDocxFile()
        ElseIf IO.File.Exists(If(dir, "") + $"\{searchFileName}.doc") Then
            Return CheckDocFile($"{dir}\{searchFileName}.doc")
        Else
            Return False
        End If
    End Function

    Private Function CheckDocxFile() As Boolean
        Dim runProps = GetRunProperties(TargetText)

        ' Nothing means the phrase's paragraph or its run properties were not found, which counts
        ' as a failure rather than an error.
        If runProps Is Nothing Then
            Return False
        End If

        ' Bold must be present as an element, while any Italic or Underline element, whatever its
        ' value, fails the check.
        If runProps.Bold Is Nothing Then
            Return False
        End If

        If runProps.Italic IsNot Nothing Then
            Return False
        End If

        If runProps.Underline IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

    Private Function CheckDocFile(wordName As String) As Boolean
        ' インスタンスを生成
        ' ※実行する環境にWordがインストールされていない場合, エラーが発生
        Dim app As New Microsoft.Office.Interop.Word.Application
        'Wordファイルの操作
        Dim wordDocuments As Microsoft.Office.Interop.Word.Documents = app.Documents

        Dim wordDocument As Microsoft.Office.Interop.Word.Document = wordDocuments.Open(wordName)

        With app.Selection.Find
            .ClearFormatting()
            .Text = TargetText

            ' 検索開始位置を先頭に
            app.Selection.SetRange(1, 1)

            ' Each Execute moves the selection to the next match after the current position, so
            ' the loop visits every occurrence and ends when no match is left.
            While .Execute
                Dim idx = app.Selection.Start

                ' A Bold value of 0 means the match is not bold, and any nonzero Italic or
                ' Underline value is treated as True. On failure, the document is closed without
                ' saving and Word is quit before returning.
                If app.Selection.Range.Bold = 0 Or
                    app.Selection.Range.Italic Or
                    app.Selection.Range.Underline Then
                    ' ドキュメントを閉じる
                    wordDocument.Close(False)
                    ' application終了処理
                    app.Quit()
                    ' 変数開放
                    wordDocument = Nothing
                    app = Nothing

                    Return False
                End If
            End While
        End With

        ' Second pass with the same search pattern; resetting the selection to position 1 for each
        ' fragment makes each search start at the top rather than after the last match.
        For Each MeanTextStart In MeanTextStarts
            With app.Selection.Find
                .ClearFormatting()
                .Text = MeanTextStart

                ' 検索開始位置を先頭に
                app.Selection.SetRange(1, 1)

                While .Execute
                    Dim idx = app.Selection.Start

                    ' Any nonzero Bold value on a match of a fragment fails the check.
                    If app.Selection.Range.Bold <> 0 Then
                        ' ドキュメントを閉じる
                        wordDocument.Close(False)
                        ' application終了処理
                        app.Quit()
                        ' 変数開放
                        wordDocument = Nothing
                        app = Nothing

                        Return False
                    End If
                End While
            End With
        Next

        ' ドキュメントを閉じる
        wordDocument.Close(False)
        ' application終了処理
        app.Quit()
        ' 変数開放
        wordDocument = Nothing
        ' The success path releases Word the same way as the two failure paths.
        app = Nothing

        Return True
    End Function
    ''' <summary>
    ''' Finds the paragraph holding searchText and returns the RunProperties that are its direct
    ''' children first. Otherwise it falls back to the first run whose first Text exactly equals
    ''' searchText. It returns Nothing when the paragraph, that run or its properties are missing.
    ''' </summary>
    Private Function GetRunProperties(searchText As String) As RunProperties
        Dim para = WorkDocument.GetParagraph(searchText, True, True, True)

        If para Is Nothing Then
            Return Nothing
        End If

        Dim result = para.Elements(Of RunProperties).FirstOrDefault()

        If result Is Nothing Then
            Dim targetRun = para.Elements(Of Run).FirstOrDefault(Function(t) t.Descendants(Of Text).FirstOrDefault?.Text = searchText)

            If targetRun Is Nothing Then
                Return Nothing
            End If

            If targetRun.RunProperties Is Nothing Then
                Return Nothing
            End If

            result = targetRun.RunProperties
        End If

        Return result
    End Function
End Class
