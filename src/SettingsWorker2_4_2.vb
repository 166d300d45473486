' Saves and restores a per-user building-blocks folder below the roaming application-data
' directory. BackupSettingsInner passes its mode to BackupBuildingBlocks, which copies the folder
' from GetRoamingBuildingBlocksPath("16") into the user or work backup root. It then deletes the
' folder's top-level files except the one named by IngoreBuildinBlockFileName.
' RestoreSettingsInner passes its mode to RestoreBuildingBlocks, which empties the live folder and
' copies the saved files back, skipping that name. The backup location is rebuilt from the folder
' name rather than stored, so a restore reads whatever the last backup in the same mode left
' there.
Option Explicit On
Option Strict On

Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2_4_2
	Inherits AbstractSettingsWorker

#Region " Declarations "

	'===================================================================
	' BuildingBlocks
	'===================================================================

	'** 規定ファイル名
	Private Const BuildingBlocksFileName As String = "Mogi2_Building Blocks.dotx"

#End Region

#Region " Properties "

	''' <summary>
	''' The one file that the post-backup clearing keeps in place and that a restore leaves out; the
	''' comparison is ordinal and case-sensitive.
	''' </summary>
	Protected ReadOnly Property IngoreBuildinBlockFileName() As String
		Get
			Return BuildingBlocksFileName
		End Get
	End Property

#End Region

#Region " Inherits Methods - BackupSettings "

	''' <summary>
	''' Apart from the ignored file, this step empties the live building-blocks folder, so its
	''' contents come back only through RestoreSettingsInner with the same mode.
	''' </summary>
	Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)

		'** 文書作成ブロック
		BackupBuildingBlocks(mode)

	End Sub

#End Region

#Region " Inherits Methods - RemoveBackupSettings "

	Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)

	End Sub

#End Region

#Region " Inherits Methods - RemoveSettings "

	Protected Overrides Sub RemoveSettingsInner()

	End Sub

#End Region

#Region " Inherits Methods - RestoreSettings "

	Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)

		'** 文書作成ブロック
		RestoreBuildingBlocks(mode)

	End Sub

#End Region

#Region " My Methods - BuildingBlocks "

	Private Sub BackupBuildingBlocks(ByVal mode As RestoreMode)
		' Because target.Name is "16", backup and restore both address the 16 subfolder of the
		' backup root.
		Dim target As System.IO.DirectoryInfo = GetRoamingBuildingBlocksPath("16")

		Select Case mode
			Case RestoreMode.User
				BackupDirectory(target, IngoreBuildinBlockFileName)
			Case RestoreMode.Work
				BackupWorkDirectory(target, IngoreBuildinBlockFileName)
		End Select

	End Sub

	Private Sub RestoreBuildingBlocks(ByVal mode As RestoreMode)
		Dim bupBBPath As System.IO.DirectoryInfo = Nothing

		Select Case mode
			Case RestoreMode.User
				bupBBPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
			Case RestoreMode.Work
				bupBBPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
		End Select

		Dim targetBBPath As System.IO.DirectoryInfo = GetRoamingBuildingBlocksPath("16")

		' mode must be User or Work; any other value leaves bupBBPath as Nothing, and
		' RestoreDirectory then fails on backUp.Exists.
		RestoreDirectory(bupBBPath, targetBBPath, IngoreBuildinBlockFileName)

	End Sub

	''' <summary>
	''' Locate roaming path for Word
	''' C:\Users\[UserName]\AppData\Roaming\Microsoft\Document Building Blocks\1041\
	'''     [subFolder]\Building Blocks.dotx
	''' </summary>
	''' <returns>Path by DirectoryInfo</returns>
	Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As System.IO.DirectoryInfo
		' Path.Combine appends this relative path, which ends in the given subfolder, to the
		' ApplicationData folder; BackupDirectory, BackupWorkDirectory and RestoreDirectory test
		' for existence later.
		Dim relativePath As String = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)

		If String.IsNullOrEmpty(relativePath) Then
			Return Nothing
		Else
			Dim roaming As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData))
			Return New System.IO.DirectoryInfo(System.IO.Path.Combine(roaming.FullName, relativePath))
		End If
	End Function

	''' <summary>
	''' ディレクトリをまるごとバックアップします。
	''' </summary>
	Private Sub BackupDirectory(ByVal target As System.IO.DirectoryInfo, ByVal ignoreFileName As String)
		If target.Exists Then
			Try
				' The copy overwrites a file of the same name from an earlier backup. A failure is
				' only logged, and the clearing below still runs.
				My.Computer.FileSystem.CopyDirectory(target.FullName, System.IO.Path.Combine(GetBackupPath.FullName, target.Name), True)
			Catch ex As System.IO.IOException
				LogUtility.WriteException(ex, TraceEventType.Error, "BackupDirectory")
			End Try

			For Each file As System.IO.FileInfo In target.GetFiles()

				If file.Name.Equals(ignoreFileName) Then Continue For

				Try
					file.Delete()
				Catch ex As System.IO.IOException
					'' 削除出来なければ保留
				End Try
			Next
		End If
	End Sub

	''' <summary>
	''' Same steps as BackupDirectory, but the copy goes under GetBackupWorkPath and failures are
	''' logged with the BackupWorkDirectory label.
	''' </summary>
	Private Sub BackupWorkDirectory(ByVal target As System.IO.DirectoryInfo, ByVal ignoreFileName As String)
		If target.Exists Then
			Try
				My.Computer.FileSystem.CopyDirectory(target.FullName, System.IO.Path.Combine(GetBackupWorkPath.FullName, target.Name), True)
			Catch ex As System.IO.IOException
				LogUtility.WriteException(ex, TraceEventType.Error, "BackupWorkDirectory")
			End Try

			For Each file As System.IO.FileInfo In target.GetFiles()

				If file.Name.Equals(ignoreFileName) Then Continue For

				Try
					file.Delete()
				Catch ex As System.IO.IOException
					'' 削除出来なければ保留
				End Try
			Next
		End If
	End Sub

	''' <summary>
	''' ディレクトリをまるごと書き戻します。
	''' </summary>
	Private Sub RestoreDirectory(ByVal backUp As System.IO.DirectoryInfo, ByVal restoreTo As System.IO.DirectoryInfo, ByVal ignoreFileName As String)
		If restoreTo.Exists Then
			' Deleting first lets the non-overwriting CopyTo below succeed; a file that cannot be
			' deleted keeps its old contents, because its copy then throws and is swallowed.
			For Each file As System.IO.FileInfo In restoreTo.GetFiles()
				Try
					file.Delete()
				Catch ex As System.IO.IOException

				End Try
			Next
		End If

		If backUp.Exists Then
			For Each file As System.IO.FileInfo In backUp.GetFiles()

				' The ignored file was deleted from the live folder above, so skipping it here
				' leaves it absent after the restore.
				If ignoreFileName.Equals(file.Name) Then Continue For

				Try
					file.CopyTo(System.IO.Path.Combine(restoreTo.FullName, file.Name))
				Catch ex As System.IO.IOException

				End Try
			Next
		End If
	End Sub

#End Region

End Class
