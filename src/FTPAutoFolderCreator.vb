Imports System.IO
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' Tails an FTP server log, pairs each session's CWD/MKD and STOR commands with their 226 replies,
''' creates the named folders under the FTP root and hands completed uploads to one background
''' thread that moves them into the session's current target folder. Log reads are triggered by a
''' one-second polling timer, file watcher events and a ten-second health check, and all of them go
''' through CheckForNewLogEntries. Moves run on a separate worker thread fed through moveQueue and
''' moveSignal.
''' </summary>
Public Class FTPAutoFolderCreator

    ' === CONFIGURATION ===
    Private ReadOnly ftpRootPath As String
    ''' <summary>
    ''' Path of the server log being tailed; the constructor requires it to exist.
    ''' </summary>
    Private ReadOnly logFilePath As String
    Private ReadOnly mainForm As Form1

    ' Log tracking
    Private lastPosition As Long = 0
    ''' <summary>
    ''' Length of the log at the last read or reset. A current size below it counts as rotation in
    ''' CheckForNewLogEntries.
    ''' </summary>
    Private lastLogFileSize As Long = 0
    Private logFileIdentity As String = "" ' Track if log file was recreated
    ''' <summary>
    ''' The watcher raises Changed and Renamed on its own threads, so log reads can start off the UI
    ''' thread as well as from the timers.
    ''' </summary>
    Private WithEvents fileWatcher As FileSystemWatcher
    ''' <summary>
    ''' Windows Forms timers raise Tick through the UI message loop, so the two timers never tick at
    ''' the same time, but a tick can run alongside a watcher-triggered read.
    ''' </summary>
    Private WithEvents pollingTimer As System.Windows.Forms.Timer
    Private WithEvents healthCheckTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Guards lastPosition and the log stream. It is taken with a 100 ms TryEnter, so a caller that
    ''' cannot get it gives up instead of blocking.
    ''' </summary>
    Private ReadOnly logReadLock As New Object

    ' Cumulative counters
    Public Property FoldersCreated As Integer = 0
    ''' <summary>
    ''' Both counters only grow; nothing in this class resets them.
    ''' </summary>
    Public Property FilesMoved As Integer = 0

    ' Event for log messages
    Public Event LogMessage(message As String)

    ''' <summary>
    ''' Raises LogMessage and swallows any exception a handler throws, so a failing subscriber
    ''' cannot break the log reader or move worker that called it.
    ''' </summary>
    Private Sub PushLog(msg As String)
        Try
            RaiseEvent LogMessage(msg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Drops every message whose start matches none of the listed prefixes and raises the rest with
    ''' a local-time stamp. Prefixes are matched exactly, so a new message reaches the UI only if it
    ''' begins with one of them.
    ''' </summary>
    Private Sub WriteLog(message As String)
        ' Only important events to UI (silent otherwise)
        Dim important As Boolean =
            message.StartsWith("✓ Created folder:", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("→ Queue move:", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("✓✓✓ Moved:", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("! Skip move:", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("✗", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("===", StringComparison.OrdinalIgnoreCase) OrElse
            message.StartsWith("⚠️", StringComparison.OrdinalIgnoreCase)

        If Not important Then Return
        PushLog($"[{DateTime.Now:HH:mm:ss}] {message}")
    End Sub

    ' ===== Service Constructor =====
    Public Sub New(ByVal ftpRoot As String, ByVal logFile As String, ByVal form As Form1)
        ' Throws if the root folder or log file is missing, before any timer or thread exists. The
        ' setup then runs in order: the position is set first, so the watcher and timers read only
        ' lines written after start, and the move worker starts last.
        ftpRootPath = ftpRoot
        logFilePath = logFile
        mainForm = form

        If Not Directory.Exists(ftpRootPath) Then
            Throw New Exception($"FTP root path not found: {ftpRootPath}")
        End If
        If Not File.Exists(logFilePath) Then
            Throw New Exception($"Log file not found: {logFilePath}")
        End If

        ' Setup log
        InitializeLogPosition()
        SetupFileWatcher()

        ' Setup polling timer
        SetupPollingTimer()

        ' Setup health check timer
        SetupHealthCheckTimer()

        ' Start single background move worker
        EnsureMoveWorker()

        ' These pass the WriteLog filter because they start with "===".
        WriteLog("=== Service Started ===")
        WriteLog($"=== FTP Root: {ftpRootPath} ===")
        WriteLog($"=== Log File: {logFilePath} ===")
    End Sub

    ''' <summary>
    ''' Skips lines already in the log. The position and recorded size become the current length,
    ''' and the identity is refreshed so the next health check sees no change.
    ''' </summary>
    Private Sub InitializeLogPosition()
        ' Set under the read lock, so a read in progress can't overwrite the new position; if a
        ' read holds it, the health check resets at its next tick
        If Not Monitor.TryEnter(logReadLock, TimeSpan.FromMilliseconds(100)) Then Return
        Try
            Dim fi As New FileInfo(logFilePath)
            ' Always start from END of file on service start
            lastPosition = fi.Length
            lastLogFileSize = fi.Length
            logFileIdentity = GetFileIdentity(logFilePath)
        Catch ex As Exception
            WriteLog($"✗ Init log position error: {ex.Message}")
            ' Even on error, start from beginning to be safe
            lastPosition = 0
            lastLogFileSize = 0
        Finally
            ' In Finally, so the lock is released even after an error.
            Monitor.Exit(logReadLock)
        End Try
    End Sub

    ''' <summary>
    ''' The identity is the file's creation time in UTC ticks. If reading it throws, the current
    ''' time is returned instead, which almost surely differs from the stored identity and so makes
    ''' the health check reset the position.
    ''' </summary>
    Private Function GetFileIdentity(path As String) As String
        Try
            Dim fi As New FileInfo(path)
            ' Use creation time as identity check: the size changes whenever the log grows
            Return $"{fi.CreationTimeUtc.Ticks}"
        Catch
            Return DateTime.UtcNow.Ticks.ToString()
        End Try
    End Function

    ''' <summary>
    ''' One-second ticks pick up new lines even when the watcher raises no event, and they also
    ''' drive session and dedupe cleanup.
    ''' </summary>
    Private Sub SetupPollingTimer()
        pollingTimer = New System.Windows.Forms.Timer()
        pollingTimer.Interval = 1000 ' Check every 1 second
        pollingTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Ten-second ticks check the log file, the move worker and a stuck read flag.
    ''' </summary>
    Private Sub SetupHealthCheckTimer()
        healthCheckTimer = New System.Windows.Forms.Timer()
        healthCheckTimer.Interval = 10000 ' Check health every 10 seconds
        healthCheckTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Each check recovers from one kind of failure: a missing log, rotation, a dead move worker,
    ''' or a read flag left set.
    ''' </summary>
    Private Sub HealthCheckTimer_Tick(sender As Object, e As EventArgs) Handles healthCheckTimer.Tick
        Try
            ' Check if log file still exists and is accessible
            If Not File.Exists(logFilePath) Then
                ' Returning here keeps the old position. When a new, smaller file appears, the
                ' size check in CheckForNewLogEntries resets to its start.
                WriteLog("⚠️ Log file disappeared - waiting for new file...")
                Return
            End If

            ' Check for log rotation: unread lines are read first, and reading records the
            ' identity, as under Mono the creation time moves with each write
            CheckForNewLogEntries()
            ' A creation time that differs from the one stored after the last read or reset moves
            ' the position to the file's current end, so unread lines in it are skipped.
            Dim currentIdentity = GetFileIdentity(logFilePath)
            If currentIdentity <> logFileIdentity Then
                WriteLog("⚠️ Log rotation detected - resetting position...")
                InitializeLogPosition()
            End If

            ' Check if move worker is alive
            If moveThread Is Nothing OrElse Not moveThread.IsAlive Then
                ' EnsureMoveWorker starts a new thread only when the old one is gone, so calling
                ' it here cannot create two workers.
                WriteLog("⚠️ Move worker died - restarting...")
                EnsureMoveWorker()
            End If

            ' Check processing status
            If isProcessingLog Then
                ' lastActivityTime is set when a read starts and after every 100 lines. Thirty
                ' seconds without either makes the flag count as stale.
                Dim timeSinceActivity = (DateTime.UtcNow - lastActivityTime).TotalSeconds
                If timeSinceActivity > 30 Then
                    WriteLog("⚠️ Processing timeout detected - forcing reset...")
                    ' Only the flag is cleared. If a read still running holds logReadLock, the
                    ' lock stays held, and the next read still waits on the 100 ms TryEnter.
                    isProcessingLog = False
                End If
            End If

        Catch ex As Exception
            WriteLog($"✗ Health check error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' UTC time of the last read start or progress mark. GetLastActivityTime returns it and
    ''' IsHealthy uses it.
    ''' </summary>
    Private lastActivityTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Set once by StopMonitoring and never cleared; loops and handlers check it to exit early.
    ''' </summary>
    Private stopRequested As Boolean = False
    ''' <summary>
    ''' True while ProcessNewLogEntries runs. CheckForNewLogEntries returns at once while it is set,
    ''' so a second trigger does not start an overlapping read.
    ''' </summary>
    Private isProcessingLog As Boolean = False

    ''' <summary>
    ''' Every second this reads new log lines, drops sessions idle for over 30 minutes and trims the
    ''' move dedupe set.
    ''' </summary>
    Private Sub PollingTimer_Tick(sender As Object, e As EventArgs) Handles pollingTimer.Tick
        If stopRequested Then Return

        ' Periodic check for new log entries
        CheckForNewLogEntries()

        ' Maintenance
        CleanupOldSessions(TimeSpan.FromMinutes(30))

        ' Prevent movedDedupe dictionary from growing too large
        If movedDedupe.Count > 50000 Then
            ' Once the set passes 50,000 keys, the 25,000 that sort first are removed. Keys begin
            ' with the session id, so the order follows session id text, not age, and a removed
            ' key lets that upload be queued again.
            Dim itemsToRemove = movedDedupe.OrderBy(Function(x) x.Key).Take(25000).ToList()
            For Each item In itemsToRemove
                movedDedupe.TryRemove(item.Key, Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Watches only the log's own file name in its folder, for size, write and name changes. If
    ''' setup throws, the error is logged and the service runs on the timers alone.
    ''' </summary>
    Private Sub SetupFileWatcher()
        Try
            fileWatcher = New FileSystemWatcher() With {
                .Path = Path.GetDirectoryName(logFilePath),
                .Filter = Path.GetFileName(logFilePath),
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite,
                .EnableRaisingEvents = True
            }
        Catch ex As Exception
            WriteLog($"✗ FileWatcher setup error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Changed can fire several times per write. The isProcessingLog check and the read lock
    ''' collapse such bursts into one read.
    ''' </summary>
    Private Sub OnLogChanged(sender As Object, e As FileSystemEventArgs) Handles fileWatcher.Changed
        If stopRequested Then Return
        CheckForNewLogEntries()
    End Sub

    ''' <summary>
    ''' A rename involving the watched name resets the position to the current end and then reads,
    ''' which finds nothing until new lines are written.
    ''' </summary>
    Private Sub OnLogRenamed(sender As Object, e As RenamedEventArgs) Handles fileWatcher.Renamed
        If stopRequested Then Return
        ' Log file was rotated/recreated
        WriteLog("⚠️ Log file renamed - resetting...")
        InitializeLogPosition()
        CheckForNewLogEntries()
    End Sub

    ''' <summary>
    ''' Decides whether a read is needed by comparing the current size with lastPosition and
    ''' lastLogFileSize, and resets both to zero when the file has shrunk. It records the file
    ''' identity after each read, so the health check's rotation test compares against fresh data.
    ''' </summary>
    Private Sub CheckForNewLogEntries()
        ' Prevent concurrent processing
        If stopRequested OrElse isProcessingLog Then Return

        Try
            If Not File.Exists(logFilePath) Then Return

            Dim fi As New FileInfo(logFilePath)
            Dim currentSize = fi.Length

            ' Check if file was rotated (size decreased or reset to 0)
            If currentSize < lastPosition OrElse currentSize < lastLogFileSize Then
                ' Example: with the position at 5000 and the file now 1200 bytes long, both
                ' markers go to zero and the whole 1200-byte file is read from its start.
                WriteLog("⚠️ Log file was rotated/reset - starting from beginning...")
                lastPosition = 0
                lastLogFileSize = 0
                logFileIdentity = GetFileIdentity(logFilePath)
            End If

            ' An equal size means nothing is new; past this point the file has bytes beyond
            ' lastPosition.
            If currentSize <= lastPosition Then Return

            ' Recorded before reading, so a later shrink below this size is treated as rotation
            ' even if the read consumed less.
            lastLogFileSize = currentSize
            ProcessNewLogEntries()
            logFileIdentity = GetFileIdentity(logFilePath)

        Catch ex As Exception
            WriteLog($"✗ ERROR checking log: {ex.Message}")
            ' Clears the flag in case the failure left it set, so the next tick can read again.
            isProcessingLog = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads from lastPosition, at most 10 MB at a time, and processes each complete line in order.
    ''' It holds logReadLock for the whole read and parse, so the position cannot be reset under it.
    ''' If the lock stays busy for 100 ms, the call returns and the next trigger retries.
    ''' </summary>
    Private Sub ProcessNewLogEntries()
        ' Use lock to prevent concurrent file access
        If Not Monitor.TryEnter(logReadLock, TimeSpan.FromMilliseconds(100)) Then
            Return ' Already processing
        End If

        Try
            ' Set inside the lock, so the health check and IsHealthy can time a read that stalls.
            isProcessingLog = True
            lastActivityTime = DateTime.UtcNow

            Dim newLines() As String = Nothing
            Dim bytesRead As Integer = 0
            Dim retryCount As Integer = 0
            Const maxRetries As Integer = 3

            ' Up to three attempts on IOException, with sleeps of 50, 100 and then 150 ms. Other
            ' exceptions go to the outer Catch.
            While retryCount < maxRetries AndAlso Not stopRequested
                Try
                    Using stream As New FileStream(logFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        ' Safety check: if lastPosition is beyond file size, reset
                        If lastPosition > stream.Length Then
                            ' An offset past the end can only mean a replaced file, so reading
                            ' restarts from its start.
                            lastPosition = 0
                        End If

                        ' A Return inside the Try still runs the outer Finally, so the flag clears
                        ' and the lock is released.
                        If lastPosition >= stream.Length Then Return

                        Const maxReadSize As Integer = 10 * 1024 * 1024 ' 10MB max per read
                        ' The cap keeps the buffer at 10 MB or less. The position advances only by
                        ' what is consumed, so 25 MB of new lines takes three triggers.
                        Dim bytesToRead As Integer = CInt(Math.Min(stream.Length - lastPosition, maxReadSize))

                        Dim buffer(bytesToRead - 1) As Byte

                        ' Read from last position to current end
                        stream.Seek(lastPosition, SeekOrigin.Begin)
                        bytesRead = stream.Read(buffer, 0, bytesToRead)
                        ' Only whole lines are taken; a line still being written is read again next time
                        Dim wholeLinesLength = Array.LastIndexOf(buffer, CByte(10)) + 1

                        ' Cutting at an LF byte keeps multibyte UTF-8 characters whole, since that
                        ' byte never occurs inside one. Example: for the buffer "a\nb\npar" the
                        ' last LF is at index 3, so 4 bytes are decoded and consumed and "par" is
                        ' read again next time. With no LF at all, zero bytes are consumed and the
                        ' split yields one empty line, which is skipped.
                        Dim newContent As String = Encoding.UTF8.GetString(buffer, 0, wholeLinesLength)
                        ' The final LF leaves an empty last element, and splitting on CRLF first
                        ' removes the CRs. Blank lines are skipped below.
                        newLines = newContent.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)

                        ' Advances by the bytes decoded, not by bytesRead.
                        lastPosition += wholeLinesLength
                    End Using
                    Exit While ' Read successful

                Catch ioEx As IOException
                    retryCount += 1
                    If retryCount >= maxRetries Then
                        WriteLog($"✗ Failed to read log after {retryCount} retries")
                    End If
                    ' The back-off grows with each failed attempt.
                    Threading.Thread.Sleep(50 * retryCount)
                End Try
            End While

            ' There are no lines when every attempt failed or a stop came before a read. The
            ' position is unchanged, so the same bytes are tried next time.
            If newLines Is Nothing OrElse newLines.Length = 0 Then Return

            ' Process each line with activity tracking
            Dim processedCount As Integer = 0
            ' Lines are handled strictly in file order. ProcessLogLine relies on this to pair each
            ' STOR with the 226 that follows it.
            For Each line As String In newLines
                If stopRequested Then Exit For

                Dim trimmedLine = line.Trim()
                If trimmedLine <> "" Then
                    ProcessLogLine(trimmedLine)
                    processedCount += 1

                    ' Update activity every 100 lines to prevent timeout
                    If processedCount Mod 100 = 0 Then
                        ' Refreshing the activity time every 100 non-empty lines keeps a long
                        ' batch from being taken as stuck by the 30 s check.
                        Threading.Thread.Sleep(1) ' Brief yield
                        lastActivityTime = DateTime.UtcNow
                    End If
                End If
            Next

        Catch ex As Exception
            WriteLog($"✗ ERROR processing log: {ex.Message}")
        Finally
            ' Clears the flag and releases the lock on every path, including the early Returns
            ' inside the read loop.
            isProcessingLog = False
            Monitor.Exit(logReadLock)
        End Try
    End Sub

    ' ---- Session/command parsing ----

    Private Class StorItem
        ''' <summary>
        ''' A STOR that is logged but not yet confirmed by a 226. StorRelDir is the allowed-root
        ''' directory from the STOR argument, or empty when it had none, and CurrentDirRel is the
        ''' session directory when STOR was logged. Both become move source candidates.
        ''' </summary>
        Public Property FileName As String
        Public Property SeenAtUtc As DateTime
        Public Property StorRelDir As String = ""   ' พาธเต็ม (เช่น SA_Document\SA202\2025\11)
        Public Property CurrentDirRel As String = "" ' สแนปช็อต CWD ตอน STOR
    End Class

    ''' <summary>
    ''' Per-session state keyed by the numeric session id from the log. In the shown handling, each
    ''' normalized CWD or MKD sets both paths to the same value. CurrentDirRel is copied into each
    ''' STOR, and DesiredDirRel is read when the 226 arrives.
    ''' </summary>
    Private Class SessionInfo
        ' แยกเป้าหมายกับตำแหน่งปัจจุบัน
        Public Property DesiredDirRel As String = ""             ' เป้าหมายจาก CWD/MKD ล่าสุด
        Public Property CurrentDirRel As String = ""             ' ตำแหน่งปัจจุบัน
        ''' <summary>
        ''' FIFO queue, so a 226 always takes the oldest pending STOR of its session.
        ''' </summary>
        Public Property PendingStor As New ConcurrentQueue(Of StorItem)()
        Public Property LastSeenUtc As DateTime = DateTime.UtcNow ' อัปเดตเมื่อเห็น SID นี้ใน log
    End Class

    ' คิวย้าย
    Private Class MoveJob
        ''' <summary>
        ''' One upload to move. It carries the target folder and both possible source directories,
        ''' copied from its StorItem.
        ''' </summary>
        Public Property FileName As String
        Public Property TargetDirRel As String
        Public Property SeenAtUtc As DateTime
        Public Property SessionId As String
        Public Property StorRelDir As String = ""
        Public Property CurrentDirRel As String = ""
    End Class

    ''' <summary>
    ''' Only paths whose first segment is one of these three folders, compared without regard to
    ''' case, are created or used as move targets or sources.
    ''' </summary>
    Private ReadOnly AllowedRoots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SL_Document", "BC_Document", "SA_Document"
    }

    ''' <summary>
    ''' Session ids compare without regard to case, though rxSession captures only digits.
    ''' </summary>
    Private ReadOnly sessions As New ConcurrentDictionary(Of String, SessionInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Filled by the log-reading threads and drained only by the move worker.
    ''' </summary>
    Private ReadOnly moveQueue As New ConcurrentQueue(Of MoveJob)()
    ''' <summary>
    ''' AutoResetEvent: several Sets made before the worker waits collapse into one wake, and the
    ''' worker then drains the whole queue.
    ''' </summary>
    Private ReadOnly moveSignal As New AutoResetEvent(False)
    Private moveThread As Thread = Nothing
    ''' <summary>
    ''' Only the keys matter; a failed TryAdd marks a duplicate.
    ''' </summary>
    Private ReadOnly movedDedupe As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Matches a UTC timestamp in ISO-8601 form at the very start of a line, with or without
    ''' fractional seconds.
    ''' </summary>
    Private Shared ReadOnly rxTs As New Regex("^(?<ts>\d{4}-\d{2}-\d{2}T\d{2}:\d{2}:\d{2}(?:\.\d+)?Z)\s", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Captures the digits after "[FTP Session " anywhere in the line; lines without this tag are
    ''' ignored.
    ''' </summary>
    Private Shared ReadOnly rxSession As New Regex("\[FTP Session\s+(?<sid>\d+)\s", RegexOptions.Compiled Or RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Takes the command right after "] " and everything after it to the end of the line as its
    ''' argument. Only these six commands are recognised.
    ''' </summary>
    Private Shared ReadOnly rxCommand As New Regex("\]\s(?<cmd>CWD|XCWD|MKD|XMKD|STOR|QUIT)\s*(?<arg>.*)$", RegexOptions.Compiled Or RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' The first three-digit number right after "] " is taken as the reply code.
    ''' </summary>
    Private Shared ReadOnly rxRespCode As New Regex("\]\s(?<code>\d{3})\b", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ' ========= Core parsing of a log line =========
    Private Sub ProcessLogLine(logLine As String)
        ' Parses one log line and updates session state. Lines containing ">>" are treated as
        ' commands and never reach the reply branch, and lines with "<<" are treated as replies.
        ' Any exception is swallowed, so one bad line cannot stop the batch.
        Try
            Dim sid = ExtractSessionId(logLine)
            If String.IsNullOrEmpty(sid) Then Return

            ' A session is created by the first line that carries its id, whatever else the line
            ' says.
            Dim si = sessions.GetOrAdd(sid, Function(k) New SessionInfo())
            si.LastSeenUtc = DateTime.UtcNow

            ' MinValue when the timestamp is missing or unparsable; STOR then falls back to the
            ' current time.
            Dim tsUtc = ExtractTimestampUtc(logLine)

            ' ===== Commands (>>) =====
            If logLine.Contains(">>") Then
                Dim mCmd = rxCommand.Match(logLine)
                If Not mCmd.Success Then Exit Sub

                Dim cmd = mCmd.Groups("cmd").Value.ToUpperInvariant()
                Dim arg = mCmd.Groups("arg").Value.Trim()

                Select Case cmd
                    Case "CWD", "XCWD", "MKD", "XMKD"
                        ' Relative CWDs such as "2025" or ".." normalize to empty and are ignored,
                        ' so the session keeps its previous directory.
                        Dim rel = NormalizeToAllowedRelPath(arg)
                        If rel = "" Then Exit Sub

                        ' Always track current directory (for STOR-time resolution)
                        ' but only update DesiredDirRel if it's a different target
                        si.CurrentDirRel = rel  ' tracked apart from the target

                        ' Both branches leave DesiredDirRel equal to rel. The folder is then made
                        ' at once, so it exists even if the upload never completes.
                        Dim isSameTarget = String.Equals(si.DesiredDirRel, rel, StringComparison.OrdinalIgnoreCase)
                        If Not isSameTarget Then
                            ' GOAL CHANGED
                            si.DesiredDirRel = rel
                        End If

                        ' Create folder NOW (at CWD command time, not waiting for confirmation)
                        CreateFolderFromPath(rel)

                    Case "STOR"
                        ' Only the file name part of the argument is kept here; a directory part,
                        ' if any, goes into StorRelDir.
                        Dim fileName = Path.GetFileName(arg)
                        If String.IsNullOrWhiteSpace(fileName) Then Exit Sub

                        ' Empty when the argument has no directory or its directory lies outside
                        ' the allowed roots.
                        Dim storRel = ExtractStorRelDir(arg) ' พาธ (ถ้ามี)
                        ' Enqueued even if the session has no target yet; the target is checked
                        ' only when the 226 arrives.
                        si.PendingStor.Enqueue(New StorItem() With {
                            .FileName = fileName,
                            .SeenAtUtc = If(tsUtc = DateTime.MinValue, DateTime.UtcNow, tsUtc),
                            .StorRelDir = storRel,
                            .CurrentDirRel = si.CurrentDirRel ' snapshot location at STOR time
                        })

                    ' Removing the session drops its pending STORs, and a later line with the same
                    ' id starts a fresh session.
                    Case "QUIT"
                        ' End of session
                        sessions.TryRemove(sid, Nothing)
                End Select

                ' Command lines that rxCommand does not recognise also end here.
                Exit Sub ' handled command
            End If

            ' ===== Responses (<<) =====
            If logLine.Contains("<<") Then
                Dim code = ExtractResponseCode(logLine)

                ' Only 226 leads to a move; other reply codes leave the pending queue unchanged.
                If code = 226 Then
                    ' Upload complete - dequeue last STOR
                    Dim item As StorItem = Nothing
                    If si.PendingStor.TryDequeue(item) Then
                        ' The target is the directory at 226 time. Example: after CWD
                        ' SA_Document\A, STOR x.pdf and CWD SA_Document\B, the 226 queues x.pdf
                        ' into SA_Document\B.
                        Dim desired = si.DesiredDirRel

                        ' The item is already dequeued, so without a valid target it is dropped
                        ' with no move.
                        If Not IsValidDocRoot(desired) Then
                            Exit Sub
                        End If

                        ' Queue move with DESIRED target
                        QueueMoveJob(sid, item, desired)
                    End If
                End If
            End If

        Catch
            ' swallow
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the line has no session tag, which makes ProcessLogLine ignore it.
    ''' </summary>
    Private Function ExtractSessionId(line As String) As String
        Try
            Dim m = rxSession.Match(line)
            If m.Success Then Return m.Groups("sid").Value
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Tries the millisecond format first and then whole seconds, and both keep the result in UTC.
    ''' Fractions with other digit counts match rxTs but fail both formats, giving MinValue.
    ''' </summary>
    Private Function ExtractTimestampUtc(line As String) As DateTime
        Try
            Dim m = rxTs.Match(line)
            If Not m.Success Then Return DateTime.MinValue
            Dim tsStr = m.Groups("ts").Value
            Dim dt As DateTime
            If DateTime.TryParseExact(tsStr, "yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dt) Then Return dt
            If DateTime.TryParseExact(tsStr, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dt) Then Return dt
        Catch
        End Try
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Returns 0 when no code is found, so callers can compare against 226 directly.
    ''' </summary>
    Private Function ExtractResponseCode(line As String) As Integer
        Try
            Dim m = rxRespCode.Match(line)
            If Not m.Success Then Return 0
            Dim code As Integer = 0
            Integer.TryParse(m.Groups("code").Value, code)
            Return code
        Catch
            Return 0
        End Try
    End Function

    ' ========= Normalization =========
    Private Function NormalizeToAllowedRelPath(inputPath As String) As String
        ' Turns a CWD, MKD or STOR path into a relative path under an allowed root, or "" when
        ' that is not possible. Example: "/SA_Document//SA202/../2025" becomes
        ' "SA_Document\SA202\2025": slashes become backslashes, the leading and doubled ones go,
        ' and "." and ".." segments are dropped rather than applied.
        If String.IsNullOrWhiteSpace(inputPath) Then Return ""

        Dim p = inputPath.Trim().Trim(""""c)

        If p.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) OrElse
           p.StartsWith("ftps://", StringComparison.OrdinalIgnoreCase) Then
            Try
                p = New Uri(p).AbsolutePath
            Catch
            End Try
        End If

        p = p.Replace("/", "\").Trim().TrimStart("\"c)
        ' Repeats until no double backslash remains, because one pass turns four backslashes into
        ' two.
        While p.Contains("\\")
            p = p.Replace("\\", "\")
        End While

        Dim segs = p.Split("\"c).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                            Where(Function(s) s <> "." AndAlso s <> "..").
                            ToArray()
        If segs.Length = 0 Then Return ""

        Dim rootSeg = segs(0)
        ' The comparison ignores case, but the segment keeps the casing the client sent.
        If Not AllowedRoots.Contains(rootSeg) Then Return ""

        ' Characters that are invalid in file names, such as ':' on Windows, become "_" in every
        ' segment, so "a:b" becomes "a_b".
        Dim invalidChars = Path.GetInvalidFileNameChars()
        For i As Integer = 0 To segs.Length - 1
            Dim s = segs(i)
            For Each ch In invalidChars
                s = s.Replace(ch, "_"c)
            Next
            segs(i) = s
        Next

        Dim normalized = String.Join("\", segs)
        If Not IsValidDocRoot(normalized) Then Return ""
        Return normalized
    End Function

    ''' <summary>
    ''' Checks only the first segment. It accepts forward slashes as well as backslashes.
    ''' </summary>
    Private Function IsValidDocRoot(rel As String) As Boolean
        If String.IsNullOrWhiteSpace(rel) Then Return False
        Dim r = rel.Trim().Replace("/", "\").TrimStart("\"c)
        Dim first = r.Split("\"c)(0)
        Return AllowedRoots.Contains(first)
    End Function

    ''' <summary>
    ''' Example: "/SA_Document/SA202/file.pdf" gives "SA_Document\SA202", while a bare "file.pdf"
    ''' gives "" because it has no separator.
    ''' </summary>
    Private Function ExtractStorRelDir(storArg As String) As String
        If String.IsNullOrWhiteSpace(storArg) Then Return ""
        Dim p = storArg.Trim().Trim(""""c)
        If p.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) OrElse
           p.StartsWith("ftps://", StringComparison.OrdinalIgnoreCase) Then
            Try
                p = New Uri(p).AbsolutePath
            Catch
            End Try
        End If

        p = p.Replace("/", "\").Trim().TrimStart("\"c)
        If Not p.Contains("\") Then Return ""
        Dim dir = Path.GetDirectoryName(p)
        If String.IsNullOrWhiteSpace(dir) Then Return ""
        Return NormalizeToAllowedRelPath(dir)
    End Function

    ' ========= File system operations =========
    Private Sub CreateFolderFromPath(rel As String)
        ' Creates, logs and counts the folder only if it did not exist; an existing folder is left
        ' as it is, permissions included.
        Try
            If Not IsValidDocRoot(rel) Then Exit Sub
            Dim fullPath = Path.Combine(ftpRootPath, rel)
            ' A last segment containing a dot is taken as a file name, so its parent is created
            ' instead. For example, "SA_Document\v1.2" creates only "SA_Document".
            If Path.HasExtension(fullPath) Then fullPath = Path.GetDirectoryName(fullPath)

            If Not Directory.Exists(fullPath) Then
                ' CreateDirectory also makes any missing parents, but only the leaf gets the extra
                ' access rule.
                Directory.CreateDirectory(fullPath)
                SetFolderPermissions(fullPath)
                Interlocked.Increment(FoldersCreated)
                WriteLog($"✓ Created folder: {fullPath}")
            End If
        Catch ex As Exception
            WriteLog($"✗ CreateFolder error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Adds an allow rule that gives the process's own Windows user full control, inherited by
    ''' subfolders and files. Any failure is ignored, and the folder keeps its inherited rights.
    ''' </summary>
    Private Sub SetFolderPermissions(folderPath As String)
        Try
            Dim dirInfo As New DirectoryInfo(folderPath)
            Dim dirSecurity = dirInfo.GetAccessControl()
            Dim rule As New System.Security.AccessControl.FileSystemAccessRule(
                System.Security.Principal.WindowsIdentity.GetCurrent().User,
                System.Security.AccessControl.FileSystemRights.FullControl,
                System.Security.AccessControl.InheritanceFlags.ContainerInherit Or
                System.Security.AccessControl.InheritanceFlags.ObjectInherit,
                System.Security.AccessControl.PropagationFlags.None,
                System.Security.AccessControl.AccessControlType.Allow)
            dirSecurity.AddAccessRule(rule)
            dirInfo.SetAccessControl(dirSecurity)
        Catch
        End Try
    End Sub

    ' ========= Move worker (single-thread, dedup, safe) =========
    Private Sub EnsureMoveWorker()
        ' Locking on the instance keeps the constructor and the health check from starting two
        ' workers. As a background thread, the worker does not keep the process alive.
        SyncLock Me
            If moveThread IsNot Nothing AndAlso moveThread.IsAlive Then Return
            moveThread = New Thread(AddressOf MoveWorkerLoop) With {
                .IsBackground = True,
                .Name = "MoveWorker",
                .Priority = ThreadPriority.BelowNormal
            }
            moveThread.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The dedupe key is the session, the file name and the STOR time rounded down to a 5-second
    ''' bucket. Example: tick 123,456,789 with 50,000,000 ticks per 5 s gives bucket 100,000,000. A
    ''' second 226 for the same name in that session and bucket is ignored, while one in the next
    ''' bucket queues a new move.
    ''' </summary>
    Private Sub QueueMoveJob(sessionId As String, item As StorItem, targetRel As String)
        Dim key = $"{sessionId}|{item.FileName}|{(item.SeenAtUtc.Ticks \ TimeSpan.FromSeconds(5).Ticks) * TimeSpan.FromSeconds(5).Ticks}"
        If Not movedDedupe.TryAdd(key, True) Then Exit Sub

        moveQueue.Enqueue(New MoveJob() With {
            .SessionId = sessionId,
            .FileName = item.FileName,
            .TargetDirRel = targetRel,
            .SeenAtUtc = item.SeenAtUtc,
            .StorRelDir = item.StorRelDir,
            .CurrentDirRel = item.CurrentDirRel
        })
        WriteLog($"→ Queue move: {item.FileName}  =>  {targetRel}")
        ' Wakes the worker at once instead of leaving it to its 500 ms timeout.
        moveSignal.Set()
    End Sub

    ''' <summary>
    ''' The only consumer of moveQueue. It wakes on the signal or every 500 ms and moves each queued
    ''' job in order. One job can block for up to 30 s waiting for its source and 60 s for
    ''' stability, and later jobs wait behind it.
    ''' </summary>
    Private Sub MoveWorkerLoop()
        While Not stopRequested
            Try
                moveSignal.WaitOne(500)
                If stopRequested Then Exit While

                Dim job As MoveJob = Nothing
                Dim processedCount As Integer = 0
                While moveQueue.TryDequeue(job)
                    If stopRequested Then Exit While
                    MoveUploadedFileSafe(job)
                    processedCount += 1

                    ' Yield if processing many jobs
                    If processedCount Mod 10 = 0 Then
                        ' Pauses 50 ms after every 10 jobs.
                        Threading.Thread.Sleep(50)
                    End If
                End While
            Catch ex As Exception
                WriteLog($"✗ Move worker error: {ex.Message}")
                ' After an unexpected error the loop sleeps one second and carries on; only
                ' stopRequested ends it.
                Threading.Thread.Sleep(1000)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Moves one uploaded file into its target folder. Sources are tried in this order: the STOR
    ''' argument's directory, the session directory at STOR time, then the FTP root. Once the source
    ''' stops growing, any file already at the target is deleted, then File.Move is tried, with
    ''' copy, verify and delete as the fallback.
    ''' </summary>
    Private Sub MoveUploadedFileSafe(job As MoveJob)
        Try
            Dim fileName = Path.GetFileName(job.FileName)
            Dim target = job.TargetDirRel

            If String.IsNullOrWhiteSpace(fileName) Then Exit Sub
            If Not IsValidDocRoot(target) Then Exit Sub

            Dim targetDir = Path.Combine(ftpRootPath, target)
            ' The folder may be missing if creation at CWD time failed or it was removed since.
            If Not Directory.Exists(targetDir) Then
                Directory.CreateDirectory(targetDir)
                SetFolderPermissions(targetDir)
            End If
            Dim targetPath = Path.Combine(targetDir, fileName)

            Dim candidates As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(job.StorRelDir) AndAlso IsValidDocRoot(job.StorRelDir) Then
                candidates.Add(Path.Combine(ftpRootPath, job.StorRelDir, fileName))
            End If
            If Not String.IsNullOrWhiteSpace(job.CurrentDirRel) AndAlso IsValidDocRoot(job.CurrentDirRel) Then
                Dim curPath = Path.Combine(ftpRootPath, job.CurrentDirRel, fileName)
                If Not candidates.Any(Function(x) x.Equals(curPath, StringComparison.OrdinalIgnoreCase)) Then
                    candidates.Add(curPath)
                End If
            End If
            ' The root is always the last candidate.
            candidates.Add(Path.Combine(ftpRootPath, fileName))

            ' Wait for actual file to appear (don't guess wrong path immediately)
            ' Polling loop: check all candidates, wait for first to exist (up to 30 seconds)
            Dim sourcePath = WaitForAnySourceAppear(candidates, 30000)
            ' With no source after 30 s the job is dropped. Its dedupe key stays, so the same
            ' upload is not queued again until the key is trimmed.
            If String.IsNullOrWhiteSpace(sourcePath) Then Exit Sub

            ' The file is already where it belongs, for example when the client changed into the
            ' target folder before STOR.
            If sourcePath.Equals(targetPath, StringComparison.OrdinalIgnoreCase) Then
                WriteLog($"! Skip move: already in target ({fileName})")
                Exit Sub
            End If

            ' If the file is not stable within 60 s, the job is dropped and the target is left
            ' untouched.
            If Not WaitUntilFileStable(sourcePath, 60000) Then Exit Sub

            ' An existing file of the same name at the target is replaced, since File.Move does
            ' not overwrite.
            SafeDelete(targetPath)

            If TryMoveWithRetry(sourcePath, targetPath, 4) Then
                Interlocked.Increment(FilesMoved)
                WriteLog($"✓✓✓ Moved: {fileName}")
                Exit Sub
            End If

            ' If this also fails, the file stays at its source and nothing is logged.
            If CopyVerifyDelete(sourcePath, targetPath, 4) Then
                Interlocked.Increment(FilesMoved)
                WriteLog($"✓✓✓ Moved (copy): {fileName}")
                Exit Sub
            End If
        Catch ex As Exception
            WriteLog($"✗ Move error: {ex.Message}")
        End Try
    End Sub

    ' Wait for ANY of the candidate paths to appear (polling)
    Private Function WaitForAnySourceAppear(paths As List(Of String), maxWaitMs As Integer) As String
        ' Returns the first path found to exist, or "" on timeout or stop. An error while checking
        ' a path counts as not found.
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < maxWaitMs AndAlso Not stopRequested
            For Each p In paths
                Try
                    If File.Exists(p) Then
                        Return p  ' Found it!
                    End If
                Catch
                End Try
            Next
            Thread.Sleep(200)
        End While
        Return ""  ' Timeout, no file found
    End Function

    ''' <summary>
    ''' Stable means the same length on three polls in a row after the reading that set it, 200 ms
    ''' apart, plus a successful open for reading. Example: the lengths 100, 400, 400, 400, 400 give
    ''' stableCount 0, 0, 1, 2, 3, so the check returns True on the fifth poll, about 800 ms in.
    ''' </summary>
    Private Function WaitUntilFileStable(path As String, maxWaitMs As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        Dim lastSize As Long = -1
        Dim stableCount As Integer = 0

        While sw.ElapsedMilliseconds < maxWaitMs AndAlso Not stopRequested
            Try
                If Not File.Exists(path) Then
                    Thread.Sleep(200)
                    Continue While
                End If

                Dim fi As New FileInfo(path)
                Dim sz = fi.Length

                If sz = lastSize Then
                    stableCount += 1
                Else
                    stableCount = 0
                    lastSize = sz
                End If

                If stableCount >= 3 Then
                    If CanOpenRead(path) Then Return True
                End If
            Catch
            End Try

            Thread.Sleep(200)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Succeeds unless another handle's share mode denies reading, so it rules out exclusive locks
    ''' rather than proving the writer has finished.
    ''' </summary>
    Private Function CanOpenRead(path As String) As Boolean
        Try
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors are ignored. If the delete fails, the move that follows fails too, and the copy
    ''' fallback overwrites the file.
    ''' </summary>
    Private Sub SafeDelete(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Waits 200, 400, 600 and then 800 ms after failed attempts one to four; the last wait comes
    ''' just before returning False.
    ''' </summary>
    Private Function TryMoveWithRetry(src As String, dst As String, attempts As Integer) As Boolean
        For i = 1 To attempts
            If stopRequested Then Return False
            Try
                File.Move(src, dst)
                Return True
            Catch
                Thread.Sleep(200 * i)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Copies over dst, then requires equal, non-zero lengths; on a mismatch the copy is deleted
    ''' and the attempt repeats, so a zero-byte source never verifies. The source is then deleted
    ''' with up to four tries, 150 to 600 ms apart. True is returned once the copy has verified,
    ''' even if the source could not be removed.
    ''' </summary>
    Private Function CopyVerifyDelete(src As String, dst As String, attempts As Integer) As Boolean
        For i = 1 To attempts
            If stopRequested Then Return False
            Try
                File.Copy(src, dst, True)
                Dim s1 = New FileInfo(src).Length
                Dim s2 = New FileInfo(dst).Length
                If s1 = s2 AndAlso s2 > 0 Then
                    For d = 1 To 4
                        Try
                            File.Delete(src)
                            Exit For
                        Catch
                            Thread.Sleep(150 * d)
                        End Try
                    Next
                    Return True
                Else
                    SafeDelete(dst)
                End If
            Catch
                ' The back-off is 250, 500, 750 and then 1000 ms.
                Thread.Sleep(250 * i)
            End Try
        Next
        Return False
    End Function

    ' ========= Maintenance =========
    Private Sub CleanupOldSessions(maxIdle As TimeSpan)
        ' Removes sessions idle longer than maxIdle, together with any STORs they still hold. The
        ' loop runs over a snapshot array, so removing entries during it is harmless. LastSeenUtc
        ' is the time a line was processed, not its log timestamp.
        Dim now = DateTime.UtcNow
        For Each kv In sessions.ToArray()
            If (now - kv.Value.LastSeenUtc) > maxIdle Then
                sessions.TryRemove(kv.Key, Nothing)
            End If
        Next
    End Sub

    ' ========= Service Control =========
    Public Sub StopMonitoring()
        ' Sets stopRequested first, so the read loop, the watcher handlers and the move worker
        ' stop at their next check. It then disposes the timers and watcher, wakes the worker and
        ' waits up to 5 s for it. A second call finds the timers and watcher already cleared.
        Try
            WriteLog("=== Stopping Service ===")

            ' Set stop flag first
            stopRequested = True

            ' Stop timers
            If pollingTimer IsNot Nothing Then
                pollingTimer.Enabled = False
                pollingTimer.Dispose()
                pollingTimer = Nothing
            End If

            If healthCheckTimer IsNot Nothing Then
                healthCheckTimer.Enabled = False
                healthCheckTimer.Dispose()
                healthCheckTimer = Nothing
            End If

            ' Stop file watcher
            If fileWatcher IsNot Nothing Then
                fileWatcher.EnableRaisingEvents = False
                fileWatcher.Dispose()
                fileWatcher = Nothing
            End If

            ' Wake up move worker so it can exit
            moveSignal.Set()

            ' Wait for move thread with timeout
            If moveThread IsNot Nothing AndAlso moveThread.IsAlive Then
                moveThread.Join(5000) ' Wait max 5 seconds
            End If

            WriteLog("=== Service Stopped ===")

        Catch ex As Exception
            WriteLog($"✗ Stop error: {ex.Message}")
        End Try
    End Sub

    ' ========= Health & Status =========
    Public Function GetQueueSize() As Integer
        ' Counts jobs still waiting, not the one being moved.
        Try
            Return moveQueue.Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The UTC time only moves while the log is being read, so it reflects log activity, not moves.
    ''' </summary>
    Public Function GetLastActivityTime() As DateTime
        Return lastActivityTime
    End Function

    Public Function GetSessionCount() As Integer
        Try
            Return sessions.Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Uses the same stuck-read rule as the health check. It returns False when stopped, when the
    ''' worker is dead, or when a read has run 30 s without progress, but unlike the health check it
    ''' changes nothing.
    ''' </summary>
    Public Function IsHealthy() As Boolean
        Try
            ' Check if service is responsive
            If stopRequested Then Return False

            ' Check if move worker is alive
            If moveThread Is Nothing OrElse Not moveThread.IsAlive Then Return False

            ' Check if processing is stuck (more than 30 seconds without activity)
            Dim timeSinceActivity = (DateTime.UtcNow - lastActivityTime).TotalSeconds
            If isProcessingLog AndAlso timeSinceActivity > 30 Then Return False

            Return True
        Catch
            Return False
        End Try
    End Function

End Class
