' Syncs lesson text files between the user's Personal (Documents) folder and the backup work
' folder. BackupSettingsInner copies each listed name's .txt file into the work folder. On
' RepeatLesson, RestoreSettingsInner deletes those names under any extension. On RestoreDecision
' it copies the single txtFileName text file back. The work folder from GetBackupWorkPath is the
' state the two methods share: BackupFile fills it, RestoreFile reads it, and both return at once
' if it does not exist, so a restore only finds what an earlier backup put there.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker1_3_2
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Only this name is copied back on RestoreDecision, although it is also the third entry of
    ''' FileNameList, so the other two backed-up names are never restored here.
    ''' </summary>
    Private Const txtFileName As String = "作品展のお知らせ"

#Region "定数の定義"
    Private Const TargetExtension As String = ".txt"
    Private Const subCopyWork As String = "SettingsWorker1_3_1"
    Private Const AllExtension As String = ".*"

    ''' <summary>
    ''' Base names without extension; GetFileNameWithoutExtension leaves them unchanged because none
    ''' contains a dot, and a suffix is appended per use (".txt" for backup, ".*" for deletion).
    ''' </summary>
    Private Shared ReadOnly FileNameList As List(Of String) =
        New List(Of String) From {"w1-3_作品展のお知らせ_bp", "w1-3-2", "作品展のお知らせ"}
#End Region

    ''' <summary>
    ''' Runs the backup for every mode except RepeatLesson, one BackupFile call per list entry.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        '再クリックまたは最初のレッスンに戻るの場合は復元作業は行わない
        If mode = RestoreMode.RepeatLesson Then
            Return
        End If

        '回答ファイルのコピー(実施者のPCの状態を回答者のPC状態にする)
        For Each fileName As String In FileNameList
            BackupFile(fileName)
        Next
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    ''' <summary>
    ''' Modes other than these two fall through the Select and change nothing.
    ''' </summary>
    Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.RepeatLesson
                '明示的に再クリックされた場合
                '幾つかの制限事項がありますが、多くの場合対応をすることが可能。

                '作業済みのテキストを削除
                For Each fileName As String In FileNameList
                    DeleteFile(fileName)
                Next

            Case AbstractSettingsWorker.RestoreMode.RestoreDecision
                '自動判定での復元チェック時の対応
                RestoreFile(txtFileName)

        End Select
    End Sub

    ''' <summary>
    ''' The pattern "w1-3-2.*" matches that base name with any extension, for example w1-3-2.txt and
    ''' w1-3-2.docx, and each match goes to FileUtility.DeleteFile; no match gives an empty array
    ''' and nothing happens.
    ''' </summary>
    Private Sub DeleteFile(fileName As String)
        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & AllExtension
        Dim files As IO.FileInfo() = folder.GetFiles(searchFileName)

        For Each file In files
            FileUtility.DeleteFile(file)
        Next
    End Sub

    ''' <summary>
    ''' Copies the backed-up .txt file from the work folder over the same-named file in Documents.
    ''' </summary>
    Private Sub RestoreFile(fileName As String)
        '既に削除されていること
        If Not GetBackupWorkPath.Exists Then Return

        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        'バックアップファイルを拡張子指定無しで検索ファイルを作成
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & TargetExtension
        'バックアップファイルを拡張子指定無しで検索
        Dim files As IO.FileInfo() = GetBackupWorkPath.GetFiles(searchFileName)

        For Each file In files

            ' Target keeps the backup's file name but sits in the Documents folder.
            Dim originalFile As New IO.FileInfo(IO.Path.Combine(folder.FullName, file.Name))
            If file.Exists Then
                If file.IsReadOnly Then file.IsReadOnly = False
                ' A wildcard pattern with a three-letter extension can also match longer
                ' extensions such as ".txtx", so only an exact ".txt" is copied.
                If file.Extension = TargetExtension Then
                    file.CopyTo(originalFile.FullName, True)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Copies each matching .txt file from Documents into the work folder, and a second time under
    ''' RestoreCheck.
    ''' </summary>
    Private Sub BackupFile(fileName As String)
        '既に復元リストが作成されていること
        If Not GetBackupWorkPath.Exists Then Return

        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        'バックアップファイルを拡張子指定無しで検索ファイルを作成
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & TargetExtension
        'バックアップファイルを拡張子指定無しで検索
        Dim files As IO.FileInfo() = folder.GetFiles(searchFileName)

        For Each file In files
            Dim workSaveFile As New IO.FileInfo(IO.Path.Combine(GetBackupWorkPath.FullName, file.Name))
            ' The type name "Zalrovan.Mos.Word2019.SettingsWorker1_3_2" yields
            ' "SettingsWorker1_3_2". Every occurrence of it in the work path is swapped for
            ' "SettingsWorker1_3_1". If the path holds no such text, both copies go to the same
            ' file.
            Dim copyFileFullName As String = workSaveFile.FullName.Replace(New List(Of String)(Me.[GetType]().ToString().Split("."c)).Last(), subCopyWork)
            If file.Exists Then
                ' The read-only flag is cleared on the user's own file in Documents, not on the
                ' copy, and it stays cleared afterwards.
                If file.IsReadOnly Then file.IsReadOnly = False
                file.CopyTo(workSaveFile.FullName, True)
                '復元チェックの場合、2段階目のコピー
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.RestoreCheck Then
                    file.CopyTo(copyFileFullName, True)
                End If
            End If

        Next
    End Sub

End Class
