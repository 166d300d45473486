' Carries two integer settings, read and written through WordRegistry, across a session.
' BackupSettingsInner snapshots them into a shared Values object for the User or Work mode,
' RestoreSettingsInner writes that snapshot back, and RemoveBackupSettingsInner discards it.
' RemoveSettingsInner writes fixed values without touching the snapshot.
Option Explicit On
Option Strict On

Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker3_5_1
	Inherits AbstractSettingsWorker

#Region " Methods - BackupSettings "
	Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

		Dim autoSaveIntervalInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo
		Dim keepUnsavedChangesInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo
		Dim settingValues As New Values With {.AutosaveInterval = autoSaveIntervalInfo.Value, _
									   .KeepUnsavedChanges = keepUnsavedChangesInfo.Value}

		' A mode other than User or Work drops this snapshot and keeps both stored ones.
		Select Case mode
			Case AbstractSettingsWorker.RestoreMode.User
				_userValues = settingValues
			Case AbstractSettingsWorker.RestoreMode.Work
				_workValues = settingValues
		End Select
	End Sub

#End Region

#Region " Methods - RemoveBackupSettings "

	Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
		Select Case mode
			Case AbstractSettingsWorker.RestoreMode.User
				_userValues = Nothing
			Case AbstractSettingsWorker.RestoreMode.Work
				_workValues = Nothing
		End Select
	End Sub

#End Region

#Region " Methods - RemoveSettings "
	Protected Overrides Sub RemoveSettingsInner()
		WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(10)
		WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)
	End Sub

#End Region

#Region " Methods - RestoreSettings "

	Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
		Dim settingValues As Values = Nothing

		Select Case mode
			Case AbstractSettingsWorker.RestoreMode.User
				settingValues = _userValues
			Case AbstractSettingsWorker.RestoreMode.Work
				settingValues = _workValues
		End Select

		' With no snapshot for this mode, because none was taken or RemoveBackupSettingsInner
		' cleared it, the registry is left as it is.
		If settingValues Is Nothing Then
			Exit Sub
		End If

		WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(settingValues.AutosaveInterval)
		WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(settingValues.KeepUnsavedChanges)
	End Sub

#End Region

#Region " Declarations - Values "

	Private Class Values
		Public AutosaveInterval As Integer
		Public KeepUnsavedChanges As Integer

	End Class

#End Region

#Region " Fields "

	''' <summary>
	''' Shared across instances and separate from SettingsWorker3's fields; each mode holds one
	''' snapshot, replaced by each new backup.
	''' </summary>
	Private Shared _userValues As Values
	Private Shared _workValues As Values

#End Region
End Class
