' Checks the settings and styles of the work document once protection and style locks are meant to
' be lifted. Document protection and the auto-format override must be absent, and no latent style
' exception may carry a locked attribute. Of the two style lock settings, the theme one must be
' present and the quick style set one must be absent. The first unmet condition returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 検証手順33-3
''' </summary>
Public Class Verifier2_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ' １．オートフォーマットに関するオプションが、既定の設定通りに設定変更されているか
    '<xsd:element name="autoFormatOverride" type="CT_OnOff" minOccurs="0"/>

    ' ２．スタイルのロックを解除したか
    '<xsd:element name="styleLockTheme" type="CT_OnOff" minOccurs="0"/>
    '<xsd:element name="styleLockQFSet" type="CT_OnOff" minOccurs="0"/>

    ' ３．ドキュメントを保護解除する。
    '<xsd:element name="documentProtection" type="CT_DocProtect" minOccurs="0"/>

    ''' <summary>
    ''' 検証を実行して結果を返す
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim documentProtectionW = WorkDocument.Settings.DocumentProtection
        If documentProtectionW IsNot Nothing Then Return False
        Dim documentProtectionA = AnswerDocument.Settings.DocumentProtection

        Dim stylesElementW = WorkDocument.StyleDefinitionsPart.Styles
        Dim stylesElementA = AnswerDocument.StyleDefinitionsPart.Styles

        ' Each latent style exception is inspected, and any locked attribute fails the check
        ' whatever its value.
        For Each lsei As LatentStyleExceptionInfo In stylesElementW.LatentStyles
            ' ４．スタイルが個別にロックされている場合、すべて解除する。
            ' <xsd:element name="lsdExceptions" type="CT_LsdException" minOccurs="0" maxOccurs="376"/>
            If lsei.Locked IsNot Nothing Then
                Return False
            End If
        Next

        ' 解除されていることを確認。
        If documentProtectionW IsNot Nothing Then Return False

        ' オートフォーマットのオプションの設定を確認する。
        If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then Return False

        ' 意図通りスタイルロックが解除されている事を確認。
        If WorkDocument.Settings.StyleLockThemesPart Is Nothing Then Return False
        ' StyleLockThemesPart and StyleLockStylesPart are the Open XML SDK properties for the
        ' styleLockTheme and styleLockQFSet elements listed above.
        If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then Return False

        ' 保護解除されていることを確認。
        If WorkDocument.Settings.DocumentProtection IsNot Nothing Then Return False

        Return True
    End Function

End Class
