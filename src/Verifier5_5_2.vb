Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.CustomUI

Imports Zalrovan.Mos.Mos2019.Core
Imports System
Imports System.IO
Imports System.Linq
Imports System.Xml


''' <summary>
''' 問題「6-5-2」の検証を行う機能を提供します。
''' </summary>
Public Class Verifier5_5_2
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 問題に固有の正解検証を行います。
    ''' </summary>
    ''' <returns>検証結果</returns>
    Protected Overrides Function VerifyInner() As Boolean

        '作業ファイルの検証
        'クイックアクセスツールバーのリボンの表示
        Dim work_pva = Me.GetPrintPreviewAndPrint(Me.WorkDocument)

        '答えファイルの検証
        'クイックアクセスツールバーのリボンの表示
        Dim answer_pva = Me.GetPrintPreviewAndPrint(Me.AnswerDocument)


        ' Both sides are reduced to a Boolean. Two files that both lack the toolbar part therefore
        ' count as a match.
        If work_pva.Equals(answer_pva) = False Then Return False


        Return True

    End Function

    ''' <summary>
    ''' Checks the per-user Word.officeUI file, not the document. It passes when the file is
    ''' missing, lists no ZoomTwoPages control, or its first such control has visible="false".
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim regPath = System.IO.Path.Combine(FileUtility.GetOfficeUiSettingsDirectory().FullName, "Word.officeUI")
        Dim regfile As FileInfo = New FileInfo(regPath)

        'レジストリファイルが存在しない場合は規定値が適用されているので合格 
        If regfile.Exists = False Then Return True

        Dim oXML As XmlDocument = New XmlDocument()
        ' Without a resolver, any DTD or external entity named in the file is not fetched while
        ' loading.
        oXML.XmlResolver = Nothing

        oXML.Load(regfile.FullName)

        Dim root As XmlElement = oXML.DocumentElement

        If root Is Nothing Then Return False

        For Each rusult As XmlElement In root.GetElementsByTagName("mso:control")

            '対象のレジストリを発見
            If rusult.GetAttribute("idQ") = "mso:ZoomTwoPages" Then
                ' Only the first matching control decides. The compare is case-sensitive, so
                ' "False" or a missing attribute fails.
                Return "false".Equals(rusult.GetAttribute("visible"))
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' True only when the document-specific quick access toolbar lists a PrintPreviewAndPrint clone
    ''' marked visible. Any missing level on the way returns False.
    ''' </summary>
    Private Function GetPrintPreviewAndPrint(document As WordprocessingDocument) As Boolean

        'OpenXMLの場所にアクセスする。
        'アクセスするカスタムのパーツ（CustomUIPart）　をクイックアクセスツールバーのカスタマイズに変える
        Dim part As DocumentFormat.OpenXml.Packaging.QuickAccessToolbarCustomizationsPart = document.Document.QuickAccessToolbarCustomizationsPart
        If part Is Nothing Then Return False

        '群1:CustomUI Part="CustomUIPart"
        Dim group1 As DocumentFormat.OpenXml.Office.CustomUI.CustomUI = part.CustomUI
        If group1 Is Nothing Then Return False

        '群2:CustomUI Part="Ribbon"
        Dim group2 As DocumentFormat.OpenXml.Office.CustomUI.Ribbon = group1.Ribbon
        If group2 Is Nothing Then Return False

        '群3:CustomUI Part="QuickAccessToolbar"
        Dim group3 As DocumentFormat.OpenXml.Office.CustomUI.QuickAccessToolbar = group2.QuickAccessToolbar
        If group3 Is Nothing Then Return False

        '群4:CustomUI Part="DocumentSpecificQuickAccessToolbarControls"
        Dim group4 As DocumentFormat.OpenXml.Office.CustomUI.DocumentSpecificQuickAccessToolbarControls = group3.DocumentSpecificQuickAccessToolbarControls
        If group4 Is Nothing Then Return False

        '群5:QuickAccessToolbarControlClone
        Dim group5 As QuickAccessToolbarControlClone = group4.Descendants(Of QuickAccessToolbarControlClone).
            Where(Function(c) CStr(c.IdQ) = "mso:PrintPreviewAndPrint").FirstOrDefault
        If group5 Is Nothing Then Return False


        Return group5.Visible.Value
    End Function

End Class
