' Its only action is on RepeatLesson, when it deletes every file in Documents with base name
' "w2-4-1" except those whose extension is exactly ".doc". Backup, backup removal, settings
' removal and RestoreDecision do nothing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2_4_1
    Inherits AbstractSettingsWorker

#Region "定数の定義"
    Private Const ExclusionExtension As String = ".doc"
    Private Const AllExtension As String = ".*"

    Private Shared ReadOnly FileNameList As List(Of String) =
        New List(Of String) From {"w2-4-1"}
#End Region

    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.RepeatLesson
                '明示的に再クリックされた場合
                '幾つかの制限事項がありますが、多くの場合対応をすることが可能。

                '作業済みのテキストを削除
                For Each fileName As String In FileNameList
                    DeleteFile(fileName, ExclusionExtension)
                Next

            Case AbstractSettingsWorker.RestoreMode.RestoreDecision
                '自動判定での復元チェック時の対応
        End Select
    End Sub

    ''' <summary>
    ''' Searches "w2-4-1.*" in Documents and skips files whose Extension, dot included, equals the
    ''' excluded value.
    ''' </summary>
    Private Sub DeleteFile(fileName As String, ExclusionExtensionName As String)
        Dim folder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Dim searchFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & AllExtension
        Dim files As IO.FileInfo() = folder.GetFiles(searchFileName)

        For Each file In files
            ' Case-sensitive exact match: w2-4-1.doc is kept, while w2-4-1.docx and w2-4-1.DOC are
            ' deleted.
            If file.Extension <> ExclusionExtensionName Then
                FileUtility.DeleteFile(file)
            End If
        Next
    End Sub

End Class
