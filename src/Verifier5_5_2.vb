' Compares whether the Print Preview and Print control is shown on the document-specific quick
' access toolbar in the work and answer documents. Separately, it inspects the saved UI
' customization file on disk for the Zoom Two Pages control. GetPrintPreviewAndPrint walks the
' customization part down to that control and yields its visibility, counting any missing level as
' not shown. VerifyInnerMistake reads Word.officeUI from disk rather than from the document.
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
        Dim workShowsPrintPreview = Me.GetPrintPreviewAndPrint(Me.WorkDocument)

        '答えファイルの検証
        'クイックアクセスツールバーのリボンの表示
        Dim answerShowsPrintPreview = Me.GetPrintPreviewAndPrint(Me.AnswerDocument)


        ' Passes when both sides agree, e.g. True and True; a work file without the part gives
        ' False and fails against an answer that shows the control.
        If workShowsPrintPreview.Equals(answerShowsPrintPreview) = False Then Return False


        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim officeUiPath = System.IO.Path.Combine(FileUtility.GetOfficeUiSettingsDirectory().FullName, "Word.officeUI")
        Dim officeUiFile As FileInfo = New FileInfo(officeUiPath)

        'レジストリファイルが存在しない場合は規定値が適用されているので合格 
        If officeUiFile.Exists = False Then Return True

        Dim oXML As XmlDocument = New XmlDocument()
        ' With no resolver, external DTDs or entities are not fetched while loading.
        oXML.XmlResolver = Nothing

        oXML.Load(officeUiFile.FullName)

        Dim root As XmlElement = oXML.DocumentElement

        If root Is Nothing Then Return False

        ' GetElementsByTagName matches the qualified name, so control elements are found only
        ' under the mso prefix.
        For Each controlElement As XmlElement In root.GetElementsByTagName("mso:control")

            '対象のレジストリを発見
            If controlElement.GetAttribute("idQ") = "mso:ZoomTwoPages" Then
                ' The first ZoomTwoPages entry decides, and it passes only if visible is exactly
                ' "false"; when there is no such entry, the loop falls through to a pass.
                Return "false".Equals(controlElement.GetAttribute("visible"))
            End If

        Next

        Return True

    End Function

    Private Function GetPrintPreviewAndPrint(document As WordprocessingDocument) As Boolean

        'OpenXMLの場所にアクセスする。
        'アクセスするカスタムのパーツ（CustomUIPart）　をクイックアクセスツールバーのカスタマイズに変える
        Dim part As DocumentFormat.OpenXml.Packaging.QuickAccessToolbarCustomizationsPart = document.Document.QuickAccessToolbarCustomizationsPart
        If part Is Nothing Then Return False

        '群1:CustomUI Part="CustomUIPart"
        Dim customUiElement As DocumentFormat.OpenXml.Office.CustomUI.CustomUI = part.CustomUI
        If customUiElement Is Nothing Then Return False

        '群2:CustomUI Part="Ribbon"
        Dim ribbonElement As DocumentFormat.OpenXml.Office.CustomUI.Ribbon = customUiElement.Ribbon
        If ribbonElement Is Nothing Then Return False

        '群3:CustomUI Part="QuickAccessToolbar"
        Dim toolbarElement As DocumentFormat.OpenXml.Office.CustomUI.QuickAccessToolbar = ribbonElement.QuickAccessToolbar
        If toolbarElement Is Nothing Then Return False

        '群4:CustomUI Part="DocumentSpecificQuickAccessToolbarControls"
        Dim documentControls As DocumentFormat.OpenXml.Office.CustomUI.DocumentSpecificQuickAccessToolbarControls = toolbarElement.DocumentSpecificQuickAccessToolbarControls
        If documentControls Is Nothing Then Return False

        '群5:QuickAccessToolbarControlClone
        Dim printPreviewClone As QuickAccessToolbarControlClone = documentControls.Descendants(Of QuickAccessToolbarControlClone).
            Where(Function(c) CStr(c.IdQ) = "mso:PrintPreviewAndPrint").FirstOrDefault
        If printPreviewClone Is Nothing Then Return False


        ' Visibility as recorded on the clone element; every missing level above already returned
        ' False, so an absent control and a hidden one look the same to the caller.
        Return printPreviewClone.Visible.Value
    End Function

End Class
