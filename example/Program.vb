Imports System.Reflection

''' <summary>
''' 試験プログラムの役をする起動プログラムです。プラグインのクラスを名前で作り、試験プログラムと同じ手順で動かします。
''' </summary>
Public Module Program

    Private Const Usage As String = "usage: verify <VerifierClass> <work file> <answer file> [TestMode]"

    Public Function Main(args As String()) As Integer
        Trace.Listeners.Add(New ConsoleTraceListener(True))
        Select Case args.FirstOrDefault()
            Case "verify"
                If args.Length >= 4 Then Return Verify(args(1), args(2), args(3), args.ElementAtOrDefault(4))
        End Select
        Console.Error.WriteLine(Usage)
        Return 64
    End Function

    ''' <summary>プラグインのクラスを名前で作ります。</summary>
    Public Function CreatePlugin(className As String) As Object
        Dim plugin = Assembly.Load("ZalrovanMosWord2019Ex")
        Return Activator.CreateInstance(plugin.GetType("Zalrovan.Mos.Word2019Ex." & className, True))
    End Function

    ''' <summary>試験の内容を設定します。練習モード以外は本番の内容です。</summary>
    Public Sub SetTestContent(modeName As String)
        Dim mode = If(modeName Is Nothing, TestMode.Practice, CType([Enum].Parse(GetType(TestMode), modeName, True), TestMode))
        TestManager.Instance.CurrentTestContent = If(mode = TestMode.Practice, New PracticeTestContent(), New RealTestContent With {.TestMode = mode})
    End Sub

    ''' <summary>問題を検証し、結果を表示します。戻り値は検証の終了コードです。</summary>
    Public Function Verify(className As String, workFile As String, answerFile As String, modeName As String) As Integer
        SetTestContent(modeName)
        Dim verifier As AbstractWordprocessingDocumentVerifier = CreatePlugin(className)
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

End Module
