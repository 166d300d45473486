' Checks a Word registry setting for the Draw tab rather than any document content: VerifyInner
' reads the integer DrawInkTab value and passes only when it equals 1.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' [描画]タブの表示設定をチェックする
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim registoryInfo As RegistoryInfo(Of Integer)
        registoryInfo = WordRegistry(Of Integer).DrawInkTab.GetRegistoryInfo

        ' Any value other than 1, including 0, fails the check.
        If registoryInfo.Value <> 1 Then
            Return False
        End If

        Return True
    End Function

End Class
