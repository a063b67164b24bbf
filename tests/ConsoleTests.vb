Imports fwConsole

''' <summary>fwConsole's start and its two dialogs, driven through their own controls.</summary>
Public Class ConsoleTests
    Implements IDisposable
    ''' <summary>
    ''' Each test object makes its own folder under the temp path, named by a fresh GUID, so no two
    ''' tests share a database file.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The folder joined with the DBName the constructor sets, plus the .fw ending; the dialog
    ''' tests read their results back from this file.
    ''' </summary>
    Private ReadOnly DB As String = Dir & "/fwDatabase.fw"

    ''' <summary>
    ''' Points ClientData at the temporary folder and makes an empty database there.
    ''' ConsoleData.MailInfo is replaced with a new Mail_Str, so each test starts from its default
    ''' values.
    ''' </summary>
    Public Sub New()
        ClientData.DBPath = Dir
        ClientData.DBName = "fwDatabase"
        NewDatabase(DB)
        ConsoleData.MailInfo = New ConsoleData.Mail_Str()
    End Sub

    ''' <summary>Lets the closed dialogs' windows go, so that no other test clicks them.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Windows.Forms.Application.DoEvents()
    End Sub

    <Fact>
    Public Sub StartMakesTheDatabaseThatTheWatcherReads()
        ' No watcher may be running, and the main database is deleted, so fwConsole's start has to
        ' make it. The Clicker then clicks the three named windows in turn, each once.
        StopAll("fwWatcher")
        File.Delete(MainDB)
        Using New Clicker(False, "Yes", "評価使用", "キャンセル")
            Assert.True(StartProgram("fwConsole.exe").WaitForExit(60000))
        End Using
        ' MakeDatabase:=False keeps the database fwConsole just made. Watching's constructor
        ' returns only once the watcher has logged, and the Control row must read 0 and 0.
        Using W As New Watching(MakeDatabase:=False)
            Assert.Equal({"0", "0"}, Query(MainDB, "SELECT RegFlag, ExpireFlag FROM Control", 2).Single())
        End Using
    End Sub

    <Fact>
    Public Sub MailOkSavesTheOneRowWithQuotesAndNulls()
        ' OK is pressed twice, and one row holding the second SMTP is expected, so a second save
        ' replaces the row rather than adding one.
        For Each Smtp As String In {"smtp.example.com", "127.0.0.1"}
            Using F As New frmMail()
                F.Show()
                F.txtSMTP.Text = Smtp
                F.txtSenderAddr.Text = "a'b@example.com"
                F.txtR3.Text = "r@example.com"
                F.rbY.Checked = True
                F.btnOK.PerformClick()
                Assert.True(F.IsDisposed)
            End Using
        Next
        ' Boxes that were left empty read back as NULL, and rbY being checked gives the last
        ' column "1".
        Assert.Equal({"127.0.0.1", "a'b@example.com", Nothing, Nothing, Nothing, "r@example.com", Nothing, Nothing, "1"},
                     Query(DB, "SELECT * FROM MailInfo", 9).Single())
    End Sub

    <Fact>
    Public Sub MailOkRefusesSendingWithoutAReceiver()
        Using A As New Answers(), F As New frmMail()
            F.Show()
            F.txtSMTP.Text = "127.0.0.1"
            F.txtSenderAddr.Text = "a@example.com"
            F.rbY.Checked = True
            F.btnOK.PerformClick()
            ' The only box shown is Msg21, and the form stays open; Cancel then closes it with
            ' nothing saved.
            Assert.Equal({ConsoleData.Msg21}, A.Texts)
            Assert.False(F.IsDisposed)
            F.btnCancel.PerformClick()
        End Using
        Assert.Empty(Query(DB, "SELECT * FROM MailInfo", 9))
    End Sub

    <Fact>
    Public Sub RegistrationRefusesEmptyAndWrongPasswordsAndKeepsTheFirstAccessDate()
        StopAll("fwWatcher")
        WriteSreg()
        Dim First As String = Format(Now.AddDays(-3), "")
        ' Values follow the Control columns: FirstAccessDate, RegFlag, UName, PWD, ExpireFlag.
        Exec(DB, "INSERT INTO Control VALUES ('" & First & "', FALSE, NULL, NULL, FALSE)")
        ConsoleData.ControlTbl.FirstAccessDate = CDate(First)
        Using A As New Answers(), F As New frmReg()
            F.Show()
            ' The first click has an empty password and the next a wrong one. That makes two
            ' boxes, a cleared password field and an unchanged row.
            F.cmdReg.PerformClick()
            F.txtPwd.Text = "wrong"
            F.cmdReg.PerformClick()
            Assert.Equal(2, A.Texts.Count)
            Assert.Equal("", F.txtPwd.Text)
            Assert.Equal({First, "0"}, Query(DB, "SELECT FirstAccessDate, RegFlag FROM Control", 2).Single())
            F.txtPwd.Text = "43Fe4sn9"
            F.cmdReg.PerformClick()
            Assert.Equal(3, A.Texts.Count)
            Assert.True(F.IsDisposed)
        End Using
        ' Registration keeps the first access date and sets RegFlag 1, UName "Proper User" and
        ' ExpireFlag 0.
        Assert.Equal({First, "1", "Proper User", "0"}, Query(DB, "SELECT FirstAccessDate, RegFlag, UName, ExpireFlag FROM Control", 4).Single())
    End Sub
End Class
