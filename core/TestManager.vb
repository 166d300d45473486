''' <summary>試験の動作モード</summary>
Public Enum TestMode
    ''' <summary>練習モード</summary>
    Practice
    Sample
    ''' <summary>Office365 テストモード</summary>
    Production
    Classroom
    ''' <summary>問題ファイルの場合</summary>
    FirstTestContent
End Enum

''' <summary>実行中の試験を保持します。値は試験プログラムが設定します。</summary>
Public Class TestManager

    Public Shared ReadOnly Property Instance As New TestManager

    ''' <summary>実行中の試験の内容</summary>
    Public Property CurrentTestContent As TestContent

End Class

''' <summary>実行中の試験の内容</summary>
Public MustInherit Class TestContent
    Public Property TestMode As TestMode
End Class

''' <summary>練習モードの試験の内容</summary>
Public Class PracticeTestContent
    Inherits TestContent

    Public Sub New()
        TestMode = TestMode.Practice
    End Sub

    ''' <summary>実行中の問題</summary>
    Public Property CurrentTask As TaskRow

    Public Property CurrentTaskId As Integer
End Class

''' <summary>本番の試験の内容</summary>
Public Class RealTestContent
    Inherits TestContent

    Public Property CurrentProjectId As Integer

    ''' <summary>実提出時のプロジェクトごとの作業ファイルの最終状態</summary>
    Public ReadOnly Property LastStatuses As New Dictionary(Of ProjectRow, Word16Manager.Word15Status)
End Class

''' <summary>問題（タスク）</summary>
Public Class TaskRow
    Public Property ProjectRow As ProjectRow
    Public Property Number As Integer

    Public ReadOnly Property ProjectId As Integer
        Get
            Return ProjectRow.ProjectId
        End Get
    End Property
End Class

''' <summary>プロジェクト</summary>
Public Class ProjectRow
    Public Property ProjectId As Integer
End Class
