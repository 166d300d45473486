' For project 35, makes the active Word document a form-letter mail merge over a spreadsheet, with
' no template, and every project then reaches BackToHomeTab. In practice mode, task 123 also asks
' SetDataDataSource to make the first record active and to show merged values instead of field
' codes. SetDataDataSource sets the type and starts the inherited dialog-closing thread, and
' InteropDioalogMethod opens the file and moves the active record forward. SetDataDataSource2
' repeats SetDataDataSource without the record step.
Imports System.Threading
Imports Zalrovan.Mos.Mos2019.Core
Imports Microsoft.Office.Interop

Public Class StartupWorker5
    Inherits AbstractWordStartupWorker

    Private Const ListFileName As String = "生徒名簿_bp.xlsx"
    Private Const InteropDialogCaption As String = "テーブルの選択"

    Public Overrides Sub InitializeStartup()
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
            Dim content As PracticeTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentTask.ProjectId.ToString()
            Dim TaskIndex = content.CurrentTask.Number.ToString()
            Dim TaskDetailIndex = content.CurrentTaskId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "35"
                    'メール差込み用
                    If TaskDetailIndex = "123" Then
                        ' wdFirstRecord is nonzero, so the record branch in SetDataDataSource
                        ' runs, while the bare call passes 0 and skips it.
                        SetDataDataSource(Word.WdMailMergeActiveRecord.wdFirstRecord)
                    Else
                        SetDataDataSource()
                    End If
                    Self.OfficeManager.BringToFront()
                    Thread.Sleep(50)
            End Select
        Else
            Dim content As RealTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentProjectId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "35"
                    'メール差込み用
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    Thread.Sleep(50)
            End Select

        End If

        BackToHomeTab()

    End Sub
    ''' <summary>
    ''' プロジェクトごとのいわゆる後処理
    ''' </summary>
    Public Overrides Sub RollbackStartup()

    End Sub

    ''' <summary>
    ''' 外部データの設定ウィザード（2010では）
    ''' </summary>
    Protected Sub SetDataDataSource2()
        Dim InteropFile = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))
        If Not InteropFile.Exists Then Return

        Dim manager As Word16Manager = Self.OfficeManager
        Dim document = manager.Application.ActiveDocument
        Dim MailMerge = document.MailMerge

        MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDioalogCloseThread(InteropDialogCaption, AbstractWordStartupWorker.CloseDialogTypes.SendEnter)
    End Sub

    ''' <summary>
    ''' 外部データの設定となるエクセル
    ''' </summary>
    Protected Sub SetDataDataSource(Optional ActiveRecord As Integer = 0)
        Dim InteropFile = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))
        If Not InteropFile.Exists Then Return

        Dim manager As Word16Manager = Self.OfficeManager
        Dim document = manager.Application.ActiveDocument
        Dim MailMerge = document.MailMerge

        MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDioalogCloseThread(InteropDialogCaption, AbstractWordStartupWorker.CloseDialogTypes.SendEnter)

        ' These two steps run only for a nonzero ActiveRecord, after the dialog thread has been
        ' started. Setting ViewMailMergeFieldCodes to 0 switches the view from field codes to
        ' merged values.
        If ActiveRecord <> 0 Then
            MailMerge.DataSource.ActiveRecord = ActiveRecord
            MailMerge.ViewMailMergeFieldCodes = 0
        End If

    End Sub

    ''' <summary>
    ''' InteropDialogが開かれる瞬間に操作すべきこと
    ''' </summary>
    Protected Overrides Sub InteropDioalogMethod()
        Dim InteropFile = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))
        If Not InteropFile.Exists Then Return

        Dim manager As Word16Manager = Self.OfficeManager
        Dim document = manager.Application.ActiveDocument
        Dim MailMerge = document.MailMerge

        MailMerge.OpenDataSource(InteropFile.FullName)
        ' Moves the active record one step forward from where OpenDataSource left it.
        MailMerge.DataSource.ActiveRecord = Word.WdMailMergeActiveRecord.wdNextDataSourceRecord

    End Sub
End Class
