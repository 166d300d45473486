' Backs up and restores a per-user building-blocks folder below the roaming application-data
' directory. BackupBuildingBlocks resolves the folder through GetRoamingBuildingBlocksPath("16")
' and copies it into the user or work backup root that the mode selects. It then deletes the
' folder's top-level files except the one named by IngoreBuildinBlockFileName.
' RestoreBuildingBlocks rebuilds the matching backup location from the folder's Name, empties the
' live folder and copies the saved files back, skipping that same name.
Option Explicit On
Option Strict On

Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2_4_1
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
	''' Name of the only file left in the live folder by a backup's clearing and never copied back
	''' on restore; it is matched case-sensitively against FileInfo.Name.
	''' </summary>
	Protected ReadOnly Property IngoreBuildinBlockFileName() As String
		Get
			Return BuildingBlocksFileName
		End Get
	End Property

#End Region

#Region " Inherits Methods - BackupSettings "

	Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)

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

	End Sub

#End Region

#Region " My Methods - BuildingBlocks "

	Private Sub BackupBuildingBlocks(ByVal mode As RestoreMode)
		' The folder's Name is "16", so the backup lands in the 16 subfolder of the chosen backup
		' root, which is where RestoreBuildingBlocks reads from.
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

		' Precondition: mode is User or Work; for any other value bupBBPath is still Nothing when
		' RestoreDirectory reads backUp.Exists.
		RestoreDirectory(bupBBPath, targetBBPath, IngoreBuildinBlockFileName)

	End Sub

	''' <summary>
	''' Locate roaming path for Word
	''' C:\Users\[UserName]\AppData\Roaming\Microsoft\Document Building Blocks\1041\
	'''     [subFolder]\Building Blocks.dotx
	''' </summary>
	''' <returns>Path by DirectoryInfo</returns>
	Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As System.IO.DirectoryInfo
		' With subFolder "16" the relative path ends in \16 and is appended to the current user's
		' ApplicationData folder; whether that folder exists is not checked here.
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
				My.Computer.FileSystem.CopyDirectory(target.FullName, System.IO.Path.Combine(GetBackupPath.FullName, target.Name), True)
			Catch ex As System.IO.IOException
				LogUtility.WriteException(ex, TraceEventType.Error, "BackupDirectory")
			End Try

			' GetFiles lists only top-level files, so subfolders survive the clearing; with two
			' files, one of them the ignored name, only the other is deleted.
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
			' Every live file is deleted first, the ignored one included, and the copy loop below
			' skips that name, so a restore leaves it absent.
			For Each file As System.IO.FileInfo In restoreTo.GetFiles()
				Try
					file.Delete()
				Catch ex As System.IO.IOException

				End Try
			Next
		End If

		If backUp.Exists Then
			For Each file As System.IO.FileInfo In backUp.GetFiles()

				If ignoreFileName.Equals(file.Name) Then Continue For

				Try
					' CopyTo does not overwrite, so a live file whose deletion failed above makes
					' this copy throw and keeps its old contents; a missing restoreTo folder
					' raises DirectoryNotFoundException, which is an IOException and is caught the
					' same way.
					file.CopyTo(System.IO.Path.Combine(restoreTo.FullName, file.Name))
				Catch ex As System.IO.IOException

				End Try
			Next
		End If
	End Sub

#End Region

End Class
