Imports Zalrovan.Mos.Word2019Ex

''' <summary>問題の設定：バックアップ、問題の設定、復元（テストは自分用のホームで動きます。test.runsettings）</summary>
Public Class SettingsTests

    ''' <summary>
    ''' Tests rebuild this folder through SetBuildingBlocks, so it holds only the files a test
    ''' names.
    ''' </summary>
    Private Shared ReadOnly BuildingBlocks As New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Document Building Blocks\1041\16"))

    Private Shared Sub SetBuildingBlocks(ParamArray names As String())
        ' The folder is deleted with its contents and made again. Each file gets its own name as
        ' content, so a test can tell a restored file from an older copy.
        If BuildingBlocks.Exists Then BuildingBlocks.Delete(True)
        BuildingBlocks.Create()
        For Each name In names
            File.WriteAllText(Path.Combine(BuildingBlocks.FullName, name), name)
        Next
    End Sub

    Private Shared Function BuildingBlockNames() As String()
        ' The names are sorted, so the arrays compare the same whatever order the directory lists
        ' them in.
        Return BuildingBlocks.GetFiles().Select(Function(f) f.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub BacksUpSetsAndRestoresTask()
        SetBuildingBlocks("Mine.dotx", "Mogi2_Building Blocks.dotx")
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(0)
        ' The callback runs while the task's settings are in place: AccessVBOM reads 1 and only
        ' the task's building-block file is there. After Settings returns, the value 0 and
        ' Mine.dotx are back and the task's file is gone.
        Program.Settings("SettingsWorker2", "user", Sub()
                                                        Assert.Equal(1, WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo().Value)
                                                        ' 問題のファイルだけが残る
                                                        Assert.Equal({"Mogi2_Building Blocks.dotx"}, BuildingBlockNames())
                                                    End Sub)
        Assert.Equal(0, WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo().Value)
        ' 問題のファイルは戻さない
        Assert.Equal({"Mine.dotx"}, BuildingBlockNames())
    End Sub

    ''' <summary>前回のバックアップが残っていても、今のファイルをバックアップして戻す</summary>
    <Fact>
    Public Sub BackupOverAnEarlierBackupKeepsCurrentFiles()
        For Each mode In {"user", "work"}
            ' For each mode, a stale backup of Mine.dotx with the content "old" sits in that
            ' mode's backup folder before the run.
            Dim earlier = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan.Mos.Mos2019", If(mode = "user", "Backup", "BackupWork"), "16"))
            File.WriteAllText(Path.Combine(earlier.FullName, "Mine.dotx"), "old")
            SetBuildingBlocks("Mine.dotx")
            Program.Settings("SettingsWorker2_4_4", mode, Sub() Assert.Empty(BuildingBlockNames()))
            ' The content is "Mine.dotx", the file as it was before the run, not the stale "old".
            Assert.Equal("Mine.dotx", File.ReadAllText(Path.Combine(BuildingBlocks.FullName, "Mine.dotx")))
        Next
    End Sub

    <Fact>
    Public Sub ModesAreKeptApartAndNoBackupKeepsValue()
        Dim worker As New SettingsWorker2_7_1()
        Dim vbaWarnings = WordRegistry(Of Integer).VBAWarnings
        ' User and Work backups are kept apart: 3 is backed up for User and 5 for Work, and each
        ' restore brings back its own value.
        vbaWarnings.SetValueToRegistry(3)
        worker.BackupSettings(AbstractSettingsWorker.RestoreMode.User)
        vbaWarnings.SetValueToRegistry(5)
        worker.BackupSettings(AbstractSettingsWorker.RestoreMode.Work)
        worker.RemoveSettings()
        worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Work)
        Assert.Equal(5, vbaWarnings.GetRegistoryInfo().Value)
        worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.User)
        Assert.Equal(3, vbaWarnings.GetRegistoryInfo().Value)

        worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.User)
        worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.Work)
        worker.RemoveSettings()
        ' With both backups removed, the restore gives back neither 3 nor 5; the value then reads
        ' 2.
        worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.User)
        Assert.Equal(2, vbaWarnings.GetRegistoryInfo().Value)
    End Sub

    ''' <summary>問題の値を書いても、利用者の値のバックアップはそのまま</summary>
    <Fact>
    Public Sub UserModeRestoresUserValuesAfterTask()
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(25)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)
        ' During the task the autosave interval reads 0; afterwards 25 and 1 read back.
        Program.Settings("SettingsWorker4_6_1", "user", Sub() Assert.Equal(0, WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo().Value))
        Assert.Equal(25, WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo().Value)
        Assert.Equal(1, WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo().Value)
    End Sub

    ''' <summary>SettingsWorker5 は Normal と書き、ビルディング ブロックのファイル名で例外を投げる</summary>
    <Fact>
    Public Sub WorkerWithoutBuildingBlockStillRestoresRegistry()
        SetBuildingBlocks("Mine.dotx")
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)
        ' Mine.dotx is there before, during and after the task, and DeveloperTools reads 0 again
        ' afterwards, so the registry restore still runs for this worker.
        Program.Settings("SettingsWorker5", "user", Sub() Assert.Equal({"Mine.dotx"}, BuildingBlockNames()))
        Assert.Equal(0, WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo().Value)
        Assert.Equal({"Mine.dotx"}, BuildingBlockNames())
    End Sub

End Class
