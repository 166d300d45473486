' Saves and restores one theme-colors file in the roaming Microsoft\Templates\Document
' Themes\Theme Colors folder by copying it to or from a backup folder chosen by RestoreMode.
' GetThemeFileInfo builds the live path and is Friend Shared, so it can be called without an
' instance. The removal steps do nothing.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core

Public Class SettingsWorker4_2_4
    Inherits AbstractSettingsWorker
    Private Const ThemeFileName As String = "理事会.xml"

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

        ' Only Normal and Work assign getBackupFolder, and every path below is built from it.
        Dim getBackupFolder As AbstractSettingsWorker.GetBackupPathMethod = Nothing
        Select Case mode
            Case RestoreMode.Normal
                getBackupFolder = AddressOf GetBackupPath
            Case RestoreMode.Work
                getBackupFolder = AddressOf GetBackupWorkPath
        End Select
        Try
            Dim src = GetThemeFileInfo()
            Dim backup As New FileInfo(IO.Path.Combine(getBackupFolder().FullName, src.Name))
            ' The old copy is deleted first because FileInfo.CopyTo without overwrite throws if
            ' the target exists. If the live file is missing, the old backup is still removed, so
            ' a later restore leaves no theme file.
            If backup.Exists Then
                backup.Delete()
            End If
            If src.Exists Then
                src.CopyTo(backup.FullName)
            End If
        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "themefile backup")
        End Try
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim getBackupFolder As AbstractSettingsWorker.GetBackupPathMethod = Nothing
        Select Case mode
            Case RestoreMode.Normal
                getBackupFolder = AddressOf GetBackupPath
            Case RestoreMode.Work
                getBackupFolder = AddressOf GetBackupWorkPath
        End Select
        ' The backup is looked up by ThemeFileName, the same name that src.Name had at backup
        ' time, since GetThemeFileInfo builds it from that constant.
        Dim backup As New FileInfo(IO.Path.Combine(getBackupFolder().FullName, ThemeFileName))
        Dim themeFileInfo = GetThemeFileInfo()
        ' Nothing here is wrapped in a Try, so IO failures reach the caller. The live file is
        ' removed even when no backup exists.
        If themeFileInfo.Exists Then
            themeFileInfo.Delete()
        End If
        If backup.Exists Then
            backup.CopyTo(GetThemeFileInfo().FullName)
        End If
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

    End Sub

    Protected Overrides Sub RemoveSettingsInner()

    End Sub

    Friend Shared Function GetThemeFileInfo() As FileInfo
        Return New FileInfo(IO.Path.Combine(GetRoamingThemeColorsPath.FullName, ThemeFileName))
    End Function
    Private Shared Function GetRoamingThemeColorsPath() As DirectoryInfo
        Dim roaming As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(IO.Path.Combine(roaming.FullName, "Microsoft\Templates\Document Themes\Theme Colors"))
    End Function

End Class
