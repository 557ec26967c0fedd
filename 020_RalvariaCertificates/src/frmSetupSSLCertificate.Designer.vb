<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetupSSLCertificate
    Inherits Forms.frmRTLBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupSSLCertificate))
        Me.btnGenerateSelfSignedCert = New System.Windows.Forms.Button()
        Me.btnFindCertificate = New System.Windows.Forms.Button()
        Me.btnShowCertificate = New System.Windows.Forms.Button()
        Me.cboStoreLocation = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboStoreName = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboSearchType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSearchValue = New System.Windows.Forms.TextBox()
        Me.lblSelectedCertificateInfo = New System.Windows.Forms.Label()
        Me.btnUseCertificate = New System.Windows.Forms.Button()
        Me.btnSelectWithDialog = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnGenerateSelfSignedCert
        '
        resources.ApplyResources(Me.btnGenerateSelfSignedCert, "btnGenerateSelfSignedCert")
        Me.btnGenerateSelfSignedCert.Name = "btnGenerateSelfSignedCert"
        Me.btnGenerateSelfSignedCert.UseVisualStyleBackColor = True
        '
        'btnFindCertificate
        '
        resources.ApplyResources(Me.btnFindCertificate, "btnFindCertificate")
        Me.btnFindCertificate.Name = "btnFindCertificate"
        Me.btnFindCertificate.UseVisualStyleBackColor = True
        '
        'btnShowCertificate
        '
        resources.ApplyResources(Me.btnShowCertificate, "btnShowCertificate")
        Me.btnShowCertificate.Name = "btnShowCertificate"
        Me.btnShowCertificate.UseVisualStyleBackColor = True
        '
        'cboStoreLocation
        '
        Me.cboStoreLocation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboStoreLocation, "cboStoreLocation")
        Me.cboStoreLocation.FormattingEnabled = True
        Me.cboStoreLocation.Items.AddRange(New Object() {resources.GetString("cboStoreLocation.Items"), resources.GetString("cboStoreLocation.Items1")})
        Me.cboStoreLocation.Name = "cboStoreLocation"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cboStoreName
        '
        Me.cboStoreName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboStoreName, "cboStoreName")
        Me.cboStoreName.FormattingEnabled = True
        Me.cboStoreName.Items.AddRange(New Object() {resources.GetString("cboStoreName.Items"), resources.GetString("cboStoreName.Items1")})
        Me.cboStoreName.Name = "cboStoreName"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'cboSearchType
        '
        Me.cboSearchType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboSearchType, "cboSearchType")
        Me.cboSearchType.FormattingEnabled = True
        Me.cboSearchType.Items.AddRange(New Object() {resources.GetString("cboSearchType.Items"), resources.GetString("cboSearchType.Items1")})
        Me.cboSearchType.Name = "cboSearchType"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtSearchValue
        '
        resources.ApplyResources(Me.txtSearchValue, "txtSearchValue")
        Me.txtSearchValue.Name = "txtSearchValue"
        '
        'lblSelectedCertificateInfo
        '
        resources.ApplyResources(Me.lblSelectedCertificateInfo, "lblSelectedCertificateInfo")
        Me.lblSelectedCertificateInfo.Name = "lblSelectedCertificateInfo"
        '
        'btnUseCertificate
        '
        resources.ApplyResources(Me.btnUseCertificate, "btnUseCertificate")
        Me.btnUseCertificate.Name = "btnUseCertificate"
        Me.btnUseCertificate.UseVisualStyleBackColor = True
        '
        'btnSelectWithDialog
        '
        resources.ApplyResources(Me.btnSelectWithDialog, "btnSelectWithDialog")
        Me.btnSelectWithDialog.Name = "btnSelectWithDialog"
        Me.btnSelectWithDialog.UseVisualStyleBackColor = True
        '
        'frmSetupSSLCertificate
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnSelectWithDialog)
        Me.Controls.Add(Me.btnUseCertificate)
        Me.Controls.Add(Me.lblSelectedCertificateInfo)
        Me.Controls.Add(Me.txtSearchValue)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cboSearchType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboStoreName)
        Me.Controls.Add(Me.cboStoreLocation)
        Me.Controls.Add(Me.btnShowCertificate)
        Me.Controls.Add(Me.btnFindCertificate)
        Me.Controls.Add(Me.btnGenerateSelfSignedCert)
        Me.Name = "frmSetupSSLCertificate"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnGenerateSelfSignedCert As Windows.Forms.Button
    Friend WithEvents btnFindCertificate As Windows.Forms.Button
    Friend WithEvents btnShowCertificate As Windows.Forms.Button
    Friend WithEvents cboStoreLocation As Windows.Forms.ComboBox
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents cboStoreName As Windows.Forms.ComboBox
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents cboSearchType As Windows.Forms.ComboBox
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents txtSearchValue As Windows.Forms.TextBox
    Friend WithEvents lblSelectedCertificateInfo As Windows.Forms.Label
    Friend WithEvents btnUseCertificate As Windows.Forms.Button
    Friend WithEvents btnSelectWithDialog As Windows.Forms.Button
End Class
