Namespace ActiveDirectory
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusUpdaterForm
    Inherits System.Windows.Forms.Form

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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._pgBar = New System.Windows.Forms.ProgressBar()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me._lblCurrentProgress = New System.Windows.Forms.Label()
        Me._lblDescription = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'pgBar
        '
        Me._pgBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._pgBar.Location = New System.Drawing.Point(-1, 65)
        Me._pgBar.Name = "pgBar"
        Me._pgBar.Size = New System.Drawing.Size(327, 23)
        Me._pgBar.TabIndex = 12
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(105, 92)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(83, 25)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'lblCurrentProgress
        '
        Me._lblCurrentProgress.Location = New System.Drawing.Point(1, 39)
        Me._lblCurrentProgress.Name = "lblCurrentProgress"
        Me._lblCurrentProgress.Size = New System.Drawing.Size(315, 23)
        Me._lblCurrentProgress.TabIndex = 10
        Me._lblCurrentProgress.Text = "Collecting more resource details..."
        '
        'lblDescription
        '
        Me._lblDescription.Location = New System.Drawing.Point(1, 14)
        Me._lblDescription.Name = "lblDescription"
        Me._lblDescription.Size = New System.Drawing.Size(315, 18)
        Me._lblDescription.TabIndex = 9
        Me._lblDescription.Text = "Preparing for resoures..."
        '
        'frmstatusUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(328, 120)
        Me.ControlBox = False
        Me.Controls.Add(Me._pgBar)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me._lblCurrentProgress)
        Me.Controls.Add(Me._lblDescription)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmstatusUpdater"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents _pgBar As System.Windows.Forms.ProgressBar
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents _lblCurrentProgress As System.Windows.Forms.Label
    Friend WithEvents _lblDescription As System.Windows.Forms.Label
End Class
End Namespace
