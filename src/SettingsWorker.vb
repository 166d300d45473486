' Three settings workers, each filling in the backup, restore and remove hooks of
' AbstractSettingsWorker. SettingsWorker2_7_1 handles one Word registry value: backup stores it in
' a shared slot for each mode, restore writes it back, and remove writes 2. SettingsWorker2_4_4
' and SettingsWorker2_4_3 differ only in the template they keep. Backup copies the roaming
' building blocks folder into the User or Work backup root, then deletes the folder's files except
' that template. Restore empties the folder and copies the backup's files back, leaving the
' template out. A restore for a mode relies on that mode's backup having run first.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 2.7.1.1004 [2018.I2] 株主総会　論理
''' </summary>
Public Class SettingsWorker2_7_1
    Inherits AbstractSettingsWorker

    Private Class Values
        Public VBAWarnings As Integer
    End Class
    ''' <summary>
    ''' Shared fields, so every instance of this class sees the same snapshots. One slot per mode
    ''' lets a User and a Work backup exist together, and Nothing means no backup is held for that
    ''' mode.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' The registry is read before the mode is checked, so for a mode other than User or Work
        ' the value is read and then dropped by Case Else.
        Dim vBAWarningsInfo = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()
        Dim values As New Values() With {
                .VBAWarnings = vBAWarningsInfo.Value
            }
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = values
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = values
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Clearing the slot makes a later RestoreSettingsInner for this mode return without touching
    ''' the registry.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
            Case Else
                Return
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        ' Writes the fixed value 2 whatever was backed up; the snapshots are kept, so a later
        ' restore can still apply the saved value.
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim values As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                values = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                values = _workValues
            Case Else
                Return
        End Select
        ' Nothing means no backup was taken for this mode or it was cleared by
        ' RemoveBackupSettingsInner, and the registry is then left as it is.
        If values Is Nothing Then Return
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(values.VBAWarnings)
    End Sub

End Class

''' <summary>
''' 2.4.4.1041 [2018.S] マンションライフ　産業
''' </summary>
Public Class SettingsWorker2_4_4
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Template that stays in the roaming folder during backup and is skipped when files are copied
    ''' back; names are compared exactly and case-sensitively.
    ''' </summary>
    Private Const BuildingBlocksFileName = "Mogi2_Building Blocks.dotx"

    Protected ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    ''' <summary>
    ''' Backup and restore touch only the building blocks folder; the two remove hooks below are
    ''' empty, so nothing is reset here.
    ''' </summary>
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
        ' Only User and Work assign backup; for any other mode it is still Nothing when passed to
        ' RestoreDirectory.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                ' Backup root joined with the source folder's last segment: for
                ' ApplicationData\Microsoft\Document Building Blocks\1041\16 the name is 16, the
                ' same folder BackupDirectory copied into.
                backup = New DirectoryInfo(Path.Combine(GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))

            Case AbstractSettingsWorker.RestoreMode.Work
                backup = New DirectoryInfo(Path.Combine(GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim dir As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backup, dir, IngoreBuildinBlockFileName)
    End Sub


    ''' <summary>
    ''' Builds the roaming path from ApplicationData plus a fixed relative path ending in subFolder.
    ''' The directory is neither created nor checked, so callers test Exists.
    ''' </summary>
    Friend Shared Function GetRoamingBuildingBlocksPath(subFolder As String) As DirectoryInfo
        Dim relativeFolderPath As String = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(relativeFolderPath) Then Return Nothing
        Dim dir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(dir.FullName, relativeFolderPath))
    End Function

    ''' <summary>
    ''' Copies the whole tree, subfolders included, into the backup root under the folder's own
    ''' name, then deletes the folder's top-level files except ignoreFileName. The copy comes first
    ''' so each file is in the backup before it is removed.
    ''' </summary>
    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If Not target.Exists Then Return

        Try
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.Error, "BackupDirectory")
        End Try

        For Each file As FileInfo In target.GetFiles()
            If file.Name.Equals(ignoreFileName) Then Continue For

            Try
                ' A file whose delete raises IOException stays in the folder, and the loop moves
                ' on.
                file.Delete()
            Catch exIO As IOException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same steps as BackupDirectory, but the copy goes under the Work backup root, keeping User
    ''' and Work backups apart.
    ''' </summary>
    Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If Not target.Exists Then Return

        Try
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupWorkPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.Error, "BackupWorkDirectory")
        End Try

        For Each file As FileInfo In target.GetFiles()
            If file.Name.Equals(ignoreFileName) Then Continue For

            Try
                file.Delete()
            Catch exIO As IOException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Replaces the folder's top-level files with the backup's. All current files are deleted,
    ''' ignoreFileName included, then every backup file except ignoreFileName is copied in;
    ''' subfolders are not touched.
    ''' </summary>
    Private Sub RestoreDirectory(backUp As DirectoryInfo, restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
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
                If ignoreFileName.Equals(file.Name) Then Continue For
                Try
                    ' CopyTo does not overwrite, so a file left behind by a failed delete raises
                    ' IOException and keeps its current content. If restoreTo does not exist,
                    ' DirectoryNotFoundException (an IOException) skips each copy.
                    file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                Catch exIO As IOException
                End Try
            Next
        End If
    End Sub

End Class

''' <summary>
''' Same flow as SettingsWorker2_4_4 with a different kept template, so any change to the file
''' handling has to be made in both classes.
''' </summary>
Public Class SettingsWorker2_4_3
    Inherits AbstractSettingsWorker


    Private Const BuildingBlocksFileName = "Built-In Building Blocks.dotx"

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
                backup = New DirectoryInfo(Path.Combine(GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))

            Case AbstractSettingsWorker.RestoreMode.Work
                backup = New DirectoryInfo(Path.Combine(GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim dir As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backup, dir, IngoreBuildinBlockFileName)
    End Sub


    Friend Shared Function GetRoamingBuildingBlocksPath(subFolder As String) As DirectoryInfo
        Dim relativeFolderPath As String = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(relativeFolderPath) Then Return Nothing
        Dim dir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(dir.FullName, relativeFolderPath))
    End Function

    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If Not target.Exists Then Return

        Try
            ' Overwrite is True, so a repeated backup merges into the existing copy: matching
            ' names are replaced, and files no longer in the source remain in the backup.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.Error, "BackupDirectory")
        End Try

        For Each file As FileInfo In target.GetFiles()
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
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(Me.GetBackupWorkPath.FullName, target.Name), True)
        Catch exIO As IOException
            LogUtility.WriteException(exIO, TraceEventType.Error, "BackupWorkDirectory")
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
                If ignoreFileName.Equals(file.Name) Then Continue For
                Try
                    file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                Catch exIO As IOException
                End Try
            Next
        End If
    End Sub

End Class
