' Backs up and restores Word's show-all-formatting option through WordRegistry. Backup stores the
' value in one of two Shared snapshots chosen by RestoreMode. Restore writes that snapshot back,
' and RemoveBackupSettingsInner clears it. Because the fields are Shared, all instances see the
' same snapshots. A restore with no snapshot for its mode does nothing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2_5_2
Inherits AbstractSettingsWorker

''' <summary>
''' Holds the single registry integer captured at backup time.
''' </summary>
Private Class Values
    Public ShowAllFormatting As Integer
End Class

#Region "About backup"
''' <summary>
''' RepeatLesson snapshot; Nothing means nothing to restore.
''' </summary>
Private Shared _userValues As Values
''' <summary>
''' RestoreDecision snapshot, separate so the two modes keep independent values.
''' </summary>
Private Shared _workValues As Values
#End Region

#Region "About restore"
#End Region


#Region "Interface"
''' <summary>
''' Backup Retrieve the information value of the target registry.
''' </summary>
''' <param name="mode"></param>
Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)

    Dim allFormattingInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).ShowAllFormatting.GetRegistoryInfo()

    ' Built before the mode is checked, so other modes read the registry and drop the result.
    Dim currentValues As Values = New Values With {
            .ShowAllFormatting = allFormattingInfo.Value
            }
    Select Case mode
        Case RestoreMode.RepeatLesson
            _userValues = currentValues
        Case RestoreMode.RestoreDecision
            _workValues = currentValues
    End Select

End Sub

Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    Select Case mode
        Case RestoreMode.RepeatLesson
            _userValues = Nothing
        Case RestoreMode.RestoreDecision
            _workValues = Nothing
    End Select
End Sub

''' <summary>
''' Sets the option to 0 without touching either snapshot.
''' </summary>
Protected Overrides Sub RemoveSettingsInner()

    Call WordRegistry(Of Integer).ShowAllFormatting.SetValueToRegistry(0)
End Sub

''' <summary>
''' restore target registry information and value.
''' </summary>
''' <param name="mode"></param>
Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)

    Dim currentValues As Values = Nothing

    Select Case mode
        Case RestoreMode.RepeatLesson
            currentValues = _userValues
        Case RestoreMode.RestoreDecision
            currentValues = _workValues
    End Select

    ' Guards against restoring before a backup or after RemoveBackupSettingsInner cleared it.
    If currentValues Is Nothing Then
        Return
    End If

    Call WordRegistry(Of Integer).ShowAllFormatting.SetValueToRegistry(currentValues.ShowAllFormatting)
End Sub
#End Region

End Class
