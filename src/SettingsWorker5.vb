' Saves the two WordRegistry integer settings per RestoreMode in Shared fields around the base
' backup. Restore writes them back, removing the backup clears them, and RemoveSettingsInner sets
' both to 1. Restore also deletes a theme file in two places: the copy that
' FileUtility.ResourceFileInDocument resolves, and the one in the roaming Document Themes folder.
Imports System.IO
Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker5
    Inherits SettingsWorkerBase

    Private Const ThemaFileName As String = "イベント_bp.thmx"

    Protected Overrides ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode)
        Dim developerTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim accessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim value As New Values With {
                .DeveloperTools = developerTools.Value,
                .AccessVBOM = accessVBOM.Value
            }
        ' A mode other than Normal or Work keeps the old slot unchanged.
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
        ' The theme-file deletions below come after this early return, so they run only when this
        ' mode was backed up.
        If values Is Nothing Then
            Return
        End If
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(values.DeveloperTools)
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(values.AccessVBOM)

        deleteDocFile(ThemaFileName)
        deleteTargetFile(GetRoamingThemePath.FullName, ThemaFileName)
    End Sub

    ''' <summary>
    ''' Deletes the file that FileUtility.ResourceFileInDocument resolves for the bare name; a
    ''' missing file or an IOException leaves things as they are.
    ''' </summary>
    Protected Sub deleteDocFile(ByVal SubDocFileName As String)
        Dim subDocumentFile = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
        If subDocumentFile.Exists Then
            Try
                subDocumentFile.Delete()
            Catch ex As IOException
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Deletes TargetFilePath joined with SubDocFileName, here the Document Themes folder plus the
    ''' theme name; missing files are skipped and IOExceptions swallowed.
    ''' </summary>
    Protected Sub deleteTargetFile(ByVal TargetFilePath As String, ByVal SubDocFileName As String)
        Dim targetFile As New FileInfo(Path.Combine(TargetFilePath, SubDocFileName))
        If targetFile.Exists Then
            Try
                targetFile.Delete()
            Catch ex As IOException
            End Try
        End If
    End Sub
    Private Class Values
        Public DeveloperTools As Integer
        Public AccessVBOM As Integer
    End Class
    ''' <summary>
    ''' Per-mode slots separate from SettingsWorker4's, held in memory for the life of the process.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values
    ''' <summary>
    ''' "UserTemplatesに書き込みがある場合"対策
    ''' </summary>
    Private Shared Function GetRoamingThemePath() As DirectoryInfo
        ' The parent of SettingsWorker4_2_4's Theme Colors folder; nothing here checks that it
        ' exists.
        Dim roaming As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(IO.Path.Combine(roaming.FullName, "Microsoft\Templates\Document Themes"))
    End Function
End Class
