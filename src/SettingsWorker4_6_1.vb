Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Saves and restores the autosave interval and the keep-unsaved-changes registry values per mode.
''' </summary>
Public Class SettingsWorker4_6_1
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Reads both values before either slot is touched, so each snapshot holds a pair taken
    ''' together. A new snapshot replaces the earlier one for its mode, and a mode other than Normal
    ''' or Work stores nothing.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim autosaveInterval = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo()
        Dim keepUnsavedChangesInfo = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo()
        Dim value As New Values With {
                .AutosaveInterval = autosaveInterval.Value,
                .KeepUnsavedChanges = keepUnsavedChangesInfo.Value
            }
        Select Case mode
            Case RestoreMode.Normal
                _userValues = value
            Case RestoreMode.Work
                _workValues = value
        End Select
    End Sub

    ''' <summary>
    ''' After this, a restore for the mode writes 0 to both values rather than the removed snapshot.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case RestoreMode.Normal
                _userValues = Nothing
            Case RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        ' During a task both values are set to 0.
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(0)
        ' The two writes are separate calls, so if the first one throws, KeepUnsavedChanges is
        ' left as it was.
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim values As Values = Nothing
        ' A mode other than Normal or Work leaves values as Nothing, so it falls through to the
        ' zero writes below.
        Select Case mode
            Case RestoreMode.Normal
                values = _userValues
            Case RestoreMode.Work
                values = _workValues
        End Select
        ' With no backup, both values fall back to 0, the same values used during a task.
        If values Is Nothing Then
            WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(0)
            WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
            Return
        End If
        ' Writes in the same order as the fallback branch. The snapshot is not cleared, so
        ' restoring the same mode twice writes the same pair twice.
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(values.AutosaveInterval)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(values.KeepUnsavedChanges)
    End Sub

    Private Class Values
        Public AutosaveInterval As Integer
        Public KeepUnsavedChanges As Integer
    End Class
    ''' <summary>
    ''' These fields are Shared, so every instance of this worker reads and replaces the same two
    ''' snapshots.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values
End Class
