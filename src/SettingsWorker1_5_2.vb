' Sets aside and puts back the Word building blocks folder for one exercise. Backup copies the
' roaming folder into the User or Work backup root, then deletes its top-level files except
' Mogi1_Building Blocks.dotx. Restore deletes the folder's files and copies the backup's files
' back, leaving that template out. The remove hooks do nothing. Restore reads from <backup
' root>\16, the folder that backup for the same mode wrote, so backup has to run first.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 1.5.2[2018.S] 遺言書　総務
''' </summary>
Public Class SettingsWorker1_5_2
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Compared with FileInfo.Name using ordinal, case-sensitive Equals, so the name must match
    ''' exactly.
    ''' </summary>
    Private Const BuildingBlocksFileName = "Mogi1_Building Blocks.dotx"

    Protected ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        ' BuildingBlocks
        BackupBuildingBlocks(mode)
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)

    End Sub

    Protected Overrides Sub RemoveSettingsInner()

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' BuildingBlocks
        RestoreBuildingBlocks(mode)
    End Sub

    Private Sub BackupBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim dir As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                BackupDirectory(dir, IngoreBuildinBlockFileName)
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupWorkDirectory(dir, IngoreBuildinBlockFileName)
        End Select
    End Sub

    Private Sub RestoreBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim backup As DirectoryInfo = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                ' For ApplicationData\Microsoft\Document Building Blocks\1041\16, Name gives 16,
                ' the same folder name BackupDirectory copied into.
                backup = New DirectoryInfo(Path.Combine(GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))

            Case AbstractSettingsWorker.RestoreMode.Work
                backup = New DirectoryInfo(Path.Combine(GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim dir As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backup, dir, IngoreBuildinBlockFileName)
    End Sub


    ''' <summary>
    ''' Returns a path object only; the folder may not exist, which BackupDirectory and
    ''' RestoreDirectory check through Exists.
    ''' </summary>
    Friend Shared Function GetRoamingBuildingBlocksPath(subFolder As String) As DirectoryInfo
        Dim relativeFolderPath As String = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(relativeFolderPath) Then Return Nothing
        Dim dir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(dir.FullName, relativeFolderPath))
    End Function

    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If Not target.Exists Then Return

        Try
            ' Copies recursively with overwrite on, so repeating a backup merges into the existing
            ' copy instead of starting empty.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.[Error], "BackupDirectory")
        End Try

        For Each file As FileInfo In target.GetFiles()
            ' Only top-level files are deleted; the kept template and any subfolders stay in
            ' place.
            If file.Name.Equals(ignoreFileName) Then Continue For

            Try
                file.Delete()
            Catch exIO As IOException
            End Try
        Next
    End Sub

    Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If Not target.Exists Then Return

        Try
            ' Same copy as the User case, but into the Work backup root.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupWorkPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.[Error], "BackupWorkDirectory")
        End Try

        For Each file As FileInfo In target.GetFiles()
            If file.Name.Equals(ignoreFileName) Then Continue For

            Try
                file.Delete()
            Catch exIO As IOException
            End Try
        Next
    End Sub

    Private Sub RestoreDirectory(backUp As DirectoryInfo, restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
        ' Existing files are deleted first so that the CopyTo calls below, which do not overwrite,
        ' find no clashing names.
        If restoreTo.Exists Then
            For Each file As FileInfo In restoreTo.GetFiles()
                Try
                    file.Delete()
                Catch exIO As IOException
                End Try
            Next
        End If

        If backUp.Exists Then
            For Each file As FileInfo In backUp.GetFiles()
                ' The kept template is skipped here, so restore never takes it from the backup.
                If ignoreFileName.Equals(file.Name) Then Continue For
                Try
                    file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                Catch exIO As IOException
                End Try
            Next
        End If
    End Sub

End Class
