Namespace Core

    ''' <summary>
    ''' 課題の前に学習者のPCの設定（ファイルやWordのオプション）を整え、後で元に戻す設定ワーカーの基底。
    ''' 練習プログラムは BackupSettings（バックアップ）、RemoveSettings（設定のクリア）、
    ''' RestoreSettings（復元）、RemoveBackupSettings（バックアップの破棄）の順に呼びます。
    ''' バックアップ先はワーカーごとのフォルダで、ユーザーのアプリケーションデータ（ローミング）の下の
    ''' Zalrovan\Mos2019\Backup\User\クラス名（RepeatLesson: 学習者の設定）と
    ''' Zalrovan\Mos2019\Backup\Work\クラス名（RestoreDecision: 作業の設定）です。
    ''' </summary>
    Public MustInherit Class AbstractSettingsWorker

#Region "型"
        ''' <summary>
        ''' 復元モード
        ''' </summary>
        Public Enum RestoreMode
            ''' <summary>レッスンのやり直し（学習者の設定を戻す）</summary>
            RepeatLesson
            ''' <summary>自動判定での復元チェック（作業の設定を戻す）</summary>
            RestoreDecision
        End Enum

        ''' <summary>
        ''' バックアップフォルダを返すメソッド（GetBackupPath または GetBackupWorkPath）
        ''' </summary>
        Public Delegate Function GetBackupPathMethod() As IO.DirectoryInfo
#End Region

#Region "バックアップフォルダ"
        ''' <summary>
        ''' 学習者の設定のバックアップフォルダ（RepeatLesson）。作るのは BackupSettings です
        ''' </summary>
        Protected Function GetBackupPath() As IO.DirectoryInfo
            ' Only builds the path, which ends in User and then the runtime class name; nothing
            ' touches the disk here, because a DirectoryInfo only holds a path.
            Return GetBackupFolder("User")
        End Function

        ''' <summary>
        ''' 作業の設定のバックアップフォルダ（RestoreDecision）。パスの最後はワーカーのクラス名です
        ''' </summary>
        Protected Function GetBackupWorkPath() As IO.DirectoryInfo
            Return GetBackupFolder("Work")
        End Function

        ''' <summary>
        ''' The folder depends on two things: the kind (User or Work) and the concrete worker class.
        ''' Together they keep the backups of different workers and different modes apart.
        ''' </summary>
        Private Function GetBackupFolder(kind As String) As IO.DirectoryInfo
            ' ApplicationData is the roaming application data folder of the current Windows user,
            ' so backups belong to that user and not to the machine.
            Dim roamingFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' [GetType]() gives the runtime subclass, not AbstractSettingsWorker, so each concrete
            ' worker gets its own folder. Example: a worker class SettingsWorkerX with kind Work
            ' ends in ...\Backup\Work\SettingsWorkerX under the roaming folder.
            Return New IO.DirectoryInfo(IO.Path.Combine(roamingFolder, "Zalrovan", "Mos2019", "Backup", kind, [GetType]().Name))
        End Function

        Private Function GetBackupFolder(mode As RestoreMode) As IO.DirectoryInfo
            ' RepeatLesson maps to the User folder. Any other value maps to the Work folder,
            ' including a number cast to RestoreMode that names no member.
            Return If(mode = RestoreMode.RepeatLesson, GetBackupPath(), GetBackupWorkPath())
        End Function
#End Region

#Region "練習プログラムが呼ぶ手順"
        ''' <summary>
        ''' モードのバックアップフォルダを（なければ）作り、設定をバックアップします。フォルダの中身は残します
        ''' </summary>
        Public Sub BackupSettings(mode As RestoreMode)
            ' Create does nothing when the folder already exists. It runs before
            ' BackupSettingsInner because subclasses are told the folder is there.
            GetBackupFolder(mode).Create()
            BackupSettingsInner(mode)
        End Sub

        ''' <summary>
        ''' 課題のために設定をクリアします
        ''' </summary>
        Public Sub RemoveSettings()
            RemoveSettingsInner()
        End Sub

        ''' <summary>
        ''' モードのバックアップから設定を復元します
        ''' </summary>
        Public Sub RestoreSettings(mode As RestoreMode)
            ' No check that a backup exists is made here, so restoring before any backup is left
            ' entirely to the subclass.
            RestoreSettingsInner(mode)
        End Sub

        ''' <summary>
        ''' モードのバックアップを破棄し、バックアップフォルダを中身ごと削除します
        ''' </summary>
        Public Sub RemoveBackupSettings(mode As RestoreMode)
            ' The subclass cleanup runs first, while the folder and its files still exist, so it
            ' can still read or release them before the folder goes.
            RemoveBackupSettingsInner(mode)
            Dim folder As IO.DirectoryInfo = GetBackupFolder(mode)
            ' Without this check, Delete would throw DirectoryNotFoundException when no backup was
            ' made or when this is called twice. Delete(True) removes the subfolders and files
            ' recursively.
            If folder.Exists Then
                folder.Delete(True)
            End If
        End Sub
#End Region

#Region "ワーカーが実装する処理"
        ''' <summary>
        ''' 設定のバックアップ。バックアップフォルダはあります
        ''' </summary>
        Protected MustOverride Sub BackupSettingsInner(mode As RestoreMode)

        ''' <summary>
        ''' バックアップの破棄（フォルダは基底が削除します）
        ''' </summary>
        Protected MustOverride Sub RemoveBackupSettingsInner(mode As RestoreMode)

        ''' <summary>
        ''' 設定のクリア
        ''' </summary>
        Protected MustOverride Sub RemoveSettingsInner()

        ''' <summary>
        ''' 設定の復元
        ''' </summary>
        Protected MustOverride Sub RestoreSettingsInner(mode As RestoreMode)
#End Region

    End Class

End Namespace
