' Stand-in for Microsoft Word, the host program, and its interop assembly Microsoft.Office.Interop.Word.
' Word can't run here. This holds only the members that src/ and core/ call: it opens the .docx/.docm
' given to it (its VBA project is read from the file, see VBProject.vb), keeps the attached template
' and the mail-merge state, and shows no window or dialog.

''' <summary>Word の起動中のインスタンス</summary>
Public Class Application

    ''' <summary>
    ''' Each Open replaces ActiveDocument and Documents keeps no list, unlike Word, whose Documents
    ''' collection holds every open document.
    ''' </summary>
    Public Sub New()
        Documents = New Documents(Me)
    End Sub

    Public ReadOnly Property Documents As Documents

    Public Property ActiveDocument As Document

    ''' <summary>Word のウィンドウのタイトル</summary>
    Public ReadOnly Property Caption As String = "Word"

    ''' <summary>Word のウィンドウを前面にします（ウィンドウはありません）。</summary>
    Public Sub Activate()
    End Sub

End Class

Public Class Documents

    Private ReadOnly _application As Application

    Friend Sub New(application As Application)
        _application = application
    End Sub

    ''' <summary>文書を開き、作業中の文書にします。</summary>
    Public Function Open(ByRef FileName As Object) As Document
        _application.ActiveDocument = New Document(CStr(FileName))
        Return _application.ActiveDocument
    End Function

End Class

Public Class Document

    Friend Sub New(fileName As String)
        VBProject = New Global.Microsoft.Vbe.Interop.VBProject(fileName)
    End Sub

    ''' <summary>添付したテンプレートのパス</summary>
    Public Property AttachedTemplate As Object

    Public ReadOnly Property MailMerge As New MailMerge()

    Public ReadOnly Property VBProject As Global.Microsoft.Vbe.Interop.VBProject

End Class

Public Class MailMerge

    Public Property MainDocumentType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument

    Public Property ViewMailMergeFieldCodes As Integer = -1

    Public ReadOnly Property DataSource As New MailMergeDataSource()

    ''' <summary>差し込みのデータ ファイルを開き、最初のレコードを作業中にします。</summary>
    Public Sub OpenDataSource(Name As String, Optional ByRef Format As Object = Nothing, Optional ByRef ConfirmConversions As Object = Nothing,
                              Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef LinkToSource As Object = Nothing,
                              Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing,
                              Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing,
                              Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing,
                              Optional ByRef Connection As Object = Nothing, Optional ByRef SQLStatement As Object = Nothing,
                              Optional ByRef SQLStatement1 As Object = Nothing, Optional ByRef OpenExclusive As Object = Nothing,
                              Optional ByRef SubType As Object = Nothing)
        ' Only Name is used: the file must exist, and every other argument is ignored, unlike
        ' Word, where Format, Connection and SQLStatement shape how the data source is read.
        If Not File.Exists(Name) Then Throw New FileNotFoundException("Word cannot open the data source.", Name)
        DataSource.Name = Name
        DataSource.ActiveRecord = WdMailMergeActiveRecord.wdFirstRecord
    End Sub

End Class

Public Class MailMergeDataSource

    Private _record As Integer = WdMailMergeActiveRecord.wdNoActiveRecord

    Public Property Name As String = ""

    ''' <summary>作業中のレコードの番号（1 から）。設定には番号か、次・最初のレコードを表す値を使います。</summary>
    Public Property ActiveRecord As WdMailMergeActiveRecord
        Get
            Return _record
        End Get
        Set(value As WdMailMergeActiveRecord)
            Select Case value
                Case WdMailMergeActiveRecord.wdFirstRecord
                    _record = 1
                Case WdMailMergeActiveRecord.wdNextDataSourceRecord
                    _record += 1
                Case Else
                    If value <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                    _record = value
            End Select
        End Set
    End Property

End Class

Public Enum WdMailMergeMainDocType
    wdNotAMergeDocument = -1
    wdFormLetters = 0
End Enum

Public Enum WdMailMergeActiveRecord
    wdNoActiveRecord = -1
    wdFirstRecord = -4
    wdNextDataSourceRecord = -8
End Enum
