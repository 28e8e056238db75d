' Runs a Windows Forms front end for an FTP folder-creation service. Start checks the two paths,
' builds an FTPAutoFolderCreator from them and this form, and routes its LogMessage events into a
' capped, auto-scrolling log box. A half-second timer polls the handler's counters, queue size and
' last-activity time into labels, and a one-second heartbeat pulses an indicator that turns orange
' or red as activity goes stale. Stop and form closing unsubscribe, stop the handler and clear the
' field, which is what makes both timer callbacks go idle.
Imports System.IO

Public Class Form1
    ''' <summary>
    ''' Nothing while stopped; both timer callbacks test this field, so clearing it is how they stop
    ''' doing work.
    ''' </summary>
    Private handler As FTPAutoFolderCreator
    Private logUpdateTimer As Timer
    Private heartbeatTimer As Timer
    ''' <summary>
    ''' Flips on each heartbeat tick to alternate between the large and small indicator styles.
    ''' </summary>
    Private heartbeatState As Boolean = False
    ''' <summary>
    ''' Upper bound on lines kept in txtLog; AppendLog trims from the top past this.
    ''' </summary>
    Private Const MAX_LOG_LINES As Integer = 3000

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "FTP Auto Folder Creator v2.0"
        Me.Size = New Size(900, 620)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' Initialize controls
        InitializeControls()

        ' Start log update timer
        logUpdateTimer = New Timer()
        ' Runs from load to close whether or not the service is running; UpdateLogDisplay returns
        ' at once while handler is Nothing.
        logUpdateTimer.Interval = 500 ' Update every 500ms
        AddHandler logUpdateTimer.Tick, AddressOf UpdateLogDisplay
        logUpdateTimer.Start()

        ' Start heartbeat timer
        heartbeatTimer = New Timer()
        heartbeatTimer.Interval = 1000 ' Blink every second
        ' Only wired here; the heartbeat is started by Start and stopped by Stop, so it blinks
        ' only while a handler exists.
        AddHandler heartbeatTimer.Tick, AddressOf UpdateHeartbeat
    End Sub

    Private Sub InitializeControls()
        ' Puts the controls in the same state that Stop leaves them in.
        lblStatus.Text = "Stopped"
        lblStatus.ForeColor = Color.Red
        btnStart.Enabled = True
        btnStop.Enabled = False
        btnClearLog.Enabled = True
        txtFtpRoot.Text = "D:\FTP-root"
        txtLogFile.Text = "D:\FTP-root\logging\filezilla.log"
        txtLog.ReadOnly = True
        txtLog.BackColor = Color.Black
        txtLog.ForeColor = Color.LightGreen
        txtLog.Font = New Font("Consolas", 9)
        
        ' Initialize heartbeat
        lblHeartbeat.Text = "●"
        lblHeartbeat.ForeColor = Color.Gray
        
        ' Initialize status labels
        lblLastActivity.Text = "Last Activity: Never"
        lblQueueSize.Text = "Queue Size: 0"
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try
            ' Validate paths
            If Not Directory.Exists(txtFtpRoot.Text) Then
                MessageBox.Show("FTP Root path does not exist!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            If Not File.Exists(txtLogFile.Text) Then
                MessageBox.Show("Log file does not exist!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Initialize handler
            handler = New FTPAutoFolderCreator(txtFtpRoot.Text, txtLogFile.Text, Me)
            ' Subscribed right after construction, so only messages raised later reach the log
            ' box.
            AddHandler handler.LogMessage, AddressOf OnHandlerLog

            ' Update UI
            lblStatus.Text = "Running"
            lblStatus.ForeColor = Color.Green
            btnStart.Enabled = False
            btnStop.Enabled = True
            txtFtpRoot.Enabled = False
            txtLogFile.Enabled = False
            
            ' Start heartbeat
            heartbeatTimer.Start()

            AppendLog("=== UI Started ===")
        Catch ex As Exception
            MessageBox.Show($"Error starting service: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        Try
            ' Stop heartbeat
            heartbeatTimer.Stop()
            
            ' Unsubscribing before StopMonitoring means messages the handler raises while stopping
            ' are not appended to the log.
            If handler IsNot Nothing Then
                RemoveHandler handler.LogMessage, AddressOf OnHandlerLog
                handler.StopMonitoring()
                ' Clearing the field makes the next timer ticks skip their updates, so the labels
                ' keep the values set below.
                handler = Nothing
            End If

            ' Update UI
            lblStatus.Text = "Stopped"
            lblStatus.ForeColor = Color.Red
            btnStart.Enabled = True
            btnStop.Enabled = False
            txtFtpRoot.Enabled = True
            txtLogFile.Enabled = True
            lblHeartbeat.ForeColor = Color.Gray
            ' Without this reset the label would keep its last age text, because UpdateLogDisplay
            ' no longer runs its body once handler is Nothing.
            lblLastActivity.Text = "Last Activity: Never"

            AppendLog("=== UI Stopped ===")
        Catch ex As Exception
            MessageBox.Show($"Error stopping service: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnClearLog_Click(sender As Object, e As EventArgs) Handles btnClearLog.Click
        txtLog.Clear()
    End Sub

    Private Sub btnBrowseFtpRoot_Click(sender As Object, e As EventArgs) Handles btnBrowseFtpRoot.Click
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select FTP Root Directory"
            If dialog.ShowDialog() = DialogResult.OK Then
                txtFtpRoot.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnBrowseLogFile_Click(sender As Object, e As EventArgs) Handles btnBrowseLogFile.Click
        Using dialog As New OpenFileDialog()
            dialog.Filter = "Log Files (*.log)|*.log|All Files (*.*)|*.*"
            dialog.Title = "Select FileZilla Log File"
            If dialog.ShowDialog() = DialogResult.OK Then
                txtLogFile.Text = dialog.FileName
            End If
        End Using
    End Sub

    Private Sub OnHandlerLog(message As String)
        AppendLog(message)
    End Sub

    ''' <summary>
    ''' Public and thread-aware because the handler receives this form and its LogMessage events may
    ''' be raised off the UI thread.
    ''' </summary>
    Public Sub AppendLog(message As String)
        If txtLog.InvokeRequired Then
            ' Invoke blocks the calling thread until the UI thread has appended the message, then
            ' the call re-enters on the UI thread.
            txtLog.Invoke(Sub() AppendLog(message))
        Else
            txtLog.AppendText(message & Environment.NewLine)
            ' Auto-scroll to bottom and limit log size
            Dim lines() As String = txtLog.Lines
            ' Example: after an append makes 3001 lines, Skip(1) drops the oldest and the box
            ' keeps exactly the last 3000.
            If lines IsNot Nothing AndAlso lines.Length > MAX_LOG_LINES Then
                txtLog.Text = String.Join(Environment.NewLine, lines.Skip(lines.Length - MAX_LOG_LINES))
            End If
            ' The text is joined here, as Mono's Lines setter drops the trailing empty line and the
            ' next append would then run on into the last one. Replacing the text resets the caret,
            ' so it is moved back to the end before scrolling.
            txtLog.SelectionStart = txtLog.Text.Length
            txtLog.ScrollToCaret()
        End If
    End Sub

    ''' <summary>
    ''' Runs every 500 ms; the handler's counters are read on each tick, not pushed by events.
    ''' </summary>
    Private Sub UpdateLogDisplay()
        If handler IsNot Nothing Then
            Try
                ' Update status labels
                If lblFoldersCreated.InvokeRequired Then
                    ' Re-runs the whole method on the label's thread and returns, so the rest
                    ' always runs on the UI thread.
                    lblFoldersCreated.Invoke(Sub() UpdateLogDisplay())
                    Return
                End If
                
                lblFoldersCreated.Text = $"Folders Created: {handler.FoldersCreated}"
                lblFilesMoved.Text = $"Files Moved: {handler.FilesMoved}"
                
                ' Get queue size
                Dim queueSize As Integer = handler.GetQueueSize()
                lblQueueSize.Text = $"Queue Size: {queueSize}"
                
                ' Update last activity time
                Dim lastActivity As DateTime = handler.GetLastActivityTime()
                ' MinValue means no activity recorded yet; UtcNow is used below, so the time is
                ' compared as UTC.
                If lastActivity <> DateTime.MinValue Then
                    Dim timeSinceActivity As TimeSpan = DateTime.UtcNow - lastActivity
                    ' Example: 42.3 s shows "42s ago" in lime; 150 s is 2.5 min and shows "2.5m
                    ' ago" in yellow; 12.4 min shows "12m ago" in orange.
                    If timeSinceActivity.TotalSeconds < 60 Then
                        lblLastActivity.Text = $"Last Activity: {timeSinceActivity.TotalSeconds:F0}s ago"
                        lblLastActivity.ForeColor = Color.LimeGreen
                    ElseIf timeSinceActivity.TotalMinutes < 5 Then
                        lblLastActivity.Text = $"Last Activity: {timeSinceActivity.TotalMinutes:F1}m ago"
                        lblLastActivity.ForeColor = Color.Yellow
                    Else
                        lblLastActivity.Text = $"Last Activity: {timeSinceActivity.TotalMinutes:F0}m ago"
                        lblLastActivity.ForeColor = Color.Orange
                    End If
                Else
                    lblLastActivity.Text = "Last Activity: Never"
                    lblLastActivity.ForeColor = Color.Gray
                End If
            Catch ex As Exception
                ' Ignore errors in status update
            End Try
        End If
    End Sub

    Private Sub UpdateHeartbeat()
        If handler IsNot Nothing Then
            Try
                ' Ensure we're on the UI thread
                If lblHeartbeat.InvokeRequired Then
                    lblHeartbeat.Invoke(Sub() UpdateHeartbeat())
                    Return
                End If
                
                ' Each tick alternates a 16-point and a 14-point bold dot, giving a visible pulse
                ' even when the colour is overridden below.
                heartbeatState = Not heartbeatState
                Dim oldFont = lblHeartbeat.Font
                If heartbeatState Then
                    lblHeartbeat.ForeColor = Color.LimeGreen
                    lblHeartbeat.Font = New Font(lblHeartbeat.Font.FontFamily, 16, FontStyle.Bold)
                Else
                    lblHeartbeat.ForeColor = Color.Green
                    lblHeartbeat.Font = New Font(lblHeartbeat.Font.FontFamily, 14, FontStyle.Bold)
                End If
                ' The label now holds the new font, so the replaced one is disposed to release its
                ' GDI handle on every tick.
                oldFont.Dispose()
                
                ' Update heartbeat color based on service activity
                Dim lastActivity As DateTime = handler.GetLastActivityTime()
                If lastActivity <> DateTime.MinValue Then
                    Dim timeSinceActivity As Double = (DateTime.UtcNow - lastActivity).TotalSeconds
                    ' The two checks are not exclusive: at 400 s the colour becomes orange and
                    ' then red, so the later, stricter threshold wins.
                    If timeSinceActivity > 60 Then
                        lblHeartbeat.ForeColor = Color.Orange ' No activity for >1 minute
                    End If
                    If timeSinceActivity > 300 Then
                        lblHeartbeat.ForeColor = Color.Red ' No activity for >5 minutes - possible freeze
                    End If
                End If
            Catch ex As Exception
                ' Ignore errors in heartbeat update
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the heartbeat stops first, then the handler is detached and stopped, and the
    ''' log timer last, so a late tick sees handler as Nothing and does nothing.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Stop heartbeat timer
            If heartbeatTimer IsNot Nothing Then
                heartbeatTimer.Stop()
                heartbeatTimer.Dispose()
                heartbeatTimer = Nothing
            End If
            
            ' Stop service handler
            If handler IsNot Nothing Then
                RemoveHandler handler.LogMessage, AddressOf OnHandlerLog
                handler.StopMonitoring()
                ' Clearing the field means no other timer tick reaches the stopped handler.
                handler = Nothing
            End If
            
            ' Stop log update timer
            If logUpdateTimer IsNot Nothing Then
                logUpdateTimer.Stop()
                logUpdateTimer.Dispose()
                logUpdateTimer = Nothing
            End If
        Catch
            ' Ignore errors during cleanup
        End Try
    End Sub

End Class
