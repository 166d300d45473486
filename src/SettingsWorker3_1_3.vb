' Backs up and restores the document building-blocks folder under the roaming application-data
' path, into a Normal or a Work backup slot chosen by RestoreMode. On backup, the folder is copied
' into the backup root, and then its top-level files are cleared except the built-in blocks
' template. On restore, the folder is cleared and the backed-up files are copied back, skipping
' that template. Both sides locate the folder through GetRoamingBuildingBlocksPath with the same
' subfolder, so the backup copy is found by the folder's name. The removal steps do nothing, and
' IOExceptions from copies and deletes are logged or swallowed.
Imports System.IO
Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker3_1_3
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' File name that backup leaves in the live folder and restore never copies back; matched by
    ''' exact, case-sensitive ordinal comparison.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

    Protected ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)
        '組み込み文書ブロック backup
        BackupBuildingBlocks(mode)
    End Sub

    ''' <summary>
    ''' No removal work: this worker has no fields, only the files in the backup folders.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)

    End Sub

    Protected Overrides Sub RemoveSettingsInner()

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)
        'document building blocks restore
        RestoreBuildingBlocks(mode)
    End Sub

    Private Sub BackupBuildingBlocks(mode As RestoreMode)
        Dim target As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        Select Case mode
            Case RestoreMode.Normal
                BackupDirectory(target, IngoreBuildinBlockFileName)
            Case RestoreMode.Work
                BackupWorkDirectory(target, IngoreBuildinBlockFileName)
        End Select
    End Sub

    Private Sub RestoreBuildingBlocks(mode As RestoreMode)
        Dim backup As DirectoryInfo = Nothing
        Select Case mode
            Case RestoreMode.Normal
                ' The backup location mirrors BackupDirectory: the root plus the live folder's
                ' last name, so subfolder "16" gives <Normal backup root>\16.
                backup = New DirectoryInfo(IO.Path.Combine(GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case RestoreMode.Work
                backup = New DirectoryInfo(IO.Path.Combine(GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim restoreTo As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backup, restoreTo, IngoreBuildinBlockFileName)
    End Sub

    ''' <summary>
    ''' Builds %APPDATA%\Microsoft\Document Building Blocks\1041\&lt;subFolder&gt;, for example
    ''' ...\1041\16. The folder may not exist, so callers check Exists.
    ''' </summary>
    Friend Shared Function GetRoamingBuildingBlocksPath(subFolder As String) As DirectoryInfo
        Dim relativeFolderPath As String = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(relativeFolderPath) Then
            Return Nothing
        End If
        Dim roaming As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(IO.Path.Combine(roaming.FullName, relativeFolderPath))
    End Function

    Private Sub BackupDirectory(target As DirectoryInfo, ignoreFileName As String)
        If target.Exists Then
            Try
                ' The copy overwrites the files of an earlier backup. A failure is only logged,
                ' and the deletions below still run.
                My.Computer.FileSystem.CopyDirectory(target.FullName, IO.Path.Combine(GetBackupPath.FullName, target.Name), True)
            Catch ex As IOException
                LogUtility.WriteException(ex, TraceEventType.Error, "BackupDirectory")
            End Try
            ' Empties the live folder's top level except the ignored file. GetFiles does not
            ' descend, so subfolders stay, and a file that cannot be deleted is simply left.
            For Each file As FileInfo In target.GetFiles()
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    file.Delete()
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same steps as BackupDirectory, but copies into GetBackupWorkPath's folder, and a failed copy
    ''' is logged under its own tag before the deletions run.
    ''' </summary>
    Private Sub BackupWorkDirectory(target As DirectoryInfo, ignoreFileName As String)
        If target.Exists Then
            Try
                My.Computer.FileSystem.CopyDirectory(target.FullName, IO.Path.Combine(GetBackupWorkPath.FullName, target.Name), True)
            Catch ex As IOException
                LogUtility.WriteException(ex, TraceEventType.Error, "BackupWorkDirectory")
            End Try
            For Each file As FileInfo In target.GetFiles()
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    file.Delete()
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

    Private Sub RestoreDirectory(backUp As DirectoryInfo, restoreTo As DirectoryInfo, ignoreFileName As String)
        ' Clears every top-level file at the destination first, so files created since the backup
        ' do not survive, and CopyTo below, which does not overwrite, meets no existing names.
        If restoreTo.Exists Then
            For Each file As FileInfo In restoreTo.GetFiles()
                Try
                    file.Delete()
                Catch ex As IOException
                End Try
            Next
        End If
        ' A missing backup folder leaves the destination with no top-level files. Otherwise each
        ' backed-up file except the ignored template is copied, and per-file IOExceptions are
        ' swallowed.
        If backUp.Exists Then
            For Each file As FileInfo In backUp.GetFiles()
                If ignoreFileName.Equals(file.Name) Then
                    Continue For
                End If
                Try
                    file.CopyTo(IO.Path.Combine(restoreTo.FullName, file.Name))
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

End Class
