' On RepeatLesson only, deletes lesson files from the Personal (Documents) folder. First it
' deletes files with the two listed base names except .docx. It then deletes the targetFileName
' template files, all of them in Quality test mode and all but .dotx otherwise. Backup returns in
' every mode, and RestoreDecision does nothing. RestoreFile and BackupFile share the backup work
' folder from GetBackupWorkPath: BackupFile copies .dotx files into it, and RestoreFile copies
' .dotx files back out.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker3_7_3
    Inherits AbstractSettingsWorker

#Region "定数の定義"
    ''' <summary>
    ''' Base name of the template; its extension is chosen per call.
    ''' </summary>
    Private Const targetFileName As String = "研修案内のひな型"

    Private Const TargetExtension As String = ".dotx"
    Private Const ExclusionExtension As String = ".docx"
    Private Const AllExtension As String = ".*"
    ''' <summary>
    ''' Same text as this class's own name, so the Replace in BackupFile swaps the name for itself.
    ''' </summary>
    Private Const subCopyWork As String = "SettingsWorker3_7_3"

    Private Shared ReadOnly FileNameList As List(Of String) =
        New List(Of String) From {"w3-7_研修案内のひな型_bp", "w3-7-3"}
#End Region

    ''' <summary>
    ''' Both branches return without copying anything, whatever the mode.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        '再クリックまたは最初のレッスンに戻るの場合は復元作業は行わない
        If mode = RestoreMode.RepeatLesson Then
            Return
        End If
        Return
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            ' Then targetFileName is deleted: in Quality mode "*" never equals an Extension, so
            ' every match goes, while in other modes only .dotx files remain.
            Case AbstractSettingsWorker.RestoreMode.RepeatLesson
                '明示的に再クリックされた場合
                '幾つかの制限事項がありますが、多くの場合対応をすることが可能。

                '作業済みのテキストを削除
                For Each fileName As String In FileNameList
                    ' Keeps .docx only: w3-7-3.docx stays while w3-7-3.dotx and w3-7-3.txt are
                    ' deleted.
                    DeleteFile(fileName, ExclusionExtension)
                Next

                '品質確認時とレッスン復元で実施する内容が異なる
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Quality Then
                    '拡張子すべて
                    DeleteFile(targetFileName, "*")
                Else
                    '拡張子を限定する
                    DeleteFile(targetFileName, TargetExtension)
                End If

            Case AbstractSettingsWorker.RestoreMode.RestoreDecision
                '自動判定での復元チェック時の対応
        End Select
    End Sub

    ''' <summary>
    ''' Pattern "name.*" in Documents; each file whose Extension, dot included, differs from the
    ''' excluded value is deleted, and files with no extension have an empty Extension and are
    ''' deleted too.
    ''' </summary>
    Private Sub DeleteFile(fileName As String, ExclusionExtensionName As String)
        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & AllExtension
        Dim files As IO.FileInfo() = folder.GetFiles(searchFileName)

        For Each file In files
            If file.Extension <> ExclusionExtensionName Then
                FileUtility.DeleteFile(file)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches the work folder for the base name under any extension but copies back only exact
    ''' .dotx matches, overwriting the Documents copy.
    ''' </summary>
    Private Sub RestoreFile(fileName As String)
        '既に削除されていること
        If Not GetBackupWorkPath.Exists Then Return

        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        'バックアップファイルを拡張子指定無しで検索ファイルを作成
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & AllExtension
        'バックアップファイルを拡張子指定無しで検索
        Dim files As IO.FileInfo() = GetBackupWorkPath.GetFiles(searchFileName)

        For Each file In files

            Dim originalFile As New IO.FileInfo(IO.Path.Combine(folder.FullName, file.Name))
            If file.Exists Then
                If file.IsReadOnly Then file.IsReadOnly = False
                If file.Extension = TargetExtension Then
                    file.CopyTo(originalFile.FullName, True)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Copies matching .dotx files from Documents into the work folder; under RestoreCheck a second
    ''' copy is made.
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
            ' The class name "SettingsWorker3_7_3" is replaced by the same text, so
            ' copyFileFullName equals workSaveFile.FullName and the second copy rewrites the same
            ' file.
            Dim copyFileFullName As String = workSaveFile.FullName.Replace(New List(Of String)(Me.[GetType]().ToString().Split("."c)).Last(), subCopyWork)
            If file.Exists Then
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
