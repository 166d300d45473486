''' <summary>問題の検証：起動プログラムと同じ道筋（名前で作った検証クラス、ファイルの文書）</summary>
Public Class VerifyTests

    Private Shared Function Task1_7_5(keepLines As Boolean) As String
        Dim nextParagraph = If(keepLines, Para("本文", New KeepLines()), Para("本文"))
        Return Save(New Body(Para("ゴミの写り込み"), nextParagraph), settings:=New Settings(New TrackRevisions()))
    End Function

    <Fact>
    Public Sub GradesTaskFromFiles()
        Dim answer = Task1_7_5(True)
        Assert.Equal(0, Program.Verify("Verifier1_7_5", Task1_7_5(True), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_5", Task1_7_5(False), answer, Nothing))
        Assert.Equal(2, Program.Verify("Verifier1_7_5", answer, "missing.docx", Nothing))
        Assert.Equal(3, Program.Verify("Verifier1_7_5", "missing.docx", answer, Nothing))
        ' 見出しのない文書では検証が例外で終わる
        Assert.Equal(9, Program.Verify("Verifier3_4_1", answer, answer, Nothing))
    End Sub

    ''' <summary>どの検証を呼んだかを記録する検証クラス</summary>
    Private Class ProbeVerifier
        Inherits AbstractWordprocessingDocumentVerifier
        Public InnerResult, RealResult, MistakeResult, NeedMistake As Boolean

        Protected Overrides Function VerifyInner() As Boolean
            Return InnerResult
        End Function
        Protected Overrides Function VerifyRealInner() As Boolean
            Return RealResult
        End Function
        Protected Overrides Function VerifyInnerMistake() As Boolean
            Return MistakeResult
        End Function
        Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
            Get
                Return NeedMistake
            End Get
        End Property
    End Class

    <Fact>
    Public Sub RealTestUsesRealCheckAndMistakeCheck()
        Dim doc = Save(New Body(Para("本文")))
        Dim probe As New ProbeVerifier With {.InnerResult = False, .RealResult = True, .MistakeResult = False}
        Practice()
        Assert.Equal(1, probe.Verify(doc, doc))
        Program.SetTestContent("Production", 0)
        Assert.Equal(0, probe.Verify(doc, doc))
        probe.NeedMistake = True
        Assert.Equal(1, probe.Verify(doc, doc))
        Practice()
        probe.InnerResult = True
        Assert.Equal(0, probe.Verify(doc, doc))
    End Sub

End Class
