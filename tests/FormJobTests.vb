''' <summary>
''' The jobs as a user does them: Form1 shown, its text boxes filled and its buttons clicked, with
''' FileZilla Server lines written into the log it watches.
''' </summary>
Public Class FormJobTests

    ''' <summary>
    ''' Reads the form's activity log box, which holds both the UI's own lines and the handler's
    ''' messages.
    ''' </summary>
    Private Shared Function LogText(form As Form) As String
        Return Find(Of TextBox)(form, "txtLog").Text
    End Function

    ''' <summary>
    ''' A freshly shown Form1 must be in the stopped state, with Start enabled and Stop disabled,
    ''' before anything is clicked.
    ''' </summary>
    <Fact>
    Public Sub StartsStopped()
        Using form As New Form1()
            form.Show()
            Assert.Equal("FTP Auto Folder Creator v2.0", form.Text)
            Assert.Equal("Stopped", Find(Of Label)(form, "lblStatus").Text)
            Assert.True(Find(Of Button)(form, "btnStart").Enabled)
            Assert.False(Find(Of Button)(form, "btnStop").Enabled)
            form.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Once Start is clicked with valid paths, both path boxes and Start are disabled while
    ''' running, and the log box shows the start marker.
    ''' </summary>
    <Fact>
    Public Sub StartServiceRunsAndLocksThePaths()
        Dim form = StartForm(NewRoot())
        Try
            Assert.Equal("Running", Find(Of Label)(form, "lblStatus").Text)
            Assert.False(Find(Of TextBox)(form, "txtFtpRoot").Enabled)
            Assert.False(Find(Of TextBox)(form, "txtLogFile").Enabled)
            Assert.False(Find(Of Button)(form, "btnStart").Enabled)
            Assert.Contains("=== UI Started ===", LogText(form))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each case gives a fresh root and breaks only one of the two paths, so each throw can only
    ''' come from the path that is missing.
    ''' </summary>
    <Fact>
    Public Sub StartServiceRefusesAMissingRootOrLog()
        Dim root = NewRoot()
        ' xUnit's Assert.Throws matches the exact type, so the constructor must raise a plain
        ' Exception and not a subclass.
        Assert.Throws(Of Exception)(Function() New FTPAutoFolderCreator(Path.Combine(root, "none"), LogOf(root), Nothing))
        Assert.Throws(Of Exception)(Function() New FTPAutoFolderCreator(root, Path.Combine(root, "none.log"), Nothing))
    End Sub

    <Fact>
    Public Sub CwdAndMkdCreateFoldersUnderAllowedRootsOnly()
        Dim root = NewRoot()
        Dim form = StartForm(root)
        Try
            ' A line the server is still writing is acted on once it is whole
            File.AppendAllText(LogOf(root), Cmd(1, "CWD /SA_Document/SA2"))
            ' The line was appended without a line break, so it is still partial; 1.5 s of pumping
            ' gives the timers time to see it before it is finished.
            PumpUntil(Function() False, 1.5)
            ' The leading "02/2025" completes the pending line as "CWD /SA_Document/SA202/2025".
            ' XMKD creates like MKD, and /Other is outside the allowed roots, so two folders are
            ' created rather than three.
            WriteLines(root, "02/2025", Cmd(1, "XMKD /BC_Document/B1"), Cmd(1, "CWD /Other/O1"))
            Assert.True(PumpUntil(Function() Find(Of Label)(form, "lblFoldersCreated").Text = "Folders Created: 2"))
            Assert.True(Directory.Exists(Path.Combine(root, "SA_Document", "SA202", "2025")))
            Assert.True(Directory.Exists(Path.Combine(root, "BC_Document", "B1")))
            Assert.False(Directory.Exists(Path.Combine(root, "Other")))
            Assert.Contains("✓ Created folder:", LogText(form))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UploadIsMovedIntoTheSessionsFolder()
        Dim root = NewRoot()
        Dim form = StartForm(root)
        Try
            ' Session 1 asked for SL_Document/In, but its file landed in the FTP root
            File.WriteAllText(Path.Combine(root, "a.txt"), "data")
            WriteLines(root, Cmd(1, "CWD /SL_Document/In"), Cmd(1, "STOR a.txt"), Reply(1, "226 Operation successful"))
            Dim moved = Path.Combine(root, "SL_Document", "In", "a.txt")
            ' This wait allows up to 20 s instead of the default 10.
            Assert.True(PumpUntil(Function() Find(Of Label)(form, "lblFilesMoved").Text = "Files Moved: 1", 20))
            Assert.True(File.Exists(moved))
            Assert.False(File.Exists(Path.Combine(root, "a.txt")))
            Assert.Contains("✓✓✓ Moved: a.txt", LogText(form))

            ' Session 2's file is already in the folder it asked for
            File.WriteAllText(Path.Combine(root, "SL_Document", "In", "b.txt"), "data")
            ' Session 2 is a separate session whose file already sits in its target, so the
            ' expected result is a skip message and not a move.
            WriteLines(root, Cmd(2, "CWD /SL_Document/In"), Cmd(2, "STOR b.txt"), Reply(2, "226 Operation successful"))
            Assert.True(PumpUntil(Function() LogText(form).Contains("! Skip move: already in target (b.txt)")))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TruncatedLogIsReadAgainFromItsStart()
        Dim root = NewRoot()
        Dim form = StartForm(root)
        Try
            ' The two NOOP lines make the log longer than the single line that replaces it next,
            ' so the file shrinks.
            WriteLines(root, Cmd(1, "CWD /SA_Document/Before"), Cmd(1, "NOOP"), Cmd(1, "NOOP"))
            Assert.True(PumpUntil(Function() Directory.Exists(Path.Combine(root, "SA_Document", "Before"))))
            ' WriteAllText replaces the whole file, so the After line lies before the old read
            ' position and is found only if the log is read again from its start.
            File.WriteAllText(LogOf(root), Cmd(2, "CWD /SA_Document/After") & vbCrLf)
            Assert.True(PumpUntil(Function() Directory.Exists(Path.Combine(root, "SA_Document", "After"))))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TimersShowTheRunningHandlersStatus()
        Dim root = NewRoot()
        Dim form = StartForm(root)
        Try
            WriteLines(root, Cmd(1, "CWD /SA_Document/S"))
            Assert.True(PumpUntil(Function() Find(Of Label)(form, "lblFoldersCreated").Text = "Folders Created: 1"))
            ' Waits up to 3 s for the heartbeat label to leave gray, which shows the status timer
            ' has run at least once.
            Assert.True(PumpUntil(Function() Find(Of Label)(form, "lblHeartbeat").ForeColor <> Color.Gray, 3))
            Assert.Equal("Files Moved: 0", Find(Of Label)(form, "lblFilesMoved").Text)
            Assert.Equal("Queue Size: 0", Find(Of Label)(form, "lblQueueSize").Text)
            ' Last activity is shown in whole seconds.
            Assert.Matches("^Last Activity: \d+s ago$", Find(Of Label)(form, "lblLastActivity").Text)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ActivityLogKeepsTheNewestLinesAndClears()
        Using form As New Form1()
            form.Show()
            ' Writes 3005 lines against a limit of 3000, so the oldest lines must be dropped while
            ' the newest stay.
            For i = 1 To 3005
                form.AppendLog($"line {i}")
            Next
            Dim lines = Find(Of TextBox)(form, "txtLog").Lines
            Assert.True(lines.Length <= 3000)
            Assert.DoesNotContain("line 5", lines)
            Assert.Contains("line 3004", lines)
            Assert.Contains("line 3005", lines)
            Find(Of Button)(form, "btnClearLog").PerformClick()
            Assert.Equal("", LogText(form))
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub StopAndCloseEndMonitoring()
        Dim root = NewRoot()
        Dim form = StartForm(root)
        Find(Of Button)(form, "btnStop").PerformClick()
        Assert.Equal("Stopped", Find(Of Label)(form, "lblStatus").Text)
        Assert.True(Find(Of Button)(form, "btnStart").Enabled)
        Assert.False(Find(Of Button)(form, "btnStop").Enabled)
        ' A line written after Stop, followed by 2 s of pumping, must not create anything.
        WriteLines(root, Cmd(1, "CWD /SA_Document/AfterStop"))
        PumpUntil(Function() False, 2)

        ' Starts again and then closes the form, so closing alone has to end monitoring.
        Find(Of Button)(form, "btnStart").PerformClick()
        form.Close()
        WriteLines(root, Cmd(1, "CWD /SA_Document/AfterClose"))
        PumpUntil(Function() False, 2)
        ' The parent folder is absent, which proves that neither AfterStop nor AfterClose was
        ' created.
        Assert.False(Directory.Exists(Path.Combine(root, "SA_Document")))
    End Sub

End Class
