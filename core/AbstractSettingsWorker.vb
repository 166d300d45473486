''' <summary>
''' 問題ごとに Word の設定をバックアップし、問題の設定にして、あとで元に戻す作業の基底クラスです。
''' 試験プログラムは 1 つのプロセスの中で BackupSettings、RemoveSettings、RestoreSettings、RemoveBackupSettings の順に呼びます。
''' </summary>
Public MustInherit Class AbstractSettingsWorker

    ''' <summary>どのスナップショットを扱うか</summary>
    Public Enum RestoreMode
        ''' <summary>ユーザー自身の設定（User と同じ）</summary>
        Normal
        ''' <summary>ユーザー自身の設定（Normal と同じ）</summary>
        User = Normal
        ''' <summary>作業中の設定</summary>
        Work
    End Enum

    Public Delegate Function GetBackupPathMethod() As DirectoryInfo

    Public Sub BackupSettings(mode As RestoreMode)
        BackupSettingsInner(mode)
    End Sub

    ''' <summary>スナップショットを捨て、そのモードのバックアップ フォルダーを空にします。</summary>
    Public Sub RemoveBackupSettings(mode As RestoreMode)
        RemoveBackupSettingsInner(mode)
        GetBackupPathOf(mode).Delete(True)
    End Sub

    ''' <summary>問題の設定にします。</summary>
    Public Sub RemoveSettings()
        RemoveSettingsInner()
    End Sub

    Public Sub RestoreSettings(mode As RestoreMode)
        RestoreSettingsInner(mode)
    End Sub

    ''' <summary>ユーザー自身の設定のバックアップ フォルダー（あるものを返します）</summary>
    Protected Function GetBackupPath() As DirectoryInfo
        Return GetLocalFolder("Backup")
    End Function

    ''' <summary>作業中の設定のバックアップ フォルダー（あるものを返します）</summary>
    Protected Function GetBackupWorkPath() As DirectoryInfo
        Return GetLocalFolder("BackupWork")
    End Function

    ''' <summary>モードのバックアップ フォルダー</summary>
    Protected Function GetBackupPathOf(mode As RestoreMode) As DirectoryInfo
        Return If(mode = RestoreMode.Work, GetBackupWorkPath(), GetBackupPath())
    End Function

    Private Shared Function GetLocalFolder(name As String) As DirectoryInfo
        Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan.Mos.Mos2019", name))
    End Function

    Protected MustOverride Sub BackupSettingsInner(mode As RestoreMode)

    Protected MustOverride Sub RemoveBackupSettingsInner(mode As RestoreMode)

    Protected MustOverride Sub RemoveSettingsInner()

    Protected MustOverride Sub RestoreSettingsInner(mode As RestoreMode)

End Class
