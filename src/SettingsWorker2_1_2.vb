' Saves and restores Word's list gallery file ListGal.dat, in the roaming Microsoft\Word folder,
' around a lesson. Backup copies the file into the backup folder chosen by mode and then deletes
' the live file unless it is read-only. Restore removes the live file and copies the backup back
' if one exists. The backup is not deleted by restore, and RemoveBackupSettingsInner and
' RemoveSettingsInner do nothing here.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2_1_2
    Inherits AbstractSettingsWorker
#Region "定数の定義"
    Private Const ListGalFileName As String = "ListGal.dat"
#End Region

    ''' <summary>
    ''' 上書きされるファイルのバックアップ
    ''' </summary>
    ''' <param name="mode">レッスン復元、復元チェック</param>
    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        ' RepeatLesson uses GetBackupPath and RestoreDecision uses GetBackupWorkPath.
        Dim backupMethodPath As AbstractSettingsWorker.GetBackupPathMethod = Nothing

        Select Case mode
            Case RestoreMode.RepeatLesson
                backupMethodPath = AddressOf GetBackupPath
            Case RestoreMode.RestoreDecision
                backupMethodPath = AddressOf GetBackupWorkPath
        End Select

        Dim listGalInfo As IO.FileInfo = GetListGalInfo()

        ' With no gallery file there is nothing to back up, so an older backup stays untouched.
        If listGalInfo.Exists = False Then Return

        ' Overwrite True replaces any previous backup of the same name.
        listGalInfo.CopyTo(IO.Path.Combine(backupMethodPath().FullName, listGalInfo.Name), True)
        '読み取り専用属性で無ければファイルを削除
        If listGalInfo.IsReadOnly = False Then listGalInfo.Delete()
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    ''' <summary>
    ''' 例題の為、リストギャラリー情報を復元する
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

        Dim backupFileInfo As New IO.FileInfo(IO.Path.Combine(backupMethodPath().FullName, ListGalFileName))
        Dim listGalInfo As IO.FileInfo = GetListGalInfo()

        ' Must go before the copy, since CopyTo below is called without overwrite and fails if the
        ' target exists.
        If listGalInfo.Exists Then
            listGalInfo.Delete()
        End If

        ' No backup means the gallery file stays deleted after restore.
        If backupFileInfo.Exists Then
            backupFileInfo.CopyTo(GetListGalInfo().FullName)
        End If
    End Sub

    Private Shared Function GetListGalInfo() As IO.FileInfo
        Return New IO.FileInfo(IO.Path.Combine(GetRoamingWordPath().FullName, ListGalFileName))
    End Function

    ''' <summary>
    ''' ApplicationData combined with Microsoft\Word, rebuilt on each call.
    ''' </summary>
    Private Shared Function GetRoamingWordPath() As IO.DirectoryInfo
        Dim roamingFolder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New IO.DirectoryInfo(IO.Path.Combine(roamingFolder.FullName, "Microsoft\Word"))
    End Function

End Class
