Imports Console = fwConsole.DBFunctionFw
Imports Watcher = fwWatcher.DBFunctionFw

''' <summary>The database rules the programs rest on, through their DBFunctionFw helpers.</summary>
Public Class DatabaseTests
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    <Fact>
    Public Sub DBOpenFailsForAMissingFileAndForOneThatIsNoDatabase()
        File.WriteAllText(Dir & "/junk.fw", "no database")
        Assert.False(Console.DBOpen(Console.cn1, "missing", Dir, "1"))
        Assert.False(Console.DBOpen(Console.cn1, "junk", Dir, "1"))
        Assert.False(Watcher.DBOpen(Watcher.cn1, "missing", Dir, "1"))
        Assert.False(Watcher.DBOpen(Watcher.cn1, "junk", Dir, "1"))
        Assert.False(Console.DBOpen(Console.cn1, "fwDatabase", Dir & "/missing", "1"))
        Assert.False(Watcher.DBOpen(Watcher.cn1, "fwDatabase", Dir & "/missing", "1"))
    End Sub

    <Fact>
    Public Sub ARowReadsBackWithItsDateBooleansAndNulls()
        NewDatabase(Dir & "/fwDatabase.fw")
        ' The date has whole seconds, so its Format(d, "") text parses back to an equal Date.
        Dim D As New Date(2026, 1, 2, 13, 4, 5)
        Dim N As Integer = 0
        Assert.True(Watcher.DBOpen(Watcher.cn1, "fwDatabase", Dir, "1"))
        ' Values go in column order, and the doubled quote stores it's. TRUE and FALSE are stored
        ' as 1 and 0, and GetBoolean compares them with 0.
        Assert.True(Watcher.RecordInsert(Watcher.cn1, Watcher.cmd1, Watcher.dr1, "fwDatabase", "Control", "FirstAccessDate, RegFlag, UName, PWD, ExpireFlag",
                                         "'" & Format(D, "") & "', TRUE, NULL, 'it''s', FALSE", "2"))
        ' An empty condition reads the one row. The assertions use dr1 straight after, so the row
        ' is expected to be current on it.
        Assert.True(Watcher.RecordGet(Watcher.cn1, Watcher.cmd1, Watcher.dr1, "fwDatabase", "Control", "", N, "3"))
        ' GetDateTime parses the stored text back in the same culture it was written in.
        Assert.Equal(D, Watcher.dr1.GetDateTime(0))
        Assert.True(Watcher.dr1.GetBoolean(1))
        Assert.True(Watcher.dr1.IsDBNull(2))
        Assert.Equal("it's", Watcher.dr1.GetString(3))
        Assert.False(Watcher.dr1.GetBoolean(4))
        Assert.True(Watcher.DBClose(Watcher.cn1, "4"))
    End Sub

    <Fact>
    Public Sub RecordUpdateWithoutWhereReplacesTheOneRowAndKeepsItWhenTheNewOneFails()
        NewDatabase(Dir & "/fwDatabase.fw")
        Dim Count As Integer
        Assert.True(Console.DBOpen(Console.cn1, "fwDatabase", Dir, "1"))
        Assert.True(Console.RecordInsert(Console.cn1, Console.cmd1, Console.dr1, "fwDatabase", "Program_Info", "", "'/bin/a', TRUE", "2"))
        ' An empty condition replaces the single row. The next call gives one value for two
        ' columns and must fail, leaving /bin/b and a count of 1.
        Assert.True(Console.RecordUpdate(Console.cn1, Console.cmd1, Console.dr1, "fwDatabase", "Program_Info", "", "", "'/bin/b', FALSE", "3"))
        Assert.False(Console.RecordUpdate(Console.cn1, Console.cmd1, Console.dr1, "fwDatabase", "Program_Info", "", "", "'/bin/c'", "4"))
        Assert.True(Console.RecordCountGet(Console.cn1, Console.cmd1, Console.dr1, "fwDatabase", "Program_Info", "", Count, "5"))
        Assert.True(Console.DBClose(Console.cn1, "6"))
        Assert.Equal(1, Count)
        Assert.Equal({"/bin/b", "0"}, Query(Dir & "/fwDatabase.fw", "SELECT * FROM Program_Info", 2).Single())
    End Sub

    <Fact>
    Public Sub TheSlotFreeRecordGetFindsOnlyRowsThatExistAndLeavesTheTableFree()
        NewDatabase(Dir & "/fwDatabase.fw")
        Exec(Dir & "/fwDatabase.fw", "INSERT INTO Program_Info VALUES ('/bin/a', 1)")
        ' Cn starts as Nothing; the calls after DBOpen rely on it having set Cn.
        Dim Cn As System.Data.OleDb.OleDbConnection = Nothing
        Assert.True(fwWatcher.DBFunctionFw2.DBOpen(Cn, "fwDatabase", Dir, "1"))
        ' With one row in Program_Info, asking for 1 succeeds and asking for 2 fails.
        Assert.True(fwWatcher.DBFunctionFw2.RecordGet(Cn, "fwDatabase", "Program_Info", "", 1, "2"))
        Assert.False(fwWatcher.DBFunctionFw2.RecordGet(Cn, "fwDatabase", "Program_Info", "", 2, "3"))
        ' This delete runs on a second connection while Cn is still open, so it succeeds only if
        ' RecordGet left the table unlocked.
        Exec(Dir & "/fwDatabase.fw", "DELETE FROM Program_Info")
        Assert.True(fwWatcher.DBFunctionFw2.DBClose(Cn, "4"))
    End Sub

    <Fact>
    Public Sub TheLogTableTakesTheRowLogWriteBuilds()
        fwWatcher.ClientData.DBPath = Dir
        fwWatcher.ClientData.LogfileName = "fwLogData"
        fwWatcher.ClientData.DBAccessAllow = True
        ' The path is written with a Windows backslash, and the log is then read at
        ' Dir/fwLogData.fw.
        Using New Answers()
            CallPrivate(GetType(fwWatcher.fwWatcher), "LogFileMake", Dir & "\fwLogData.fw")
        End Using
        ' The apostrophe tests quoting, and the one-byte content gives FileSize 1.
        File.WriteAllText(Dir & "/it's.txt", "x")
        Dim Target As New fwWatcher.ConsoleData.ListInfo_STR With {.TargetPath = Dir, .Status = True, .Kind = False}
        CallPrivate(GetType(fwWatcher.fwWatcher), "LogWrite", New FileSystemEventArgs(WatcherChangeTypes.Created, Dir, "it's.txt"), Now, Target, True)
        ' Created logs as "C". Status True and Kind False give WatchTarget 1 and TargetKind 0, and
        ' SR1 stays NULL.
        Assert.Equal({"C", Dir & "/it's.txt", "1", Dir, "1", "0", Nothing},
                     Query(Dir & "/fwLogData.fw", "SELECT Kind, FileName, FileSize, TargetPath, WatchTarget, TargetKind, SR1 FROM AccessInfo", 7).Single())
    End Sub
End Class
