Imports System.Collections
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Fw = fwWatcher.fwWatcher

''' <summary>fwWatcher's jobs, with fwWatcher.exe started as the README starts it.</summary>
Public Class WatcherTests

    ''' <summary>
    ''' Inside a Watching scope the Control table must hold exactly one row, with RegFlag and
    ''' ExpireFlag both "0". A second launch of the exe must then exit within 15 seconds while the
    ''' first watcher process keeps running.
    ''' </summary>
    <Fact>
    Public Sub StartsWatchingAsOneInstanceAndWritesTheTrialRow()
        Using W As New Watching()
            Assert.Equal({"0", "0"}, Query(MainDB, "SELECT RegFlag, ExpireFlag FROM Control", 2).Single())
            Dim Second As Process = StartProgram("fwWatcher.exe")
            Assert.True(Second.WaitForExit(15000))
            Assert.False(W.Watcher.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub EndsAtOnceWithoutDatabaseStartRequestOrActiveTarget()
        ' Three separate launches, each of which must end on its own within 15 seconds. The first
        ' starts with no main database and with REG16 set. The second has a fresh database with
        ' one ListInfo row and no written values. The third keeps that database with REG16 set
        ' again.
        StopAll("fwWatcher")
        File.Delete(MainDB)
        WriteSreg("REG16=21368954")
        Assert.True(StartProgram("fwWatcher.exe").WaitForExit(15000))

        NewDatabase(MainDB)
        Exec(MainDB, "INSERT INTO ListInfo VALUES ('" & Path.GetTempPath() & "', FALSE, FALSE, FALSE, 0, NULL, 1)")
        WriteSreg()
        Assert.True(StartProgram("fwWatcher.exe").WaitForExit(15000))
        ' With no values written, the program leaves "14270257" in REG26. Once REG16 holds the
        ' value again, the next run leaves REG26 empty.
        Assert.Equal("14270257", Reg("REG26"))

        WriteSreg("REG16=21368954")
        Assert.True(StartProgram("fwWatcher.exe").WaitForExit(15000))
        Assert.Equal("", Reg("REG26"))
    End Sub

    <Fact>
    Public Sub LogsCreationChangeAndDeletionOnceEachIntoALogItRemakes()
        Using W As New Watching()
            ' The log file is overwritten with plain text before any change happens. The later
            ' assertions still find rows, so the program must rebuild a readable log.
            File.WriteAllText(LogDB, "not a database")
            Dim F As String = W.Folder & "/a.txt"
            File.WriteAllText(F, "one")
            Assert.True(WaitFor(Function() W.Logged("C", F)))
            ' The pauses keep the events apart in time. The final check demands exactly C, M, D
            ' for F in that order, so the two quick appends must produce a single M row.
            Thread.Sleep(1500)
            File.AppendAllText(F, "two")
            File.AppendAllText(F, "three")
            Assert.True(WaitFor(Function() W.Logged("M", F)))
            File.Delete(F)
            Assert.True(WaitFor(Function() W.Logged("D", F)))
            Thread.Sleep(1500)
            Assert.Equal({"C", "M", "D"}, LogRows().Where(Function(R) R(1) = F).Select(Function(R) R(0)))
            ' Column 0 of a log row is the action letter, column 1 the path, column 2 the second
            ' path and column 3 the watched folder.
            Assert.Equal(W.Folder, LogRows().First()(3))
        End Using
    End Sub

    <Fact>
    Public Sub LogsARenameWithBothPaths()
        Using W As New Watching()
            Dim F As String = W.Folder & "/old.txt"
            File.WriteAllText(F, "x")
            Assert.True(WaitFor(Function() W.Logged("C", F)))
            ' mv within one folder renames in place, so the log must show one R row carrying the
            ' old path in column 1 and the new path in column 2.
            Process.Start("mv", F & " " & W.Folder & "/new.txt").WaitForExit(10000)
            Assert.True(WaitFor(Function() LogRows().Any(Function(R) R(0) = "R" AndAlso R(1) = F AndAlso R(2) = W.Folder & "/new.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub HandsEachChangeToTheConfiguredProgram()
        Dim Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim Program As String = Dir & "/program.sh"
        ' The script prints each argument on its own line and then END, appending to args. Each
        ' run of the program therefore leaves one block in the file.
        File.WriteAllText(Program, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" END >> " & Dir & "/args" & vbLf)
        Process.Start("chmod", "+x " & Program).WaitForExit(10000)
        Using W As New Watching(Sub() Exec(MainDB, "INSERT INTO Program_Info VALUES ('" & Program & "', TRUE)"))
            ' The name holds a space and an apostrophe, so the path must reach the script as one
            ' intact argument.
            Dim F As String = W.Folder & "/it's here.txt"
            File.WriteAllText(F, "x")
            Assert.True(WaitFor(Function() File.Exists(Dir & "/args")))
            ' Splitting on "END" plus a newline gives one array per run. For example,
            ' "C\n/x\nEND\n" yields {"C", "/x"}.
            Dim Runs As Func(Of String()()) = Function() File.ReadAllText(Dir & "/args").Split({"END" & vbLf}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(Run) Run.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)).ToArray()
            Assert.True(WaitFor(Function() Runs().Any(Function(Run) Run.Contains(F))))
            Dim Args() As String = Runs().First(Function(Run) Run.Contains(F))
            Assert.Contains("C", Args)
            Assert.Equal(2, Args.Count(Function(A) A = F))
            ' The path appears twice, and the last two arguments are the watched folder followed
            ' by "Dir".
            Assert.Equal({W.Folder, "Dir"}, Args.Skip(Args.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub MailsEachChangeToEveryReceiver()
        Dim Mails As New Concurrent.ConcurrentQueue(Of String)
        Dim Listener As New TcpListener(IPAddress.Loopback, 25)
        Listener.Start()
        ' A background thread cannot keep the test process alive if Serve is still blocked in
        ' AcceptTcpClient.
        Dim Server As New Thread(Sub() Serve(Listener, Mails)) With {.IsBackground = True}
        Server.Start()
        Try
            Using W As New Watching(Sub() Exec(MainDB, "INSERT INTO MailInfo VALUES ('127.0.0.1', 'fw@example.com', 'Watcher', " &
                                                      "'a@example.com', NULL, NULL, NULL, 'b@example.com', TRUE)"))
                File.WriteAllText(W.Folder & "/mailed.txt", "x")
                Assert.True(WaitFor(Function() Mails.Any(Function(M) M.Contains("/mailed.txt")), 30))
            End Using
        Finally
            ' Stopping the listener makes the blocked AcceptTcpClient throw, and that exception
            ' ends Serve through its catch.
            Listener.Stop()
        End Try
        Dim Mail As String = Mails.First(Function(M) M.Contains("/mailed.txt"))
        ' The envelope must list the sender and then both receivers in order. The second receiver
        ' comes from the eighth MailInfo column.
        Assert.Contains("MAIL FROM:<fw@example.com>" & vbLf & "RCPT TO:<a@example.com>" & vbLf & "RCPT TO:<b@example.com>" & vbLf, Mail)
        Assert.Contains("Subject: Falsification Watcher Mail", Mail)
    End Sub

    ''' <summary>
    ''' A plain SMTP server on 127.0.0.1:25. Each mail it takes is kept as its envelope and headers,
    ''' one line each, then its base64 body decoded.
    ''' </summary>
    Private Shared Sub Serve(ByVal Listener As TcpListener, ByVal Mails As Concurrent.ConcurrentQueue(Of String))
        ' Any exception, including the one caused by Listener.Stop, ends the accept loop quietly.
        Try
            Do
                ' Each accepted connection is one SMTP session. The client and stream are closed
                ' when the session sends QUIT or disconnects.
                Using Client As TcpClient = Listener.AcceptTcpClient(), S As NetworkStream = Client.GetStream()
                    Dim Reader As New StreamReader(S)
                    ' Replies end in CRLF as SMTP requires, while ReadLine strips the CR from
                    ' incoming lines.
                    Dim Writer As New StreamWriter(S) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim Mail As New Text.StringBuilder
                    Dim Body As String = Nothing
                    Writer.WriteLine("220 localhost")
                    Do
                        Dim Line As String = Reader.ReadLine()
                        If Line Is Nothing OrElse Line.StartsWith("QUIT") Then Exit Do
                        ' Body stays Nothing until the headers are over. After DATA has been
                        ' recorded, the first empty line sets Body to "", and the lines after it
                        ' are joined as base64 until a lone "." arrives. For example, "DATA",
                        ' "Subject: x", "", "eA==", "." stores "DATA\nSubject: x\n" followed by
                        ' "x".
                        If Body IsNot Nothing AndAlso Line <> "." Then
                            Body &= Line
                        ElseIf Body IsNot Nothing Then
                            Mails.Enqueue(Mail.ToString() & Text.Encoding.UTF8.GetString(Convert.FromBase64String(Body)))
                            Body = Nothing
                            Writer.WriteLine("250 ok")
                        ElseIf Line = "" AndAlso Mail.ToString().Contains("DATA" & vbLf) Then
                            Body = ""
                        Else
                            Mail.Append(Line & vbLf)
                            ' Each command before DATA is answered with 250. DATA itself gets 354,
                            ' and header lines after it get no reply.
                            If Line.StartsWith("DATA") Then
                                Writer.WriteLine("354 go on")
                            ElseIf Not Mail.ToString().Contains("DATA" & vbLf) Then
                                Writer.WriteLine("250 ok")
                            End If
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    <Fact>
    Public Sub LogsTamperingAndKeepsWatching()
        Using W As New Watching()
            ' All three values are written at once. The watcher must log a Y row, keep REG26 and
            ' REG16 as written, clear REG27 and keep running.
            WriteSreg("REG16=21368954", "REG26=85705432", "REG27=11111111")
            Assert.True(WaitFor(Function() LogRows().Any(Function(R) R(0) = "Y")))
            Assert.True(WaitFor(Function() Reg("REG26") = "85705432" AndAlso Reg("REG16") = "21368954" AndAlso Reg("REG27") = ""))
            Assert.False(W.Watcher.HasExited)
        End Using
    End Sub

    <Theory>
    <InlineData("REG27", "12546780", "42368046")>
    <InlineData("REG15", "25823764", "86912412")>
    <InlineData("REG16", "16542868", "16542868")>
    Public Sub EndsOnRequest(ByVal Name As String, ByVal Request As String, ByVal Answer As String)
        Using W As New Watching()
            ' The value is set through fwWatcherEndReq.RegAccess7. The watcher must then exit
            ' within 20 seconds, leave Answer under the same name and put "14270257" in REG26.
            fwWatcherEndReq.RegAccess7.SetReg(RegKey, Name, Request)
            Assert.True(W.Watcher.WaitForExit(20000))
            Assert.Equal(Answer, Reg(Name))
            Assert.Equal("14270257", Reg("REG26"))
        End Using
    End Sub

    <Theory>
    <InlineData(-31, "FALSE")>
    <InlineData(0, "TRUE")>
    Public Sub EndsBeforeWatchingWhenTheTrialIsOver(ByVal Days As Integer, ByVal ExpireFlag As String)
        StopAll("fwWatcher")
        NewDatabase(MainDB)
        Exec(MainDB, "INSERT INTO ListInfo VALUES ('" & Path.GetTempPath() & "', TRUE, FALSE, FALSE, 0, NULL, 1)")
        ' Format with an empty format string writes the date in general form. An expired date with
        ' ExpireFlag FALSE, or today's date with ExpireFlag TRUE, must both stop the program
        ' before it watches.
        Exec(MainDB, "INSERT INTO Control VALUES ('" & Format(Now.AddDays(Days), "") & "', FALSE, NULL, NULL, " & ExpireFlag & ")")
        WriteSreg("REG16=21368954")
        Assert.True(StartProgram("fwWatcher.exe").WaitForExit(15000))
        Assert.Equal("", Reg("REG26"))
    End Sub

    <Theory>
    <InlineData(-30, 0)>
    <InlineData(-31, -1)>
    Public Sub TheTrialLastsThirtyCalendarDays(ByVal Days As Integer, ByVal Answer As Integer)
        ' Setting DBPath and DBName points RegCheck at the temporary fwDatabase.fw built just
        ' below.
        fwWatcher.ClientData.DBPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        fwWatcher.ClientData.DBName = "fwDatabase"
        NewDatabase(fwWatcher.ClientData.DBPath & "/fwDatabase.fw")
        ' Now.Date drops the time of day, so the count is in calendar days: a start 30 days back
        ' returns 0, and 31 days back returns -1.
        Exec(fwWatcher.ClientData.DBPath & "/fwDatabase.fw", "INSERT INTO Control VALUES ('" & Format(Now.Date.AddDays(Days), "") & "', FALSE, NULL, NULL, FALSE)")
        Assert.Equal(Answer, CallPrivate(GetType(Fw), "RegCheck"))
    End Sub

    <Theory>
    <InlineData("", "", "", 0)>
    <InlineData("85705432", "12546780", "", 1)>
    <InlineData("14270257", "42368046", "86912412", 1)>
    <InlineData("99999999", "", "", -1)>
    <InlineData("85705432", "99999999", "", -1)>
    <InlineData("85705432", "", "99999999", -1)>
    Public Sub DestroyCheckAcceptsOnlyKnownControlValues(ByVal Reg26 As String, ByVal Reg27 As String, ByVal Reg15 As String, ByVal Answer As Integer)
        WriteSreg("REG26=" & Reg26, "REG27=" & Reg27, "REG15=" & Reg15)
        ' The three Nothing slots come back holding REG26, REG27 and REG15 in that order, so
        ' DestroyCheck fills them by reference.
        Dim Args() As Object = {Nothing, Nothing, Nothing}
        Assert.Equal(Answer, CallPrivate(GetType(Fw), "DestroyCheck", Args))
        Assert.Equal({Reg26, Reg27, Reg15}, Args)
    End Sub

    <Theory>
    <InlineData("", "")>
    <InlineData("/a b/c.txt", """/a b/c.txt""")>
    <InlineData("C:\dir\", """C:\dir\\""")>
    <InlineData("a""b", """a\""b""")>
    <InlineData("a\""b", """a\\\""b""")>
    Public Sub QuoteArgQuotesAsWindowsParsesArguments(ByVal Arg As String, ByVal Quoted As String)
        ' An empty argument stays empty; any other argument is wrapped in quotes. Backslashes that
        ' precede a quote or the closing quote are doubled, and each quote gets a backslash. For
        ' example, a\"b becomes "a\\\"b".
        Assert.Equal(Quoted, CallPrivate(GetType(Fw), "QuoteArg", Arg))
    End Sub

    <Fact>
    Public Sub GetFracTextKeepsTheFolderForMarkAAndCutsAtTheReadMarkOtherwise()
        ' With mark "a" the result is the text up to and including the last backslash. With mark
        ' "b" it is the text before the given character, here "C".
        Assert.Equal("C:\a\", fwWatcher.BLLibrsnFw.getFracText("C:\a\b.txt", "a", "a"))
        Assert.Equal("C", fwWatcher.BLLibrsnFw.getFracText("C:\a\b.txt", "b", ":"))
    End Sub
End Class
