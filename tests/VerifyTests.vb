''' <summary>問題の検証：起動プログラムと同じ道筋（名前で作った検証クラス、ファイルの文書）</summary>
Public Class VerifyTests

    Private Shared Function Task1_7_5(keepLines As Boolean) As String
        ' The KeepLines paragraph property on the second paragraph is the only thing that differs
        ' between the correct and incorrect variants. Revision tracking is on in both.
        Dim nextParagraph = If(keepLines, Para("本文", New KeepLines()), Para("本文"))
        Return Save(New Body(Para("ゴミの写り込み"), nextParagraph), settings:=New Settings(New TrackRevisions()))
    End Function

    <Fact>
    Public Sub GradesTaskFromFiles()
        Dim answer = Task1_7_5(True)
        Assert.Equal(0, Program.Verify("Verifier1_7_5", Task1_7_5(True), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier1_7_5", Task1_7_5(False), answer, Nothing))
        ' Verify returns 2 when the answer path does not exist and 3 when the work path does not
        ' exist, so the two files can be told apart.
        Assert.Equal(2, Program.Verify("Verifier1_7_5", answer, "missing.docx", Nothing))
        Assert.Equal(3, Program.Verify("Verifier1_7_5", "missing.docx", answer, Nothing))
        ' 見出しのない文書では不正解、テーマのない文書では検証が例外で終わる
        Assert.Equal(1, Program.Verify("Verifier3_4_1", answer, answer, Nothing))
        ' The test expects 9 when the verifier ends in an exception.
        Assert.Equal(9, Program.Verify("Verifier3_6_2", answer, answer, Nothing))
    End Sub

    <Fact>
    Public Sub DateFieldFollowsLabel()
        Dim issued = Function(format As String, labelFirst As Boolean)
                         ' The doubled quotes produce a literal quoted date picture in the DATE
                         ' field instruction, such as "yyyy年M月", with 2019年5月 as the shown result.
                         Dim field = FieldRuns($" DATE  \@ ""{format}""  \* MERGEFORMAT ", "2019年5月")
                         Dim label = {New Run(New Text("発行日："))}
                         ' labelFirst chooses whether the 発行日： label comes before or after the
                         ' field runs.
                         Return Save(New Body(New Paragraph(If(labelFirst, label.Concat(field), field.Concat(label)))))
                     End Function
        Dim answer = issued("yyyy年M月", True)
        Assert.Equal(0, Program.Verify("Verifier4_7_2", answer, answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier4_7_2", issued("yyyy/MM/dd", True), answer, Nothing))
        ' The correct format placed before the label is wrong, so order matters as well as the
        ' format.
        Assert.Equal(1, Program.Verify("Verifier4_7_2", issued("yyyy年M月", False), answer, Nothing))
    End Sub

    <Fact>
    Public Sub EditableRangeForEveryoneInReadOnlyDocument()
        ' PermStart with id 7 opens a range anyone may edit, and PermEnd closes it with endId.
        ' Passing 8 leaves the start without a matching end.
        Dim protectedDoc = Function(edit As DocumentProtectionValues, endId As Integer) Save(New Body(
            New Paragraph(New OpenXmlElement() {New PermStart() With {.Id = 7, .EditorGroup = RangePermissionEditingGroupValues.Everyone}, New Run(New Text("3年"))}.
                Concat(FieldRuns(" MERGEFIELD クラス ", "«クラス»")).Concat({New Run(New Text("組"))})),
            New Paragraph(New Run(New Text("出席される方の御名前")), New PermEnd() With {.Id = endId})),
            settings:=New Settings(New DocumentProtection() With {.Edit = edit, .Enforcement = True}))
        Dim answer = protectedDoc(DocumentProtectionValues.ReadOnly, 7)
        Assert.Equal(0, Program.Verify("Verifier5_5_1", answer, answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier5_5_1", protectedDoc(DocumentProtectionValues.Comments, 7), answer, Nothing))
        Assert.Equal(1, Program.Verify("Verifier5_5_1", protectedDoc(DocumentProtectionValues.ReadOnly, 8), answer, Nothing))
    End Sub

    ''' <summary>どの検証を呼んだかを記録する検証クラス</summary>
    Private Class ProbeVerifier
        Inherits AbstractWordprocessingDocumentVerifier
        ''' <summary>
        ''' Each field is set per case and returned unchanged by one override, so the expected
        ''' result shows which check Verify used.
        ''' </summary>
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
        ' In practice mode, the inner check is False, so the result is 1 even though the real
        ' check would pass.
        Assert.Equal(1, probe.Verify(doc, doc))
        Program.SetTestContent("Production", 0)
        ' After switching to Production, the real check (True) decides the result, and the mistake
        ' check is not consulted.
        Assert.Equal(0, probe.Verify(doc, doc))
        probe.NeedMistake = True
        ' Once the mistake check is required in Production, its False result makes the outcome 1.
        Assert.Equal(1, probe.Verify(doc, doc))
        Practice()
        probe.InnerResult = True
        ' Back in practice mode, only the inner check counts, so True gives 0.
        Assert.Equal(0, probe.Verify(doc, doc))
    End Sub

End Class
