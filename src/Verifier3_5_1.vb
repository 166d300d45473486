' Checks two Word options read from the registry through WordRegistry, and passes only when
' KeepUnsavedChanges is 0 and AutosaveInterval is non-zero; no document content is involved.
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Verifier3_5_1
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    '''   総合検証を行います。
    ''' </summary>
    ''' <returns>
    '''   採点対象の取得に成功した場合は <c>True</c>、失敗した場合は <c>False</c>。
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        '保存しないで終了する場合に最後に自動保存された版を残す設定がオフであること
        Dim keepUnsavedChangesInfo = WordRegistry(Of Int32).KeepUnsavedChanges.GetRegistoryInfo()

        If (Not keepUnsavedChangesInfo.Value = 0) Then
            Return False
        End If

        '自動保存を実行する間隔が設定されていること
        Dim workAutosaveValue = WordRegistry(Of Int32).AutosaveInterval.GetRegistoryInfo()

        ' An interval of 0 means no autosave interval is set, so any non-zero value passes
        ' regardless of its size.
        If (workAutosaveValue.Value = 0) Then
            Return False
        End If

        Return True
    End Function

End Class
