' Moves the bibliography source list Sources.xml, in the roaming Microsoft\Bibliography folder,
' into the backup folder for the mode and brings it back. Backup moves rather than copies, so the
' live file is gone until restore. Restore deletes whatever file now exists and copies the backup
' back, leaving the backup in place for a later restore. The paths are recomputed from
' ApplicationData on each call.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker1_6_3
    Inherits AbstractSettingsWorker

#Region "定数の定義"
    Private Const SourceFileName As String = "Sources.xml"
#End Region

    ''' <summary>
    ''' 上書きされるファイルのバックアップ
    ''' </summary>
    ''' <param name="mode">レッスン復元、復元チェック</param>
    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        ' GetBackupPath serves RepeatLesson and GetBackupWorkPath serves RestoreDecision.
        Dim backupMethodPath As AbstractSettingsWorker.GetBackupPathMethod = Nothing

        Select Case mode
            Case RestoreMode.RepeatLesson
                backupMethodPath = AddressOf GetBackupPath
            Case RestoreMode.RestoreDecision
                backupMethodPath = AddressOf GetBackupWorkPath
        End Select

        Dim sourceFileInfo As IO.FileInfo = GetSourceFileInfo()

        ' With no live file nothing moves, and any earlier backup in the folder stays as it was.
        If sourceFileInfo.Exists = False Then Return

        ' MoveTo without an overwrite flag raises an IOException when the backup folder already
        ' holds a Sources.xml.
        sourceFileInfo.MoveTo(IO.Path.Combine(backupMethodPath().FullName, sourceFileInfo.Name))
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    ''' <summary>
    ''' 例題の為、文献目録情報を復元する
    ''' </summary>
    ''' <param name="mode">レッスン復元、復元チェック</param>
    Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Dim backupMethodPath As AbstractSettingsWorker.GetBackupPathMethod = Nothing

        Select Case mode
            Case RestoreMode.RepeatLesson
                backupMethodPath = AddressOf GetBackupPath
            Case RestoreMode.RestoreDecision
                backupMethodPath = AddressOf GetBackupWorkPath
        End Select

        Dim backupFileInfo As New IO.FileInfo(IO.Path.Combine(backupMethodPath().FullName, SourceFileName))
        Dim sourceFileInfo As IO.FileInfo = GetSourceFileInfo()

        ' Removed first because the CopyTo below has no overwrite flag.
        If sourceFileInfo.Exists Then
            sourceFileInfo.Delete()
        End If

        ' Copy, not move, so the backup survives and the same restore can run again.
        If backupFileInfo.Exists Then
            backupFileInfo.CopyTo(GetSourceFileInfo().FullName)
        End If
    End Sub

    ''' <summary>
    ''' Friend Shared lets other code in the assembly locate the same file without an instance.
    ''' </summary>
    Friend Shared Function GetSourceFileInfo() As IO.FileInfo
        Return New IO.FileInfo(IO.Path.Combine(GetBibliographyPath().FullName, SourceFileName))
    End Function

    Private Shared Function GetBibliographyPath() As IO.DirectoryInfo
        Dim roamingFolder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New IO.DirectoryInfo(IO.Path.Combine(roamingFolder.FullName, "Microsoft\Bibliography"))
    End Function

End Class
