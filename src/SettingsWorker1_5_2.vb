' Backs up and restores two Word display options, hidden text and all formatting marks, through
' WordRegistry. Backup reads both into a Values snapshot. The snapshot goes into one of two Shared
' fields chosen by RestoreMode. Restore writes the snapshot for that mode back, and
' RemoveBackupSettingsInner clears it. Being Shared, the snapshots are common to all instances of
' this class. A restore with no snapshot for its mode changes nothing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker1_5_2
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Plain holder for the two registry integers read in one backup.
    ''' </summary>
    Private Class Values
        Public ShowHiddenText As Integer
        Public ShowAllFormatting As Integer
    End Class

#Region "About backup"
    ''' <summary>
    ''' RepeatLesson snapshot; Nothing means no backup is held for that mode.
    ''' </summary>
    Private Shared _userValues As Values
    ''' <summary>
    ''' RestoreDecision snapshot, kept apart so the two modes never overwrite each other.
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

        Dim hiddenTextInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).ShowHiddenText.GetRegistoryInfo()
        Dim allFormattingInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).ShowAllFormatting.GetRegistoryInfo()

        ' Registry is read before the mode is checked, so for any other mode the snapshot is built
        ' and discarded.
        Dim currentValues As Values = New Values With {
                .ShowHiddenText = hiddenTextInfo.Value,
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
    ''' Writes 0 to both options regardless of any snapshot, and leaves both fields as they are.
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()

        Call WordRegistry(Of Integer).ShowHiddenText.SetValueToRegistry(0)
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

        ' No backup in this mode, or one already removed, leaves the registry untouched.
        If currentValues Is Nothing Then
            Return
        End If

        Call WordRegistry(Of Integer).ShowHiddenText.SetValueToRegistry(currentValues.ShowHiddenText)
        Call WordRegistry(Of Integer).ShowAllFormatting.SetValueToRegistry(currentValues.ShowAllFormatting)
    End Sub
#End Region

End Class
