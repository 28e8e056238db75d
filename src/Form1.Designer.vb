<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnBrowseLogFile = New System.Windows.Forms.Button()
        Me.btnBrowseFtpRoot = New System.Windows.Forms.Button()
        Me.txtLogFile = New System.Windows.Forms.TextBox()
        Me.txtFtpRoot = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblQueueSize = New System.Windows.Forms.Label()
        Me.lblLastActivity = New System.Windows.Forms.Label()
        Me.lblHeartbeat = New System.Windows.Forms.Label()
        Me.lblFilesMoved = New System.Windows.Forms.Label()
        Me.lblFoldersCreated = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnClearLog = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnBrowseLogFile)
        Me.GroupBox1.Controls.Add(Me.btnBrowseFtpRoot)
        Me.GroupBox1.Controls.Add(Me.txtLogFile)
        Me.GroupBox1.Controls.Add(Me.txtFtpRoot)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(884, 100)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Configuration"
        '
        'btnBrowseLogFile
        '
        Me.btnBrowseLogFile.Location = New System.Drawing.Point(790, 60)
        Me.btnBrowseLogFile.Name = "btnBrowseLogFile"
        Me.btnBrowseLogFile.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseLogFile.TabIndex = 5
        Me.btnBrowseLogFile.Text = "Browse..."
        Me.btnBrowseLogFile.UseVisualStyleBackColor = True
        '
        'btnBrowseFtpRoot
        '
        Me.btnBrowseFtpRoot.Location = New System.Drawing.Point(790, 30)
        Me.btnBrowseFtpRoot.Name = "btnBrowseFtpRoot"
        Me.btnBrowseFtpRoot.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseFtpRoot.TabIndex = 4
        Me.btnBrowseFtpRoot.Text = "Browse..."
        Me.btnBrowseFtpRoot.UseVisualStyleBackColor = True
        '
        'txtLogFile
        '
        Me.txtLogFile.Location = New System.Drawing.Point(120, 62)
        Me.txtLogFile.Name = "txtLogFile"
        Me.txtLogFile.Size = New System.Drawing.Size(664, 20)
        Me.txtLogFile.TabIndex = 3
        '
        'txtFtpRoot
        '
        Me.txtFtpRoot.Location = New System.Drawing.Point(120, 32)
        Me.txtFtpRoot.Name = "txtFtpRoot"
        Me.txtFtpRoot.Size = New System.Drawing.Size(664, 20)
        Me.txtFtpRoot.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 65)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Log File:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "FTP Root:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblQueueSize)
        Me.GroupBox2.Controls.Add(Me.lblLastActivity)
        Me.GroupBox2.Controls.Add(Me.lblHeartbeat)
        Me.GroupBox2.Controls.Add(Me.lblFilesMoved)
        Me.GroupBox2.Controls.Add(Me.lblFoldersCreated)
        Me.GroupBox2.Controls.Add(Me.lblStatus)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox2.Location = New System.Drawing.Point(0, 100)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(884, 90)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Status"
        '
        'lblQueueSize
        '
        Me.lblQueueSize.AutoSize = True
        Me.lblQueueSize.Location = New System.Drawing.Point(20, 65)
        Me.lblQueueSize.Name = "lblQueueSize"
        Me.lblQueueSize.Size = New System.Drawing.Size(79, 13)
        Me.lblQueueSize.TabIndex = 6
        Me.lblQueueSize.Text = "Queue Size: 0"
        '
        'lblLastActivity
        '
        Me.lblLastActivity.AutoSize = True
        Me.lblLastActivity.Location = New System.Drawing.Point(500, 65)
        Me.lblLastActivity.Name = "lblLastActivity"
        Me.lblLastActivity.Size = New System.Drawing.Size(110, 13)
        Me.lblLastActivity.TabIndex = 5
        Me.lblLastActivity.Text = "Last Activity: Never"
        '
        'lblHeartbeat
        '
        Me.lblHeartbeat.AutoSize = True
        Me.lblHeartbeat.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeartbeat.ForeColor = System.Drawing.Color.LimeGreen
        Me.lblHeartbeat.Location = New System.Drawing.Point(500, 30)
        Me.lblHeartbeat.Name = "lblHeartbeat"
        Me.lblHeartbeat.Size = New System.Drawing.Size(25, 24)
        Me.lblHeartbeat.TabIndex = 4
        Me.lblHeartbeat.Text = "●"
        '
        'lblFilesMoved
        '
        Me.lblFilesMoved.AutoSize = True
        Me.lblFilesMoved.Location = New System.Drawing.Point(350, 35)
        Me.lblFilesMoved.Name = "lblFilesMoved"
        Me.lblFilesMoved.Size = New System.Drawing.Size(76, 13)
        Me.lblFilesMoved.TabIndex = 3
        Me.lblFilesMoved.Text = "Files Moved: 0"
        '
        'lblFoldersCreated
        '
        Me.lblFoldersCreated.AutoSize = True
        Me.lblFoldersCreated.Location = New System.Drawing.Point(200, 35)
        Me.lblFoldersCreated.Name = "lblFoldersCreated"
        Me.lblFoldersCreated.Size = New System.Drawing.Size(93, 13)
        Me.lblFoldersCreated.TabIndex = 2
        Me.lblFoldersCreated.Text = "Folders Created: 0"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(117, 32)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(67, 16)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "Stopped"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Service Status:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtLog)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.Location = New System.Drawing.Point(0, 190)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(884, 321)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Activity Log"
        '
        'txtLog
        '
        Me.txtLog.BackColor = System.Drawing.Color.Black
        Me.txtLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLog.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.ForeColor = System.Drawing.Color.LightGreen
        Me.txtLog.Location = New System.Drawing.Point(3, 16)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(878, 302)
        Me.txtLog.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnClearLog)
        Me.Panel1.Controls.Add(Me.btnStop)
        Me.Panel1.Controls.Add(Me.btnStart)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 511)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(884, 50)
        Me.Panel1.TabIndex = 3
        '
        'btnClearLog
        '
        Me.btnClearLog.Location = New System.Drawing.Point(220, 12)
        Me.btnClearLog.Name = "btnClearLog"
        Me.btnClearLog.Size = New System.Drawing.Size(100, 30)
        Me.btnClearLog.TabIndex = 2
        Me.btnClearLog.Text = "Clear Log"
        Me.btnClearLog.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(114, 12)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(100, 30)
        Me.btnStop.TabIndex = 1
        Me.btnStop.Text = "Stop Service"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(8, 12)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(100, 30)
        Me.btnStart.TabIndex = 0
        Me.btnStart.Text = "Start Service"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(884, 561)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "Form1"
        Me.Text = "FTP Auto Folder Creator"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnBrowseLogFile As Button
    Friend WithEvents btnBrowseFtpRoot As Button
    Friend WithEvents txtLogFile As TextBox
    Friend WithEvents txtFtpRoot As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents lblStatus As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents txtLog As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnStop As Button
    Friend WithEvents btnStart As Button
    Friend WithEvents lblFilesMoved As Label
    Friend WithEvents lblFoldersCreated As Label
    Friend WithEvents btnClearLog As Button
    Friend WithEvents lblHeartbeat As Label
    Friend WithEvents lblLastActivity As Label
    Friend WithEvents lblQueueSize As Label
End Class
