Namespace Pelvera.ARKAD.Wizards
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CleanupUninstallWizard
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.chkScheduleTasks = New System.Windows.Forms.CheckBox()
        Me.chkStoredProfiles = New System.Windows.Forms.CheckBox()
        Me.chkWorkerFiles = New System.Windows.Forms.CheckBox()
        Me.chkUninstallProduct = New System.Windows.Forms.CheckBox()
        Me.cmdFinish = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLogo
        '
        Me.picLogo.Image = Global.My.Resources.Resources.CleanupLogo
        Me.picLogo.Location = New System.Drawing.Point(12, 12)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(72, 12)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(340, 48)
        Me.lblDescription.Text = "Choose what to remove from this computer, then click Finish."
        '
        'chkScheduleTasks
        '
        Me.chkScheduleTasks.Location = New System.Drawing.Point(24, 72)
        Me.chkScheduleTasks.Name = "chkScheduleTasks"
        Me.chkScheduleTasks.Size = New System.Drawing.Size(388, 24)
        Me.chkScheduleTasks.Text = "Remove the scheduled report tasks"
        '
        'chkStoredProfiles
        '
        Me.chkStoredProfiles.Location = New System.Drawing.Point(24, 100)
        Me.chkStoredProfiles.Name = "chkStoredProfiles"
        Me.chkStoredProfiles.Size = New System.Drawing.Size(388, 24)
        Me.chkStoredProfiles.Text = "Remove the stored sign-in profiles"
        '
        'chkWorkerFiles
        '
        Me.chkWorkerFiles.Location = New System.Drawing.Point(24, 128)
        Me.chkWorkerFiles.Name = "chkWorkerFiles"
        Me.chkWorkerFiles.Size = New System.Drawing.Size(388, 24)
        Me.chkWorkerFiles.Text = "Remove the settings, custom report and saved filter files"
        '
        'chkUninstallProduct
        '
        Me.chkUninstallProduct.Location = New System.Drawing.Point(24, 156)
        Me.chkUninstallProduct.Name = "chkUninstallProduct"
        Me.chkUninstallProduct.Size = New System.Drawing.Size(388, 24)
        Me.chkUninstallProduct.Text = "Uninstall ARKAD from this computer"
        '
        'cmdFinish
        '
        Me.cmdFinish.Location = New System.Drawing.Point(256, 196)
        Me.cmdFinish.Name = "cmdFinish"
        Me.cmdFinish.Size = New System.Drawing.Size(75, 23)
        Me.cmdFinish.Text = "&Finish"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(337, 196)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.Text = "Cancel"
        '
        'CleanupUninstallWizard
        '
        Me.AcceptButton = Me.cmdFinish
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(424, 231)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.chkScheduleTasks)
        Me.Controls.Add(Me.chkStoredProfiles)
        Me.Controls.Add(Me.chkWorkerFiles)
        Me.Controls.Add(Me.chkUninstallProduct)
        Me.Controls.Add(Me.cmdFinish)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CleanupUninstallWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ARKAD Uninstall Wizard"
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents chkScheduleTasks As System.Windows.Forms.CheckBox
    Friend WithEvents chkStoredProfiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkWorkerFiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkUninstallProduct As System.Windows.Forms.CheckBox
    Friend WithEvents cmdFinish As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
End Namespace
