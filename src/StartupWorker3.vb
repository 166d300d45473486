' For project 15, attaches a building-blocks template and sets up a form-letter mail merge over an
' Access database. For project 20 it only attaches the template. Other ids change nothing before
' BackToHomeTab, which runs for every project. SetDataDataSource makes the active document a form
' letter and starts the inherited dialog-closing thread with the table-selection caption, and
' InteropDioalogMethod opens the database. Both skip their work when the file is missing, and the
' active record is left where opening puts it.
Imports System.Threading
Imports Zalrovan.Mos.Mos2019.Core
Imports Microsoft.Office.Interop

Public Class StartupWorker3
    Inherits AbstractWordStartupWorker

    Private Const ListFileName As String = "配布先_bp.mdb"
    Private Const InteropDialogCaption As String = "テーブルの選択"
    Private Const BuildingBlocksFileName As String = "Mogi3_Building Blocks.dotx"

    Public Overrides Sub InitializeStartup()
        ' The mode decides which content type is read, and a practice mode backed by other content
        ' makes the assignment fail at run time.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
            Dim content As PracticeTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentTask.ProjectId.ToString()
            Dim TaskIndex = content.CurrentTask.Number.ToString()
            Dim TaskDetailIndex = content.CurrentTaskId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "15"
                    '名簿差込用
                    SetTemplateSource(BuildingBlocksFileName)
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    Thread.Sleep(50)
                ' Project 20 gets only the template: no merge setup, no BringToFront and no pause.
                Case "20"
                    'Building Blocks
                    SetTemplateSource(BuildingBlocksFileName)

            End Select
        Else
            Dim content As RealTestContent = TestManager.Instance.CurrentTestContent
            Dim ProjectID = content.CurrentProjectId.ToString()
            ' プロジェクトごとのスタートアップファイルの設置
            Select Case ProjectID
                Case "15"
                    '名簿差込用
                    SetTemplateSource(BuildingBlocksFileName)
                    SetDataDataSource()
                    Self.OfficeManager.BringToFront()
                    ' Waits 50 ms after BringToFront and before BackToHomeTab.
                    Thread.Sleep(50)
                Case "20"
                    'Building Blocks
                    SetTemplateSource(BuildingBlocksFileName)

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
        If Not InteropFile.Exists Then Return

        Dim manager As Word16Manager = Self.OfficeManager
        Dim document = manager.Application.ActiveDocument
        Dim MailMerge = document.MailMerge

        MailMerge.MainDocumentType = Word.WdMailMergeMainDocType.wdFormLetters

        ' The data source is not opened here; only the caption and the SendEnter mode go to the
        ' inherited helper.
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

        ' No record move follows, so whichever record opening selects stays active.
        MailMerge.OpenDataSource(InteropFile.FullName)

    End Sub
End Class
