' For project 11, attaches a building-blocks template to the active Word document and makes it a
' form-letter mail merge, and every project then ends in BackToHomeTab. InitializeStartup finds
' the project id, calls SetTemplateSource and then SetDataDataSource, and calls BringToFront.
' SetDataDataSource sets the document type and starts the inherited dialog-closing thread. The
' spreadsheet is opened only in InteropDioalogMethod, which then moves the active record. Both
' methods resolve the same list file and do nothing when it is absent.
Imports System.Threading
Imports Zalrovan.Mos.Mos2019.Core
Imports Microsoft.Office.Interop

Public Class StartupWorker2
    Inherits AbstractWordStartupWorker

    Private Const ListFileName As String = "株主名簿.xlsx"
    Private Const InteropDialogCaption As String = "テーブルの選択"
    Private Const BuildingBlocksFileName As String = "Mogi2_Building Blocks.dotx"

    Public Overrides Sub InitializeStartup()
        ' Practice content gives the project through CurrentTask, and real content gives it
        ' through CurrentProjectId. The assignment below expects practice mode to carry a
        ' PracticeTestContent and fails at run time otherwise.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
            Dim content As PracticeTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentTask.ProjectId.ToString()
            Dim TaskIndex = content.CurrentTask.Number.ToString()
            Dim TaskDetailIndex = content.CurrentTaskId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                ' The id is matched as text, so only a ProjectId.ToString() of "11" runs the
                ' setup; other ids fall through to BackToHomeTab.
                Case "11"
                    '株主名簿差込み用
                    SetTemplateSource(BuildingBlocksFileName)
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    ' Waits 50 ms after BringToFront before the Home tab step runs.
                    Thread.Sleep(50)
            End Select
        Else
            Dim content As RealTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentProjectId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "11"
                    '株主名簿差込み用
                    SetTemplateSource(BuildingBlocksFileName)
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
    ''' 外部データのの設定ウィザード（2010では）
    ''' </summary>
    Protected Sub SetDataDataSource()
        Dim InteropFile = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))
        ' A missing list file leaves the merge untouched and starts no dialog thread, although the
        ' template has already been attached by then.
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

        MailMerge.OpenDataSource(InteropFile.FullName)
        ' Moves the active record one step forward from where OpenDataSource left it.
        MailMerge.DataSource.ActiveRecord = Word.WdMailMergeActiveRecord.wdNextDataSourceRecord

    End Sub
End Class
