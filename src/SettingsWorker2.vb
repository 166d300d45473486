' Extends SettingsWorkerBase with two Word registry values and a theme file. Each hook runs the
' base class's version first and then handles the registry. Backup stores both values in a shared
' slot for each mode, and remove writes 1 to both. Restore writes the stored values back and
' deletes the theme file from two places.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker2
    Inherits SettingsWorkerBase

    Private Class Values
        Public AccessVBOM As Integer
        Public DeveloperTools As Integer
    End Class
    ''' <summary>
    ''' Shared across instances; Nothing means no snapshot is held for that mode.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    Private Const ThemaFileName = "株主総会_bp.thmx"
    Private Const BuildingBlocksFileName = "Mogi2_Building Blocks.dotx"

    ''' <summary>
    ''' Overrides the base property, so base code that reads it gets this class's template name.
    ''' </summary>
    Protected Overrides ReadOnly Property IngoreBuildinBlockFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)


        ' BuildingBlocks
        MyBase.BackupSettingsInner(mode)

        ' Registry
        Dim accessVBOMInfo = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim developerTabValueInfo = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()

        Dim values As New Values() With {
                .AccessVBOM = accessVBOMInfo.Value,
                .DeveloperTools = developerTabValueInfo.Value
            }

        ' With no Case Else, a mode other than User or Work reads the registry but stores nothing.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = values
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = values
        End Select
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RemoveBackupSettingsInner(mode)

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
        MyBase.RemoveSettingsInner()

        ' Registry
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
        ' Both values are set to 1 regardless of what was backed up; the snapshots remain, so a
        ' later restore can still apply them.
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
    End Sub


    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

        MyBase.RestoreSettingsInner(mode)

        Dim values As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                values = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                values = _workValues
        End Select
        ' With no snapshot, such as after RemoveBackupSettingsInner or for a mode other than User
        ' or Work, this returns before writing the registry, so the theme file is not deleted
        ' either.
        If values Is Nothing Then Return


        ' Registry
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(values.AccessVBOM)
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(values.DeveloperTools)

        ' Theme
        ' The theme file is removed both where FileUtility.ResourceFileInDocument places it
        ' and from the roaming theme folder. A file that cannot be deleted is left as it is.
        Me.deleteDocFile(ThemaFileName)
        Me.deleteTargetFile(GetRoamingThemePath.FullName, ThemaFileName)

    End Sub

    ''' <summary>
    ''' Missing files are skipped by the Exists check; only IOException is swallowed, so other
    ''' delete errors reach the caller.
    ''' </summary>
    Protected Sub deleteDocFile(ByVal SubDocFileName As String)
        Dim fileInDocument = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
        If fileInDocument.Exists Then
            Try
                fileInDocument.Delete()
            Catch exIO As IOException
            End Try
        End If
    End Sub

    Protected Sub deleteTargetFile(ByVal TargetFilePath As String, ByVal SubDocFileName As String)
        ' For the theme this resolves to ApplicationData\Microsoft\Templates\Document Themes\
        ' followed by the file name.
        Dim file As New FileInfo(Path.Combine(TargetFilePath, SubDocFileName))
        If file.Exists Then
            Try
                file.Delete()
            Catch exIO As IOException
            End Try
        End If
    End Sub

    Private Shared Function GetRoamingThemePath() As DirectoryInfo
        Dim dir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(dir.FullName, "Microsoft\Templates\Document Themes"))
    End Function

End Class
