' Backs up and restores the current user's My Data Sources folder inside the Personal special
' folder. BackupSettingsInner hands its mode to BackupMyDataSources, which copies the whole folder
' into the user or work backup root and then clears its top-level files. RestoreSettingsInner
' hands its mode to RestoreMyDataSources, which empties the live folder and copies the saved files
' back. Both sides reach the same backup location by combining the backup root with the folder's
' Name.
Option Explicit On
Option Strict On

Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker3_1_4
	Inherits AbstractSettingsWorker

#Region " Declarations "

	'** 規定ファイル名
	Private Const MdbFileName As String = "配布先.mdb"

#End Region

#Region " Inherits Methods - BackupSettings "

	Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)

		' Select Queryに登録されたデータソースの一覧
		BackupMyDataSources(mode)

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

		' Select Queryに登録されたデータソースの一覧
		RestoreMyDataSources(mode)

	End Sub

#End Region

#Region " My Methods - Create Data Source "

	Private Sub BackupMyDataSources(ByVal mode As RestoreMode)

		' The path is resolved once for both modes; only the destination root differs between
		' BackupDirectory and BackupWorkDirectory.
		Dim targetMyDataSourcesPath As System.IO.DirectoryInfo = GetMyDataSourcesPath()

		Select Case mode
			Case RestoreMode.User
				BackupDirectory(targetMyDataSourcesPath, "")
			Case RestoreMode.Work
				BackupWorkDirectory(targetMyDataSourcesPath, "")
		End Select

	End Sub

	''' <summary>
	''' Select Query に登録されたデータソースの一覧
	''' </summary>
	Private Sub RestoreMyDataSources(ByVal mode As RestoreMode)
		Dim bupMyDataSourcesPath As System.IO.DirectoryInfo = Nothing

		Select Case mode
			Case RestoreMode.User
				' The folder's Name is "My Data Sources", so the backup is read from that
				' subfolder of the chosen root, which is where the backup helpers copied it.
				bupMyDataSourcesPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(Me.GetBackupPath.FullName, GetMyDataSourcesPath.Name))
			Case RestoreMode.Work
				bupMyDataSourcesPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(Me.GetBackupWorkPath.FullName, GetMyDataSourcesPath.Name))
		End Select

		Dim targetMyDataSourcesPath As System.IO.DirectoryInfo = GetMyDataSourcesPath()

		' Precondition: mode is User or Work; otherwise bupMyDataSourcesPath is Nothing and
		' RestoreDirectory fails when it reads backUp.Exists.
		RestoreDirectory(bupMyDataSourcesPath, targetMyDataSourcesPath, "")
	End Sub

	''' <summary>
	''' Locate My Data Sources path
	''' C:\Users\[UserName]\Documents\My Data Sources
	''' </summary>
	''' <returns>Path by DirectoryInfo</returns>
	Friend Shared Function GetMyDataSourcesPath() As System.IO.DirectoryInfo
		' This only builds the path; the backup and restore helpers check later whether the folder
		' exists.
		Dim personal As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal))
		Return New System.IO.DirectoryInfo(System.IO.Path.Combine(personal.FullName, "My Data Sources"))
	End Function

	''' <summary>
	''' ディレクトリをまるごとバックアップします。
	''' </summary>
	Private Sub BackupDirectory(ByVal target As System.IO.DirectoryInfo, ByVal ignoreFileName As String)
		If target.Exists Then
			Try
				' An existing copy at the destination is overwritten. A failed copy is logged, and
				' the folder is still cleared below.
				My.Computer.FileSystem.CopyDirectory(target.FullName, System.IO.Path.Combine(Me.GetBackupPath.FullName, target.Name), True)
			Catch ex As System.IO.IOException
				LogUtility.WriteException(ex, TraceEventType.Error, "BackupDirectory")
			End Try

			' Only top-level files are deleted; subfolders of the data-sources folder stay in
			' place after a backup.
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
	''' Same as BackupDirectory except that the copy goes under GetBackupWorkPath and errors are
	''' logged with the BackupWorkDirectory label.
	''' </summary>
	Private Sub BackupWorkDirectory(ByVal target As System.IO.DirectoryInfo, ByVal ignoreFileName As String)
		If target.Exists Then
			Try
				My.Computer.FileSystem.CopyDirectory(target.FullName, System.IO.Path.Combine(Me.GetBackupWorkPath.FullName, target.Name), True)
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
			' The live folder is emptied first because CopyTo below does not overwrite; a file
			' whose deletion fails keeps its current contents, since the copy onto it then throws
			' and is swallowed.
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
					' If restoreTo does not exist, each CopyTo throws DirectoryNotFoundException,
					' which is an IOException and is caught here, so no file is restored.
					file.CopyTo(System.IO.Path.Combine(restoreTo.FullName, file.Name))
				Catch ex As System.IO.IOException

				End Try
			Next
		End If
	End Sub

#End Region

End Class
