' Moves Word's list gallery file ListGal.dat, in the roaming Microsoft\Word folder, aside and
' back. Backup copies it into the backup folder for the mode and deletes the original unless it is
' read-only. Restore deletes the file now in place and copies the backup back, leaving the backup
' in the folder. GetListGalInfo rebuilds the path from ApplicationData on every call, so no path
' is cached.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker1_5_4
Inherits AbstractSettingsWorker
#Region "定数定義"
Private Const ListGalFileName As String = "ListGal.dat"
#End Region

#Region "バックアップ関連"
#End Region

#Region "復元関連"
#End Region

#Region "Interface"
''' <summary>
''' 上書きされるファイルのバックアップ
''' </summary>
''' <param name="mode">復元モード</param>
Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
    ' Delegate picks the folder: GetBackupPath for RepeatLesson, GetBackupWorkPath for
    ' RestoreDecision; it is called later when the copy path is built.
    Dim backupMethodPath As AbstractSettingsWorker.GetBackupPathMethod = Nothing

    Select Case mode
        Case RestoreMode.RepeatLesson
            backupMethodPath = AddressOf GetBackupPath
        Case RestoreMode.RestoreDecision
            backupMethodPath = AddressOf GetBackupWorkPath
    End Select

    Dim listGalInfo As IO.FileInfo = GetListGalInfo()

    If listGalInfo.Exists Then
        ' Overwrite is True, so an earlier backup of the same name is replaced.
        listGalInfo.CopyTo(IO.Path.Combine(backupMethodPath().FullName, listGalInfo.Name), True)
        '読み取り専用属性で無ければファイルを削除
        If listGalInfo.IsReadOnly = False Then listGalInfo.Delete()
    End If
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

    ' Deleting first matters because the CopyTo below passes no overwrite flag and would raise an
    ' IOException if the file still existed.
    If listGalInfo.Exists Then
        listGalInfo.Delete()
    End If

    ' With no backup the gallery file stays deleted.
    If backupFileInfo.Exists Then
        backupFileInfo.CopyTo(GetListGalInfo().FullName)
    End If
End Sub

''' <summary>
''' Path is ApplicationData combined with Microsoft\Word and ListGal.dat.
''' </summary>
Private Shared Function GetListGalInfo() As IO.FileInfo
    Return New IO.FileInfo(IO.Path.Combine(GetRoamingWordPath().FullName, ListGalFileName))
End Function

Private Shared Function GetRoamingWordPath() As IO.DirectoryInfo
    Dim roamingFolder As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
    Return New IO.DirectoryInfo(IO.Path.Combine(roamingFolder.FullName, "Microsoft\Word"))
End Function
#End Region

End Class
