Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' 問題ごとの Word の設定を扱う作業の基底クラスです。
''' ビルディング ブロックのフォルダーをバックアップして、問題のファイル（<see cref="IngoreBuildinBlockFileName"/>）のほかは空にし、
''' 元に戻すときはバックアップから作り直します。
''' </summary>
Public MustInherit Class SettingsWorkerBase
    Inherits AbstractSettingsWorker

    ''' <summary>フォルダーに残し、戻さない問題のビルディング ブロック ファイル名</summary>
    Protected MustOverride ReadOnly Property IngoreBuildinBlockFileName As String

    Protected Overrides Sub BackupSettingsInner(mode As RestoreMode)
        Dim ignoreFileName = GetIgnoreFileName()
        Dim target = GetRoamingBuildingBlocksPath()
        If ignoreFileName Is Nothing OrElse Not target.Exists Then Return
        Try
            FileSystem.CopyDirectory(target.FullName, GetBackupFolder(mode).FullName, True)
        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "BackupDirectory")
        End Try
        DeleteFiles(target, ignoreFileName)
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(mode As RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(mode As RestoreMode)
        Dim ignoreFileName = GetIgnoreFileName()
        If ignoreFileName Is Nothing Then Return
        Dim restoreTo = GetRoamingBuildingBlocksPath()
        If restoreTo.Exists Then DeleteFiles(restoreTo, Nothing)
        Dim backup = GetBackupFolder(mode)
        If Not backup.Exists Then Return
        For Each file As FileInfo In backup.GetFiles()
            If file.Name.Equals(ignoreFileName) Then Continue For
            Try
                file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
            Catch ex As IOException
            End Try
        Next
    End Sub

    ''' <summary>問題のビルディング ブロック ファイル名。問題にそのファイルがない（NotImplementedException）ときは Nothing。</summary>
    Private Function GetIgnoreFileName() As String
        Try
            Return IngoreBuildinBlockFileName
        Catch ex As NotImplementedException
            Return Nothing
        End Try
    End Function

    Private Function GetBackupFolder(mode As RestoreMode) As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(GetBackupPathOf(mode).FullName, GetRoamingBuildingBlocksPath().Name))
    End Function

    Private Shared Sub DeleteFiles(folder As DirectoryInfo, ignoreFileName As String)
        For Each file As FileInfo In folder.GetFiles()
            If file.Name.Equals(ignoreFileName) Then Continue For
            Try
                file.Delete()
            Catch ex As IOException
            End Try
        Next
    End Sub

    ''' <summary>%AppData%\Microsoft\Document Building Blocks\1041\16</summary>
    Private Shared Function GetRoamingBuildingBlocksPath() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Document Building Blocks", "1041", "16"))
    End Function

    ''' <summary>ユーザーの Normal.dotm</summary>
    Public Shared Function GetNormalDotmInfo() As FileInfo
        Return New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Normal.dotm"))
    End Function

    ''' <summary>ユーザーのクイック スタイル セットのフォルダー</summary>
    Public Shared Function GetRoamingQuickStylesPath() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "QuickStyles"))
    End Function

End Class
