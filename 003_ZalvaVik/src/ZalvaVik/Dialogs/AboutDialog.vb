' Declares the designer half of an About dialog form, holding the controls and a few private
' fields of evaluation and localization state. The controls cover two sets of license detail
' fields, each a label paired with a text box, plus maintenance status, a banner, agreement and
' purchase links and an upgrade button. Dispose releases the designer's component container before
' letting the base form release its own resources.
Namespace ZalvaVik.Dialogs
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Public Class AboutDialog
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The container is released only on an explicit dispose, not from a finalizer, and
            ' only if it was ever created, so a form with no components skips this step safely.
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
            ' The base call runs in both cases, after the container, so the form's handle and
            ' child controls are always released.
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private _components As System.ComponentModel.IContainer

        ''' <summary>
        ''' WithEvents lets methods declared with Handles attach to these controls, and Friend
        ''' exposes them to other code in the same assembly.
        ''' </summary>
        Friend WithEvents lblSingleNFRCDescription As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCExpriesOn As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCRemainingDays As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCValidTo As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCValidFrom As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCLicensedTo As System.Windows.Forms.Label
        Friend WithEvents lblSingleNFRCLicenseType As System.Windows.Forms.Label
        Friend WithEvents PnlNFRConsultingLicenseDetails As System.Windows.Forms.Panel
        Friend WithEvents txtNFRCDescription As System.Windows.Forms.TextBox
        Friend WithEvents lblNFRCDescription As System.Windows.Forms.Label
        Friend WithEvents txtNFRCExpiresOn As System.Windows.Forms.TextBox
        Friend WithEvents lblNFRCExpiresOn As System.Windows.Forms.Label
        Friend WithEvents txtNFRCRemainingDays As System.Windows.Forms.TextBox
        Friend WithEvents lblNFRCRemainingDays As System.Windows.Forms.Label
        Friend WithEvents lblNFRCValidTo As System.Windows.Forms.Label
        Friend WithEvents txtNFRCValidTo As System.Windows.Forms.TextBox
        Friend WithEvents txtNFRCValidFrom As System.Windows.Forms.TextBox
        Friend WithEvents lblNFRCValidFrom As System.Windows.Forms.Label
        Friend WithEvents lblNFRCLicenseType As System.Windows.Forms.Label
        Friend WithEvents txtNFRCLicenseType As System.Windows.Forms.TextBox
        Friend WithEvents lblNFRCLicenseto As System.Windows.Forms.Label
        Friend WithEvents txtNFRCLicenseto As System.Windows.Forms.TextBox
        Friend WithEvents PnlNFRValidDetails As System.Windows.Forms.Panel
        Friend WithEvents lblSingleMaintanenceStatus As System.Windows.Forms.Label
        Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
        Friend WithEvents txtProductBanner As System.Windows.Forms.TextBox
        Friend WithEvents cmdLicenseAgreement As System.Windows.Forms.Button
        Friend WithEvents linkAgreement As System.Windows.Forms.LinkLabel
        Friend WithEvents lblPurchaseLink As System.Windows.Forms.LinkLabel
        Friend WithEvents cmdUpgrade As System.Windows.Forms.Button
        Friend WithEvents PnlSingleNFRValidDetails As System.Windows.Forms.Panel
        Friend WithEvents txtMaintenanceStatus As System.Windows.Forms.TextBox
        Friend WithEvents txtSingleMaintanenceStatus As System.Windows.Forms.TextBox
        Friend WithEvents lblSupport As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label

#Region "Declarations"
        ''' <summary>
        ''' As a Short this holds at most 32767 days.
        ''' </summary>
        Private _evalDurationDays As Short
        Private _evaluation As Fennodex_LicEvaluation
        ''' <summary>
        ''' These two fields hold delegates whose types are nested inside the evaluation type
        ''' declared just above.
        ''' </summary>
        Private _appDataFolderChangeCallback As Fennodex_LicEvaluation.AppDataFolderChangeCallback
        Private _upgradeCallback As Fennodex_LicEvaluation.UpgradeCallback
        ''' <summary>
        ''' A ResourceManager looks up resources by name, which lets the dialog's text be fetched at
        ''' run time rather than fixed here.
        ''' </summary>
        Private _resourceManager As System.Resources.ResourceManager
        Private _languageId As Short
#End Region
    End Class
End Namespace
