Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' プロジェクトを開くときに Word を準備し（InitializeStartup）、あとで戻す（RollbackStartup）作業の基底クラスです。
''' </summary>
Public MustInherit Class AbstractWordStartupWorker

    ''' <summary>ダイアログの監視を続ける上限</summary>
    Private Shared ReadOnly DialogWatchLimit As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>ダイアログの閉じ方</summary>
    Public Enum CloseDialogTypes
        ''' <summary>Enter キーを送る</summary>
        SendEnter
    End Enum

    ''' <summary>試験プログラムが渡す Word</summary>
    Public Property OfficeManager As Word16Manager

    Protected ReadOnly Property Self As AbstractWordStartupWorker
        Get
            Return Me
        End Get
    End Property

    Public MustOverride Sub InitializeStartup()

    Public MustOverride Sub RollbackStartup()

    ''' <summary>Word がダイアログを開くときに行う操作</summary>
    Protected Overridable Sub InteropDioalogMethod()
    End Sub

    ''' <summary>
    ''' <see cref="InteropDioalogMethod"/> を実行し、その間、caption のウィンドウを closeType のとおりに閉じます。
    ''' 監視は、メソッドが戻るか上限の時間がたつと終わります。
    ''' </summary>
    Protected Sub StartInteropDioalogCloseThread(caption As String, closeType As CloseDialogTypes)
        Dim finished As New ManualResetEvent(False)
        Dim watcher As New Thread(Sub()
                                      Dim limit = Date.Now + DialogWatchLimit
                                      Do Until finished.WaitOne(100) OrElse Date.Now > limit
                                          If closeType = CloseDialogTypes.SendEnter Then SendKeysTo(caption, "{ENTER}")
                                      Loop
                                  End Sub) With {.IsBackground = True}
        watcher.Start()
        Try
            InteropDioalogMethod()
        Finally
            finished.Set()
            watcher.Join()
        End Try
    End Sub

    ''' <summary>素材フォルダーのテンプレートを作業中の文書に添付します。ファイルがなければ何もしません。</summary>
    Protected Sub SetTemplateSource(fileName As String)
        Dim template = FileUtility.ResourceFileInDocument(New FileInfo(fileName))
        If Not template.Exists Then Return
        Self.OfficeManager.Application.ActiveDocument.AttachedTemplate = template.FullName
    End Sub

    ''' <summary>リボンの［ホーム］タブに戻します（Word のウィンドウにキー ヒント Alt+H を送ります）。</summary>
    Protected Sub BackToHomeTab()
        SendKeysTo(Self.OfficeManager.Application.Caption, "%H{ESC}{ESC}")
    End Sub

    ''' <summary>タイトルのウィンドウを前面にしてキーを送ります。そのウィンドウがなければ何もしません。</summary>
    Private Shared Sub SendKeysTo(title As String, keys As String)
        Try
            AppActivate(title)
        Catch ex As ArgumentException
            Return
        End Try
        SendKeys.SendWait(keys)
    End Sub

End Class
