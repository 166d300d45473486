Imports System.Threading

''' <summary>Word：プロジェクトの準備と、マクロの問題の検証</summary>
Public Class WordTests

    ''' <summary>
    ''' The Documents folder holds the resources the startup reads, and expected paths in assertions
    ''' are built from it.
    ''' </summary>
    Private Shared ReadOnly Resources As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

    ''' <summary>起動プログラムの startup を実行し、表示された Word の状態を返します。</summary>
    Private Shared Function Startup(className As String, projectId As Integer, modeName As String) As String
        ' Program.Startup writes Word's state to the console, so output is captured in a
        ' StringWriter. The original writer is restored in Finally, so a failure cannot leave the
        ' console redirected.
        Dim output As New StringWriter()
        Dim original = Console.Out
        Console.SetOut(output)
        Try
            Program.Startup(className, projectId, Save(New Body(Para("本文"))), modeName)
        Finally
            Console.SetOut(original)
        End Try
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Both known resource files are deleted first, so each test starts with exactly the files
    ''' named in its call. Each file's content is just its own name.
    ''' </summary>
    Private Shared Sub SetResources(ParamArray names As String())
        Directory.CreateDirectory(Resources)
        For Each name In {"株主名簿.xlsx", "Mogi2_Building Blocks.dotx"}
            File.Delete(Path.Combine(Resources, name))
        Next
        For Each name In names
            File.WriteAllText(Path.Combine(Resources, name), name)
        Next
    End Sub

    <Fact>
    Public Sub PreparesProject()
        SetResources("株主名簿.xlsx", "Mogi2_Building Blocks.dotx")
        ' Project 11 in Production mode attaches the template, makes the document a form letter on
        ' the list and moves to record 2.
        Dim state = Startup("StartupWorker2", 11, "Production")
        Assert.Contains("attached template: " & Path.Combine(Resources, "Mogi2_Building Blocks.dotx"), state)
        Assert.Contains("main document type: wdFormLetters", state)
        Assert.Contains("data source: " & Path.Combine(Resources, "株主名簿.xlsx"), state)
        Assert.Contains("active record: 2", state)
    End Sub

    <Fact>
    Public Sub OtherProjectOrMissingListLeavesMailMerge()
        SetResources("株主名簿.xlsx", "Mogi2_Building Blocks.dotx")
        Dim other = Startup("StartupWorker2", 12, Nothing)
        ' Newlines are normalised to LF, so the empty attached-template line matches whatever line
        ' ending the output uses.
        Assert.Contains("attached template: " & vbLf, other.Replace(vbCrLf, vbLf))
        Assert.Contains("main document type: wdNotAMergeDocument", other)
        SetResources("Mogi2_Building Blocks.dotx")
        ' Without the list, the template is still reported, but the document is not set up as a
        ' merge document.
        Dim noList = Startup("StartupWorker2", 11, Nothing)
        Assert.Contains("Mogi2_Building Blocks.dotx", noList)
        Assert.Contains("main document type: wdNotAMergeDocument", noList)
    End Sub

    ''' <summary>ダイアログを開く操作だけをする準備</summary>
    Private Class DialogWorker
        Inherits AbstractWordStartupWorker
        Public Ran As Boolean

        Public Overrides Sub InitializeStartup()
            ' A watcher thread is started to close the テーブルの選択 dialog by sending Enter, while
            ' InteropDioalogMethod runs.
            StartInteropDioalogCloseThread("テーブルの選択", CloseDialogTypes.SendEnter)
        End Sub
        Public Overrides Sub RollbackStartup()
        End Sub
        Protected Overrides Sub InteropDioalogMethod()
            Thread.Sleep(300)
            Ran = True
        End Sub
    End Class

    <Fact>
    Public Sub DialogWatcherStopsWhenMethodReturns()
        Dim worker As New DialogWorker()
        Dim watch = Stopwatch.StartNew()
        worker.InitializeStartup()
        Assert.True(worker.Ran)
        ' The 300 ms lower bound shows InitializeStartup waited for the method's sleep. The 5000
        ' ms upper bound shows the watcher did not hold the call open after the method returned.
        Assert.InRange(watch.ElapsedMilliseconds, 300, 5000)
    End Sub

    <Fact>
    Public Sub GradesMacroTaskInPracticeAndRealTest()
        ' Size 40 is in half-points, so 20 pt, the same size the macro sets.
        Dim sized = Function(text As String) New Paragraph(New Run(New RunProperties(New FontSize With {.Val = "40"}), New Text(text)))
        Dim body = Function() New Body(sized("秋のクルーズ懇親会のご案内"), sized("日時"))
        ' An unrelated Sub comes before 表題, so the verifier must pick the right procedure. 表題 sets
        ' the font size to 20 and the font name.
        Dim macro = "Sub 他()" & vbCrLf & "End Sub" & vbCrLf & vbCrLf & "Sub 表題()" & vbCrLf & "Attribute 表題.VB_ProcData.VB_Invoke_Func = ""Project.NewMacros.表題""" & vbCrLf & "'" & vbCrLf & "' 表題 Macro" & vbCrLf & "'" & vbCrLf & "'" & vbCrLf &
            "    Selection.Font.Size = 20" & vbCrLf & "    Selection.Font.Name = ""HGP創英角ﾎﾟｯﾌﾟ体""" & vbCrLf & "End Sub" & vbCrLf
        Dim answer = Save(body())
        Dim work = SaveMacroDocument(body(), macro)
        ' Only the size in the macro changes, to 22, which gives 1 in both modes while the
        ' original work gives 0.
        Dim changed = SaveMacroDocument(body(), macro.Replace("Size = 20", "Size = 22"))
        For Each mode In {Nothing, "Production"}
            Assert.Equal(0, Program.Verify("Verifier1_1_1", work, answer, mode))
            Assert.Equal(1, Program.Verify("Verifier1_1_1", changed, answer, mode))
        Next
    End Sub

End Class
