' Adds four integer settings, read and written through WordRegistry, to each step of
' SettingsWorkerBase, calling the base step first in every override. A backup snapshots the
' current values into a shared Values object for the User or Work mode, and a restore writes that
' snapshot back. Removing the backup drops the snapshot, so a later restore leaves those settings
' untouched. RemoveSettings writes fixed values instead.
Option Explicit On 
Option Strict On

Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker3
	Inherits SettingsWorkerBase

#Region " Declarations "

	Private Const BuildingBlocksFileName As String = "Mogi3_Building Blocks.dotx"

#End Region

#Region " Properties "

	Protected Overrides ReadOnly Property IngoreBuildinBlockFileName() As String
		Get
			Return BuildingBlocksFileName
		End Get
	End Property

#End Region

#Region " Methods - BackupSettings "

	Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
		MyBase.BackupSettingsInner(mode)

		' These are read after the base backup has run; only the Value of each GetRegistoryInfo
		' result is kept.
		Dim autoSaveIntervalInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo
		Dim keepUnsavedChangesInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo
		Dim developerToolsInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo
		Dim accessVbomInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo

		Dim settingValues As New Values With {.AutosaveInterval = autoSaveIntervalInfo.Value, _
									   .KeepUnsavedChanges = keepUnsavedChangesInfo.Value, _
									   .DeveloperTools = developerToolsInfo.Value, _
									   .AccessVBOM = accessVbomInfo.Value}

		' Any mode other than User or Work discards this snapshot and leaves both stored ones
		' unchanged.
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
		MyBase.RemoveBackupSettingsInner(mode)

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
		MyBase.RemoveSettingsInner()

		' These are written whatever snapshot exists; a later RestoreSettingsInner with a stored
		' snapshot puts the saved values back over them.
		WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(10)
		WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)
		WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
		WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
	End Sub

#End Region

#Region " Methods - RestoreSettings "

	Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
		MyBase.RestoreSettingsInner(mode)

		Dim settingValues As Values = Nothing

		Select Case mode
			Case AbstractSettingsWorker.RestoreMode.User
				settingValues = _userValues
			Case AbstractSettingsWorker.RestoreMode.Work
				settingValues = _workValues
		End Select

		' Nothing here means no backup since the last RemoveBackupSettingsInner for this mode, or
		' an unrecognised mode, so the registry is left unchanged.
		If settingValues Is Nothing Then
			Exit Sub
		End If

		WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(settingValues.AutosaveInterval)
		WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(settingValues.KeepUnsavedChanges)
		WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(settingValues.DeveloperTools)
		WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(settingValues.AccessVBOM)
	End Sub

#End Region

#Region " Declarations - Values "

	Private Class Values
		Public AutosaveInterval As Integer
		Public KeepUnsavedChanges As Integer
		Public DeveloperTools As Integer
		Public AccessVBOM As Integer
	End Class

#End Region

#Region " Fields "

	''' <summary>
	''' These fields are Shared, so the snapshot taken through one instance is the one any other
	''' instance restores; each mode has one slot, and a second backup replaces the first.
	''' </summary>
	Private Shared _userValues As Values
	Private Shared _workValues As Values

#End Region
End Class
