Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Saves and restores the VBAWarnings registry value per mode.
''' </summary>
Public Class SettingsWorker4_3_1
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Stores a snapshot of the current VBAWarnings value in the slot for the mode. It replaces any
    ''' earlier snapshot for that mode, and a mode other than Normal or Work stores nothing.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim vbaWarningsInfo = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()
        Dim currentValues As New Values With {
                .VBAWarnings = vbaWarningsInfo.Value
            }
        Select Case mode
            Case RestoreMode.Normal
                _userValues = currentValues
            Case RestoreMode.Work
                _workValues = currentValues
        End Select
    End Sub

    ''' <summary>
    ''' Once this slot is cleared, the next restore for the mode writes the fallback value instead
    ''' of the old snapshot.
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
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim values As Values = Nothing
        ' A mode other than Normal or Work leaves values as Nothing, so it also takes the fallback
        ' branch below.
        Select Case mode
            Case RestoreMode.Normal
                values = _userValues
            Case RestoreMode.Work
                values = _workValues
        End Select
        ' With no backup, the value falls back to 2, the same value used during a task.
        If values Is Nothing Then
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
            Return
        End If
        ' The snapshot stays in its slot after this write, so the mode can be restored again until
        ' its backup is removed.
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(values.VBAWarnings)
    End Sub

    Private Class Values
        Public VBAWarnings As Integer
    End Class
    ''' <summary>
    ''' These fields are Shared, so there is one snapshot per mode for the whole process, not one
    ''' per worker instance.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values
End Class
