' The forms and the handler's timers live on the test's thread, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary FTP root holding filezilla.log, FileZilla Server lines written into that log, and a
''' pump that lets the form's and the handler's timers run until a result shows.
''' </summary>
Friend Module TestSupport

    Function NewRoot() As String
        ' No dot in the name: the handler joins folder paths to it
        Dim root = Path.Combine(Path.GetTempPath(), "ftpafc" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        File.WriteAllText(LogOf(root), "")
        Return root
    End Function

    Function LogOf(root As String) As String
        Return Path.Combine(root, "filezilla.log")
    End Function

    Sub WriteLines(root As String, ParamArray lines() As String)
        File.AppendAllText(LogOf(root), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ' A command (>>) or a reply (<<) of one FTP session, as FileZilla Server logs it
    Function Cmd(sid As Integer, text As String) As String
        Return $"{DateTime.UtcNow:yyyy-MM-ddTHH:mm:ss.fff}Z >> [FTP Session {sid} 127.0.0.1 user] {text}"
    End Function

    Function Reply(sid As Integer, text As String) As String
        Return $"{DateTime.UtcNow:yyyy-MM-ddTHH:mm:ss.fff}Z << [FTP Session {sid} 127.0.0.1 user] {text}"
    End Function

    Function PumpUntil(done As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not done() AndAlso sw.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return done()
    End Function

    Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ' Shows a Form1 and starts its service on root, as a user fills the two paths and clicks Start
    Function StartForm(root As String) As Form1
        Dim form As New Form1()
        form.Show()
        Find(Of TextBox)(form, "txtFtpRoot").Text = root
        Find(Of TextBox)(form, "txtLogFile").Text = LogOf(root)
        Find(Of Button)(form, "btnStart").PerformClick()
        Return form
    End Function

End Module
