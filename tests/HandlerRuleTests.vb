''' <summary>
''' The rules the jobs rest on, through one FTPAutoFolderCreator reading a FileZilla Server log,
''' with its LogMessage lines collected.
''' </summary>
Public Class HandlerRuleTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own root and message list.
    ''' </summary>
    Private ReadOnly root As String = NewRoot()
    Private ReadOnly messages As New Concurrent.ConcurrentQueue(Of String)

    Private Function StartHandler() As FTPAutoFolderCreator
        ' Nothing is passed as the third argument, so these tests run without a form.
        Dim handler As New FTPAutoFolderCreator(root, LogOf(root), Nothing)
        AddHandler handler.LogMessage, Sub(m) messages.Enqueue(m)
        Return handler
    End Function

    ''' <summary>
    ''' Counts each collected message that contains the text, so a repeated message counts once per
    ''' time it was raised.
    ''' </summary>
    Private Function Logged(text As String) As Integer
        Return messages.Where(Function(m) m.Contains(text)).Count()
    End Function

    <Fact>
    Public Sub HealthAndSessionCount()
        Dim handler = StartHandler()
        Assert.True(handler.IsHealthy())
        ' Sessions 1 and 2 log in and session 1 quits, which leaves one open session.
        WriteLines(root, Cmd(1, "USER a"), Cmd(2, "USER b"), Cmd(1, "QUIT"))
        Assert.True(PumpUntil(Function() handler.GetSessionCount() = 1 AndAlso handler.GetLastActivityTime() > DateTime.UtcNow.AddSeconds(-5)))
        handler.StopMonitoring()
        ' Stopping must make the handler report itself as unhealthy.
        Assert.False(handler.IsHealthy())
    End Sub

    <Fact>
    Public Sub PathsAreKeptInsideTheAllowedRoots()
        Dim handler = StartHandler()
        Try
            ' Dot segments are dropped, so ".." can't climb out of the FTP root
            WriteLines(root, Cmd(1, "CWD /../../SA_Document/./Dots"), Cmd(1, "MKD ftp://localhost/SL_Document/Url"),
                       Cmd(2, "CWD /Public"), Cmd(2, "STOR c.txt"), Reply(2, "226 Operation successful"))
            ' Only Dots and Url fall under allowed roots; /Public does not, so the count stops at
            ' 2.
            Assert.True(PumpUntil(Function() handler.FoldersCreated = 2))
            Assert.True(Directory.Exists(Path.Combine(root, "SA_Document", "Dots")))
            Assert.True(Directory.Exists(Path.Combine(root, "SL_Document", "Url")))
            Assert.False(Directory.Exists(Path.Combine(root, "Public")))
            ' Checks the root's parent, where the ".." segments would lead if they were followed.
            Assert.False(Directory.Exists(Path.Combine(Path.GetDirectoryName(root), "SA_Document")))
            ' Session 2 asked for no allowed folder, so its upload is not queued
            Assert.Equal(0, Logged("→ Queue move:"))
        Finally
            handler.StopMonitoring()
        End Try
    End Sub

    <Fact>
    Public Sub SameStorIsQueuedOnce()
        Dim handler = StartHandler()
        Try
            File.WriteAllText(Path.Combine(root, "d.txt"), "data")
            ' The same line, timestamp included, is logged twice, each time followed by its own
            ' 226 reply.
            Dim stor = Cmd(1, "STOR d.txt")
            WriteLines(root, Cmd(1, "CWD /BC_Document/Twice"), stor, Reply(1, "226 Operation successful"),
                       stor, Reply(1, "226 Operation successful"))
            Assert.True(PumpUntil(Function() handler.FilesMoved = 1, 20))
            ' Only one queue message and one move are expected for the duplicated STOR.
            Assert.Equal(1, Logged("→ Queue move: d.txt"))
        Finally
            handler.StopMonitoring()
        End Try
    End Sub

    <Fact>
    Public Sub GrowingLogIsNotTakenForARotatedOne()
        Dim handler = StartHandler()
        Try
            ' Each write is followed by a health check (every 10 s)
            For Each folder In {"G1", "G2", "G3"}
                WriteLines(root, Cmd(1, $"CWD /SA_Document/{folder}"))
                Assert.True(PumpUntil(Function() Directory.Exists(Path.Combine(root, "SA_Document", folder))))
                ' Pumps 10.5 s after each of the first two writes, so a health check sees the log
                ' after it has grown.
                If folder <> "G3" Then PumpUntil(Function() False, 10.5)
            Next
            ' "rotat" matches any rotation message, such as "rotated" or "rotation".
            Assert.Equal(0, Logged("rotat"))
        Finally
            handler.StopMonitoring()
        End Try
    End Sub

End Class
