Imports System.IO
Imports Microsoft.Win32
Imports Mode = Zalrovan.Mos.Mos2019.Core.AbstractSettingsWorker.RestoreMode

''' <summary>
''' The settings workers, through the steps the practice program calls: back up, clear, restore
''' and drop the backup. Under Mono, Documents is the test home and the roaming folder ~/.config.
''' Each test's files, backups and registry values are removed after it (Dispose).
''' </summary>
Public Class SettingsWorkerTests
    Implements IDisposable

    ''' <summary>
    ''' The registry key that the two display-option workers read and write. Dispose deletes its
    ''' whole subtree after each test.
    ''' </summary>
    Private Const OptionsKey As String = "Software\Microsoft\Office\16.0\Word\Options"
    ''' <summary>
    ''' The roaming application-data folder. User files for the file-cycle tests are made in
    ''' subfolders of it, and the workers' backup folder deleted in Dispose lives there too.
    ''' </summary>
    Private Shared ReadOnly Roaming As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    ''' <summary>
    ''' Holds every file Make created, so Dispose can delete them even when an assertion failed
    ''' midway.
    ''' </summary>
    Private ReadOnly Made As New List(Of String)

    ''' <summary>Writes a file (and its folder) for the worker to find.</summary>
    Private Function Make(folder As String, name As String) As String
        ' Creating the folder first lets a test place a file in a folder that does not exist yet.
        ' CreateDirectory does nothing when the folder is already there.
        Directory.CreateDirectory(folder)
        Dim target As String = Path.Combine(folder, name)
        ' The content "user" marks the user's own copy. Tests later overwrite it with "exercise"
        ' and expect "user" back after a restore.
        File.WriteAllText(target, "user")
        Made.Add(target)
        Return target
    End Function

    ''' <summary>Runs the steps in order on one worker in the given test mode.</summary>
    Private Sub Run(worker As AbstractSettingsWorker, mode As Mode, steps As String, Optional testMode As TestMode = TestMode.Edit)
        ' The workers read the test mode from the shared TestManager, so it must be set before any
        ' step runs. Dispose resets it to Edit for the next test.
        TestManager.Instance.CurrentTestContent.TestMode = testMode
        ' Steps are split on single spaces and run left to right. A word that matches no Case does
        ' nothing.
        For Each [step] As String In steps.Split(" "c)
            Select Case [step]
                Case "backup" : worker.BackupSettings(mode)
                Case "remove" : worker.RemoveSettings()
                Case "restore" : worker.RestoreSettings(mode)
                Case "remove-backup" : worker.RemoveBackupSettings(mode)
            End Select
        Next
    End Sub

    Private Shared Sub SetOptions(hiddenText As Integer, allFormatting As Integer)
        ' CreateSubKey opens the key if it already exists. The integers are stored as registry
        ' DWORD values.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(OptionsKey)
            key.SetValue("ShowHiddenText", hiddenText)
            key.SetValue("ShowAllFormatting", allFormatting)
        End Using
    End Sub

    ''' <summary>"ShowHiddenText ShowAllFormatting"</summary>
    Private Shared Function Options() As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(OptionsKey)
            ' Joins the two values with a space, e.g. "1 0" when ShowHiddenText is 1 and
            ' ShowAllFormatting is 0. The key must exist, since OpenSubKey is used read-only.
            Return key.GetValue("ShowHiddenText") & " " & key.GetValue("ShowAllFormatting")
        End Using
    End Function

    ''' <summary>The file goes to the backup for the lesson and comes back at restore.</summary>
    Private Sub AssertFileCycle(worker As AbstractSettingsWorker, folder As String, name As String)
        Dim user As String = Make(Path.Combine(Roaming, "Microsoft", folder), name)
        ' Backup then remove must leave the user's file gone, so the exercise starts without it.
        Run(worker, Mode.RepeatLesson, "backup remove")
        Assert.False(File.Exists(user))
        ' Writes different content at the same path, so the final check proves that restore
        ' replaced the file with the backed-up copy.
        File.WriteAllText(user, "exercise")
        Run(worker, Mode.RepeatLesson, "restore remove-backup")
        Assert.Equal("user", File.ReadAllText(user))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' User files go first. The workers' backups are then dropped in both modes, and the backup
        ' folder and registry key are removed last.
        Made.ForEach(AddressOf File.Delete)
        For Each worker As AbstractSettingsWorker In {New SettingsWorker1_5_2(), New SettingsWorker2_5_2()}
            worker.RemoveBackupSettings(Mode.RepeatLesson)
            worker.RemoveBackupSettings(Mode.RestoreDecision)
        Next
        Dim backups As String = Path.Combine(Roaming, "Zalrovan")
        If Directory.Exists(backups) Then Directory.Delete(backups, True)
        ' The False argument means a test that never wrote the key does not fail here.
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
        TestManager.Instance.CurrentTestContent.TestMode = TestMode.Edit
    End Sub

    <Fact>
    Public Sub SettingsWorker1_3_2()
        Dim export As String = Make(DocumentsFolder, "作品展のお知らせ.txt")
        Dim work As String = Make(DocumentsFolder, "w1-3-2.docx")
        Dim worker As New SettingsWorker1_3_2()
        ' In RestoreDecision, restore must bring the backed-up export back over the file rewritten
        ' during the exercise.
        Run(worker, Mode.RestoreDecision, "backup remove")
        File.WriteAllText(export, "exercise")
        Run(worker, Mode.RestoreDecision, "restore")
        Assert.Equal("user", File.ReadAllText(export))
        ' In RepeatLesson the same four steps bring back neither the export nor the work document,
        ' so both are gone at the end.
        Run(worker, Mode.RepeatLesson, "backup remove restore remove-backup")
        Assert.False(File.Exists(export) OrElse File.Exists(work))
    End Sub

    <Fact>
    Public Sub SettingsWorker1_5_2()
        SetOptions(1, 1)
        Dim worker As New SettingsWorker1_5_2()
        Run(worker, Mode.RepeatLesson, "backup remove")
        ' Backup and remove set both options to 0. Restore then puts back the 1 1 written by
        ' SetOptions.
        Assert.Equal("0 0", Options())
        Run(worker, Mode.RepeatLesson, "restore remove-backup")
        Assert.Equal("1 1", Options())
    End Sub

    <Fact>
    Public Sub SettingsWorker1_5_4()
        AssertFileCycle(New SettingsWorker1_5_4(), "Word", "ListGal.dat")
    End Sub

    <Fact>
    Public Sub SettingsWorker1_6_3()
        AssertFileCycle(New SettingsWorker1_6_3(), "Bibliography", "Sources.xml")
    End Sub

    <Fact>
    Public Sub SettingsWorker2_1_2()
        AssertFileCycle(New SettingsWorker2_1_2(), "Word", "ListGal.dat")
    End Sub

    <Fact>
    Public Sub SettingsWorker2_4_1()
        Dim work As String = Make(DocumentsFolder, "w2-4-1.docx")
        ' Even after restore, the .docx work file is gone in RepeatLesson.
        Run(New SettingsWorker2_4_1(), Mode.RepeatLesson, "backup remove restore remove-backup")
        Assert.False(File.Exists(work))
    End Sub

    <Fact>
    Public Sub SettingsWorker2_5_2()
        SetOptions(1, 1)
        Dim worker As New SettingsWorker2_5_2()
        Run(worker, Mode.RepeatLesson, "backup remove")
        ' Unlike 1_5_2, this worker clears only ShowAllFormatting and leaves ShowHiddenText at 1.
        Assert.Equal("1 0", Options())
        Run(worker, Mode.RepeatLesson, "restore remove-backup")
        Assert.Equal("1 1", Options())
    End Sub

    <Fact>
    Public Sub SettingsWorker3_7_3()
        Dim work As String = Make(DocumentsFolder, "w3-7-3.dotx")
        Run(New SettingsWorker3_7_3(), Mode.RepeatLesson, "backup remove restore remove-backup")
        Assert.False(File.Exists(work))
    End Sub

    ''' <summary>2_4_1 keeps .doc; 3_7_3 keeps .docx of its work files and, outside Quality, the .dotx template.</summary>
    <Fact>
    Public Sub KeptExtensionStays()
        Dim kept As String() = {Make(DocumentsFolder, "w2-4-1.doc"), Make(DocumentsFolder, "w3-7-3.docx"), Make(DocumentsFolder, "研修案内のひな型.dotx")}
        ' Only restore runs, with nothing backed up. Files with these extensions survive, while
        ' the tests above show the same workers deleting the .docx and .dotx names.
        Run(New SettingsWorker2_4_1(), Mode.RepeatLesson, "restore")
        Run(New SettingsWorker3_7_3(), Mode.RepeatLesson, "restore")
        Assert.All(kept, Sub(name) Assert.True(File.Exists(name)))
    End Sub

    <Fact>
    Public Sub QualityDeletesTheTemplateOfEveryExtension()
        Dim template As String = Make(DocumentsFolder, "研修案内のひな型.dotx")
        ' Under Quality, restore deletes the template that survives in Edit mode.
        Run(New SettingsWorker3_7_3(), Mode.RepeatLesson, "restore", TestMode.Quality)
        Assert.False(File.Exists(template))
    End Sub

    ''' <summary>In RestoreCheck, 1_3_2 also copies into exercise 1_3_1's work backup (which 1_3_1's backup makes).</summary>
    <Fact>
    Public Sub RestoreCheckCopiesTheExportFor1_3_1Too()
        Make(DocumentsFolder, "作品展のお知らせ.txt")
        ' The folder is made by hand, since only 1_3_1's own backup would create it.
        Dim folder1_3_1 As String = Path.Combine(Roaming, "Zalrovan", "Mos2019", "Backup", "Work", "SettingsWorker1_3_1")
        Directory.CreateDirectory(folder1_3_1)
        Dim copy As String = Path.Combine(folder1_3_1, "作品展のお知らせ.txt")
        Run(New SettingsWorker1_3_2(), Mode.RestoreDecision, "backup")
        ' The first backup runs under Edit (Run's default), so nothing is copied there. The same
        ' backup under RestoreCheck writes the copy.
        Assert.False(File.Exists(copy))
        Run(New SettingsWorker1_3_2(), Mode.RestoreDecision, "backup", TestMode.RestoreCheck)
        Assert.True(File.Exists(copy))
    End Sub

    <Fact>
    Public Sub RegistryValuesRestoredPerMode()
        Dim worker As New SettingsWorker1_5_2()
        SetOptions(1, 1)
        Run(worker, Mode.RepeatLesson, "backup")
        SetOptions(1, 0)
        ' The two modes hold separate backups: RepeatLesson stored 1 1, and RestoreDecision stores
        ' 1 0 before remove clears the options.
        Run(worker, Mode.RestoreDecision, "backup remove")
        Run(worker, Mode.RepeatLesson, "restore")
        ' Each restore puts back the values saved in its own mode, so RepeatLesson gives 1 1 and
        ' RestoreDecision gives 1 0.
        Assert.Equal("1 1", Options())
        Run(worker, Mode.RestoreDecision, "restore")
        Assert.Equal("1 0", Options())
    End Sub

End Class
