Imports System.Reflection

''' <summary>
''' 試験プログラムの役をする起動プログラムです。プラグインのクラスを名前で作り、試験プログラムと同じ手順で動かします。
''' </summary>
Public Module Program

    Private Const Usage As String = "usage: verify <VerifierClass> <work file> <answer file> [TestMode]" & vbLf &
        "       settings <SettingsWorkerClass> [user|work]" & vbLf &
        "       startup <StartupWorkerClass> <projectId> <document> [TestMode] [taskId]"

    Public Function Main(args As String()) As Integer
        Trace.Listeners.Add(New ConsoleTraceListener(True))
        Select Case args.FirstOrDefault()
            Case "verify"
                If args.Length >= 4 Then Return Verify(args(1), args(2), args(3), args.ElementAtOrDefault(4))
            Case "settings"
                If args.Length >= 2 Then Return Settings(args(1), args.ElementAtOrDefault(2), AddressOf Console.ReadLine)
            Case "startup"
                If args.Length >= 4 Then Return Startup(args(1), CInt(args(2)), args(3), args.ElementAtOrDefault(4), CInt(If(args.ElementAtOrDefault(5), "0")))
        End Select
        Console.Error.WriteLine(Usage)
        Return 64
    End Function

    ''' <summary>プラグインのクラスを名前で作ります。</summary>
    Public Function CreatePlugin(className As String) As Object
        Dim plugin = Assembly.Load("ZalrovanMosWord2019Ex")
        Return Activator.CreateInstance(plugin.GetType("Zalrovan.Mos.Word2019Ex." & className, True))
    End Function

    ''' <summary>プロジェクトの問題（練習モードでは taskId の問題）を実行中にします。練習モード以外は本番の内容です。</summary>
    Public Function SetTestContent(modeName As String, projectId As Integer, Optional taskId As Integer = 0) As TaskRow
        Dim mode = If(modeName Is Nothing, TestMode.Practice, CType([Enum].Parse(GetType(TestMode), modeName, True), TestMode))
        Dim task As New TaskRow With {.ProjectRow = New ProjectRow With {.ProjectId = projectId}}
        TestManager.Instance.CurrentTestContent = If(mode = TestMode.Practice, New PracticeTestContent With {.CurrentTask = task, .CurrentTaskId = taskId},
            New RealTestContent With {.TestMode = mode, .CurrentProjectId = projectId})
        Return task
    End Function

    ''' <summary>問題を検証し、結果を表示します。戻り値は検証の終了コードです。</summary>
    Public Function Verify(className As String, workFile As String, answerFile As String, modeName As String) As Integer
        Dim task = SetTestContent(modeName, 0)
        Dim verifier As AbstractWordprocessingDocumentVerifier = CreatePlugin(className)
        verifier.TaskRow = task
        If File.Exists(workFile) Then
            ' 作業ファイルを Word で開いて状態を取ります（本番では実提出時のプロジェクトの状態）。
            verifier.WorkOfficeManager = New Word16Manager()
            verifier.WorkOfficeManager.Open(Path.GetFullPath(workFile))
            Dim status = verifier.WorkOfficeManager.TakeStatus()
            TryCast(TestManager.Instance.CurrentTestContent, RealTestContent)?.LastStatuses.Add(task.ProjectRow, status)
        End If
        Dim result = verifier.Verify(Path.GetFullPath(workFile), Path.GetFullPath(answerFile))
        Select Case result
            Case 0 : Console.WriteLine("PASS")
            Case 1 : Console.WriteLine("FAIL")
            Case 2 : Console.WriteLine($"NO ANSWER FILE: {answerFile}")
            Case 3 : Console.WriteLine($"NO WORK FILE: {workFile}")
            Case Else : Console.WriteLine("ERROR (see the message above)")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' 問題の設定を、バックアップ、問題の設定、（受験者の作業）、復元、バックアップの削除の順に行い、各段階の値とファイルを表示します。
    ''' </summary>
    ''' <param name="waitForTask">受験者の作業の間、待ちます。</param>
    Public Function Settings(className As String, modeName As String, waitForTask As Action) As Integer
        Dim mode = If(modeName Is Nothing, AbstractSettingsWorker.RestoreMode.User, CType([Enum].Parse(GetType(AbstractSettingsWorker.RestoreMode), modeName, True), AbstractSettingsWorker.RestoreMode))
        Dim worker As AbstractSettingsWorker = CreatePlugin(className)
        PrintSettings("before")
        worker.BackupSettings(mode)
        worker.RemoveSettings()
        PrintSettings("during the task")
        Console.WriteLine("Press Enter when the task is done.")
        waitForTask()
        worker.RestoreSettings(mode)
        worker.RemoveBackupSettings(mode)
        PrintSettings("after")
        Return 0
    End Function

    Private Sub PrintSettings(stepName As String)
        Console.WriteLine($"[{stepName}]")
        Dim registry = {("VBAWarnings", WordRegistry(Of Integer).VBAWarnings), ("AccessVBOM", WordRegistry(Of Integer).AccessVBOM),
            ("DeveloperTools", WordRegistry(Of Integer).DeveloperTools), ("AutosaveInterval", WordRegistry(Of Integer).AutosaveInterval),
            ("KeepUnsavedChanges", WordRegistry(Of Integer).KeepUnsavedChanges)}
        Console.WriteLine("  " & String.Join(" ", registry.Select(Function(r) $"{r.Item1}={r.Item2.GetRegistoryInfo().Value}")))
        Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        For Each folder In {"Microsoft\Document Building Blocks\1041\16", "Microsoft\Templates\Document Themes", "Microsoft\Templates\Document Themes\Theme Colors"}
            Dim files = New DirectoryInfo(Path.Combine(appData, folder))
            Console.WriteLine($"  {folder}: {If(files.Exists, String.Join(", ", files.GetFiles().Select(Function(f) f.Name)), "(no folder)")}")
        Next
    End Sub

    ''' <summary>文書を Word で開き、プロジェクトの準備をして Word の状態を表示し、準備を戻します。</summary>
    Public Function Startup(className As String, projectId As Integer, document As String, modeName As String, Optional taskId As Integer = 0) As Integer
        SetTestContent(modeName, projectId, taskId)
        Dim worker As AbstractWordStartupWorker = CreatePlugin(className)
        worker.OfficeManager = New Word16Manager()
        Dim opened = worker.OfficeManager.Open(Path.GetFullPath(document))
        worker.InitializeStartup()
        Console.WriteLine($"attached template: {opened.AttachedTemplate}")
        Console.WriteLine($"main document type: {opened.MailMerge.MainDocumentType}")
        Console.WriteLine($"data source: {opened.MailMerge.DataSource.Name}")
        Console.WriteLine($"active record: {opened.MailMerge.DataSource.ActiveRecord}")
        worker.RollbackStartup()
        Return 0
    End Function

End Module
