' Extends SettingsWorkerBase's backup and restore with two integer registry settings reached
' through WordRegistry, DeveloperTools and AccessVBOM. Backup reads both after the base step and
' stores them in a slot per mode. Restore writes that slot back, removing the backup clears it,
' and RemoveSettingsInner sets both to 1. The slots are Shared, so every instance sees the same
' saved values, and they live only in memory.
Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker4
    Inherits SettingsWorkerBase

    Private Const BuildingBlocksFileName As String = "Mogi4_Building Blocks.dotx"

    Protected Overrides ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode)
        Dim developerTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim accessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        ' Values are captured after the base backup runs; a mode other than Normal or Work stores
        ' nothing.
        Dim value As New Values With {
                .DeveloperTools = developerTools.Value,
                .AccessVBOM = accessVBOM.Value
            }
        Select Case mode
            Case RestoreMode.Normal
                _userValues = value
            Case RestoreMode.Work
                _workValues = value
        End Select
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RemoveBackupSettingsInner(mode)
        Select Case mode
            Case RestoreMode.Normal
                _userValues = Nothing
            Case RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        MyBase.RemoveSettingsInner()
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RestoreSettingsInner(mode)
        Dim values As Values = Nothing
        Select Case mode
            Case RestoreMode.Normal
                values = _userValues
            Case RestoreMode.Work
                values = _workValues
        End Select
        ' No saved slot for this mode, for example on a restore with no prior backup or after
        ' RemoveBackupSettingsInner, leaves the registry untouched.
        If values Is Nothing Then
            Return
        End If
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(values.DeveloperTools)
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(values.AccessVBOM)
    End Sub

    Private Class Values
        Public DeveloperTools As Integer
        Public AccessVBOM As Integer
    End Class
    ''' <summary>
    ''' One saved copy per mode for the whole process, held in memory only.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values
End Class
