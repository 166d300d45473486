' For project 23, turns the active Word document into a form-letter mail merge backed by an Access
' database, with no template attached, and every project then reaches BackToHomeTab.
' SetDataDataSource sets the document type and starts the inherited dialog-closing thread with the
' table-selection caption. InteropDioalogMethod opens the database file. Both resolve the same
' file and return early when it is absent.
Imports System.Threading
Imports Zalrovan.Mos.Mos2019.Core
Imports Microsoft.Office.Interop

Public Class StartupWorker4
    Inherits AbstractWordStartupWorker

    Private Const ListFileName As String = "第10期理事_bp.mdb"
    Private Const InteropDialogCaption As String = "テーブルの選択"

    Public Overrides Sub InitializeStartup()
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
            Dim content As PracticeTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentTask.ProjectId.ToString()
            Dim TaskIndex = content.CurrentTask.Number.ToString()
            Dim TaskDetailIndex = content.CurrentTaskId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                ' Only "23" as text runs the setup, and the same steps run in practice and real
                ' mode.
                Case "23"
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    ' The pause here is 80 ms, longer than the 50 ms used by the other workers.
                    Thread.Sleep(80)
            End Select
        Else
            Dim content As RealTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentProjectId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "23"
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    Thread.Sleep(80)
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
    ''' 外部データのの設定ウィザード（2010では）
    ''' </summary>
    Protected Sub SetDataDataSource()
        Dim InteropFile = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))
        ' Without the list file, the document type stays as it was and no dialog thread is
        ' started.
        If Not InteropFile.Exists Then Return

        Dim manager As Word16Manager = Self.OfficeManager
        Dim document = manager.Application.ActiveDocument
        Dim MailMerge = document.MailMerge

        MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDioalogCloseThread(InteropDialogCaption, AbstractWordStartupWorker.CloseDialogTypes.SendEnter)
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

        ' The file is opened with only its path, and the active record is not moved afterwards.
        MailMerge.OpenDataSource(InteropFile.FullName)

    End Sub
End Class
