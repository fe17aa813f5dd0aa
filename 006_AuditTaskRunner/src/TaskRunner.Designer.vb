<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskRunner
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

    Private WithEvents ElapseTimer As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ElapseTimer = New System.Windows.Forms.Timer(Me.components)
        Me.bgWorker = New System.ComponentModel.BackgroundWorker()
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.txtTaskValue = New System.Windows.Forms.TextBox()
        Me.lblTaskName = New System.Windows.Forms.Label()
        Me.lblDateTime = New System.Windows.Forms.Label()
        Me.lblSrcProvider = New System.Windows.Forms.Label()
        Me.panel3 = New System.Windows.Forms.Panel()
        Me.lblTaskSrc = New System.Windows.Forms.Label()
        Me.lblCOpyCurrentProgress = New System.Windows.Forms.Label()
        Me.ElapsedTimeLabel = New System.Windows.Forms.Label()
        Me.TimeLabel = New System.Windows.Forms.Label()
        Me.btnEndTask = New System.Windows.Forms.Button()
        Me.progressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblOverallProgress = New System.Windows.Forms.Label()
        Me.panel2 = New System.Windows.Forms.Panel()
        Me.panel1.SuspendLayout()
        Me.panel3.SuspendLayout()
        Me.panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'bgWorker
        '
        Me.bgWorker.WorkerReportsProgress = True
        Me.bgWorker.WorkerSupportsCancellation = True
        '
        'panel1
        '
        Me.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel1.Controls.Add(Me.txtTaskValue)
        Me.panel1.Controls.Add(Me.lblTaskName)
        Me.panel1.Controls.Add(Me.lblDateTime)
        Me.panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.panel1.Location = New System.Drawing.Point(0, 0)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(504, 28)
        Me.panel1.TabIndex = 30
        '
        'txtTaskValue
        '
        Me.txtTaskValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTaskValue.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTaskValue.Location = New System.Drawing.Point(391, 7)
        Me.txtTaskValue.Name = "txtTaskValue"
        Me.txtTaskValue.ReadOnly = True
        Me.txtTaskValue.Size = New System.Drawing.Size(100, 14)
        Me.txtTaskValue.TabIndex = 5
        '
        'lblTaskName
        '
        Me.lblTaskName.AutoSize = True
        Me.lblTaskName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTaskName.Location = New System.Drawing.Point(310, 7)
        Me.lblTaskName.Name = "lblTaskName"
        Me.lblTaskName.Size = New System.Drawing.Size(72, 13)
        Me.lblTaskName.TabIndex = 4
        Me.lblTaskName.Text = "Task Name:"
        '
        'lblDateTime
        '
        Me.lblDateTime.AutoSize = True
        Me.lblDateTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDateTime.Location = New System.Drawing.Point(7, 7)
        Me.lblDateTime.Name = "lblDateTime"
        Me.lblDateTime.Size = New System.Drawing.Size(89, 13)
        Me.lblDateTime.TabIndex = 1
        Me.lblDateTime.Text = "Date and Time"
        '
        'lblSrcProvider
        '
        Me.lblSrcProvider.AutoSize = True
        Me.lblSrcProvider.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSrcProvider.Location = New System.Drawing.Point(81, 37)
        Me.lblSrcProvider.Name = "lblSrcProvider"
        Me.lblSrcProvider.Size = New System.Drawing.Size(73, 13)
        Me.lblSrcProvider.TabIndex = 27
        Me.lblSrcProvider.Text = "Audit Reports"
        '
        'panel3
        '
        Me.panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel3.Controls.Add(Me.panel1)
        Me.panel3.Controls.Add(Me.lblSrcProvider)
        Me.panel3.Controls.Add(Me.lblTaskSrc)
        Me.panel3.Controls.Add(Me.lblCOpyCurrentProgress)
        Me.panel3.Controls.Add(Me.ElapsedTimeLabel)
        Me.panel3.Controls.Add(Me.TimeLabel)
        Me.panel3.Controls.Add(Me.btnEndTask)
        Me.panel3.Controls.Add(Me.progressBar1)
        Me.panel3.Controls.Add(Me.lblOverallProgress)
        Me.panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panel3.Location = New System.Drawing.Point(0, 0)
        Me.panel3.Name = "panel3"
        Me.panel3.Size = New System.Drawing.Size(506, 146)
        Me.panel3.TabIndex = 10
        '
        'lblTaskSrc
        '
        Me.lblTaskSrc.AutoSize = True
        Me.lblTaskSrc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTaskSrc.Location = New System.Drawing.Point(7, 37)
        Me.lblTaskSrc.Name = "lblTaskSrc"
        Me.lblTaskSrc.Size = New System.Drawing.Size(68, 13)
        Me.lblTaskSrc.TabIndex = 26
        Me.lblTaskSrc.Text = "Category:  "
        '
        'lblCOpyCurrentProgress
        '
        Me.lblCOpyCurrentProgress.AutoSize = True
        Me.lblCOpyCurrentProgress.Location = New System.Drawing.Point(96, 63)
        Me.lblCOpyCurrentProgress.Name = "lblCOpyCurrentProgress"
        Me.lblCOpyCurrentProgress.Size = New System.Drawing.Size(0, 13)
        Me.lblCOpyCurrentProgress.TabIndex = 25
        '
        'ElapsedTimeLabel
        '
        Me.ElapsedTimeLabel.AutoSize = True
        Me.ElapsedTimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ElapsedTimeLabel.Location = New System.Drawing.Point(8, 116)
        Me.ElapsedTimeLabel.Name = "ElapsedTimeLabel"
        Me.ElapsedTimeLabel.Size = New System.Drawing.Size(84, 13)
        Me.ElapsedTimeLabel.TabIndex = 22
        Me.ElapsedTimeLabel.Text = "Elapsed Time:"
        '
        'TimeLabel
        '
        Me.TimeLabel.AutoSize = True
        Me.TimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeLabel.Location = New System.Drawing.Point(96, 116)
        Me.TimeLabel.Name = "TimeLabel"
        Me.TimeLabel.Size = New System.Drawing.Size(67, 13)
        Me.TimeLabel.TabIndex = 21
        Me.TimeLabel.Text = "00.00:00:00"
        '
        'btnEndTask
        '
        Me.btnEndTask.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEndTask.Location = New System.Drawing.Point(417, 111)
        Me.btnEndTask.Name = "btnEndTask"
        Me.btnEndTask.Size = New System.Drawing.Size(75, 23)
        Me.btnEndTask.TabIndex = 2
        Me.btnEndTask.Text = "&Stop"
        Me.btnEndTask.UseVisualStyleBackColor = True
        '
        'progressBar1
        '
        Me.progressBar1.Location = New System.Drawing.Point(11, 82)
        Me.progressBar1.MarqueeAnimationSpeed = 30
        Me.progressBar1.Name = "progressBar1"
        Me.progressBar1.Size = New System.Drawing.Size(481, 23)
        Me.progressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.progressBar1.TabIndex = 1
        '
        'lblOverallProgress
        '
        Me.lblOverallProgress.AutoSize = True
        Me.lblOverallProgress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOverallProgress.Location = New System.Drawing.Point(8, 63)
        Me.lblOverallProgress.Name = "lblOverallProgress"
        Me.lblOverallProgress.Size = New System.Drawing.Size(159, 13)
        Me.lblOverallProgress.TabIndex = 0
        Me.lblOverallProgress.Text = "Getting audit information..."
        '
        'panel2
        '
        Me.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel2.Controls.Add(Me.panel3)
        Me.panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panel2.Location = New System.Drawing.Point(0, 0)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(508, 148)
        Me.panel2.TabIndex = 6
        '
        'TaskRunner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(508, 148)
        Me.Controls.Add(Me.panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TaskRunner"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Task Runner"
        Me.panel1.ResumeLayout(False)
        Me.panel1.PerformLayout()
        Me.panel3.ResumeLayout(False)
        Me.panel3.PerformLayout()
        Me.panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents bgWorker As System.ComponentModel.BackgroundWorker
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents txtTaskValue As System.Windows.Forms.TextBox
    Private WithEvents lblTaskName As System.Windows.Forms.Label
    Private WithEvents lblDateTime As System.Windows.Forms.Label
    Private WithEvents lblSrcProvider As System.Windows.Forms.Label
    Private WithEvents panel3 As System.Windows.Forms.Panel
    Private WithEvents lblTaskSrc As System.Windows.Forms.Label
    Private WithEvents lblCOpyCurrentProgress As System.Windows.Forms.Label
    Friend WithEvents ElapsedTimeLabel As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Private WithEvents btnEndTask As System.Windows.Forms.Button
    Private WithEvents progressBar1 As System.Windows.Forms.ProgressBar
    Private WithEvents lblOverallProgress As System.Windows.Forms.Label
    Private WithEvents panel2 As System.Windows.Forms.Panel


End Class
