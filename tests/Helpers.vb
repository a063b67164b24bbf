Imports System.Data.OleDb
Imports System.Reflection
Imports System.Threading

''' <summary>
''' What the tests share: the programs' fixed places, the main database made by fwConsole's own
''' DBFileMake, the .sreg control file, the programs started as the README starts them, and the
''' answers to the windows they open.
''' </summary>
Module Helpers
    Public ReadOnly Bin As String = Path.GetDirectoryName(GetType(Helpers).Assembly.Location)
    Public ReadOnly Share As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Public ReadOnly DataDir As String = Share & "/FalsificationWatcher"
    Public ReadOnly MainDB As String = DataDir & "/fwDatabase.fw"
    Public ReadOnly LogDB As String = DataDir & "/fwLogData.fw"
    Public ReadOnly Sreg As String = Share & "/Software/FalsificationWatcher.sreg"
    Public Const RegKey As String = "Software\FalsificationWatcher"

    ''' <summary>True once Cond holds, False when it still does not after Seconds.</summary>
    Public Function WaitFor(ByVal Cond As Func(Of Boolean), Optional ByVal Seconds As Integer = 20) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do
            If Cond() Then Return True
            Thread.Sleep(100)
        Loop While Now < Until
        Return Cond()
    End Function

    Public Function CallPrivate(ByVal T As Type, ByVal Name As String, ParamArray Args() As Object) As Object
        Return T.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    ''' <summary>A new, empty main database at File, made by fwConsole's start.</summary>
    Public Sub NewDatabase(ByVal File As String)
        Directory.CreateDirectory(Path.GetDirectoryName(File))
        IO.File.Delete(File)
        CallPrivate(GetType(fwConsole.fwConsole), "DBFileMake", File)
    End Sub

    Public Sub Exec(ByVal File As String, ByVal Sql As String)
        Dim Cn As New OleDbConnection("Data Source=" & File)
        Cn.Open()
        Try
            Call New OleDbCommand(Sql, Cn).ExecuteNonQuery()
        Finally
            Cn.Close()
        End Try
    End Sub

    ''' <summary>Every row of Sql, each column as text, NULL as Nothing.</summary>
    Public Function Query(ByVal File As String, ByVal Sql As String, ByVal Columns As Integer) As List(Of String())
        Dim Rows As New List(Of String())
        If Not IO.File.Exists(File) Then Return Rows
        Dim Cn As New OleDbConnection("Data Source=" & File)
        Cn.Open()
        Try
            Dim Dr As OleDbDataReader = New OleDbCommand(Sql, Cn).ExecuteReader()
            While Dr.Read()
                Rows.Add(Enumerable.Range(0, Columns).Select(Function(i) If(Dr.IsDBNull(i), Nothing, Dr.GetString(i))).ToArray())
            End While
        Finally
            Cn.Close()
        End Try
        Return Rows
    End Function

    ''' <summary>The AccessInfo rows fwWatcher logged: Kind, FileName, NewFileName, TargetPath.</summary>
    Public Function LogRows() As List(Of String())
        Try
            Return Query(LogDB, "SELECT Kind, FileName, NewFileName, TargetPath FROM AccessInfo", 4)
        Catch ex As Exception
            Return New List(Of String())
        End Try
    End Function

    ''' <summary>The control file holding just these lines of its [REG] section.</summary>
    Public Sub WriteSreg(ParamArray Lines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Sreg))
        File.WriteAllText(Sreg, "[REG]" & vbLf & String.Join(vbLf, Lines) & vbLf)
    End Sub

    Public Function Reg(ByVal Name As String) As String
        Return fwWatcherEndReq.RegAccess7.GetReg(RegKey, Name)
    End Function

    ''' <summary>Starts a program of bin/ as the README does: mono, with the test run's display.</summary>
    Public Function StartProgram(ByVal Exe As String) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Bin, Exe) & """") With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    ''' <summary>What a bash command prints, its errors left out.</summary>
    Public Function Shell(ByVal Command As String) As String
        Dim Info As New ProcessStartInfo("bash", "-c 'exec 2>/dev/null; " & Command & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using P As Process = Process.Start(Info)
            Dim Out As String = P.StandardOutput.ReadToEnd()
            P.WaitForExit(10000)
            Return Out
        End Using
    End Function

    Public Sub StopAll(ByVal Name As String)
        For Each P As Process In Process.GetProcesses().Where(Function(Q) fwWatcher.ProgramNames.ProgramName(Q) = Name)
            Try
                P.Kill()
                P.WaitForExit(5000)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Module

''' <summary>
''' While it lives, answers the message boxes that the code under test shows on this thread: records
''' each text and clicks the first of the given buttons that the box has ("OK" when none is given).
''' </summary>
Friend Class Answers
    Implements IDisposable
    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly Buttons() As String
    Private WithEvents Ticker As New Windows.Forms.Timer With {.Interval = 100}

    Public Sub New(ParamArray Buttons() As String)
        Me.Buttons = If(Buttons.Length = 0, {"OK"}, Buttons)
        Ticker.Start()
    End Sub

    Private Sub Answer() Handles Ticker.Tick
        For Each Box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
            Dim Text As FieldInfo = Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If Text Is Nothing OrElse Not Box.Visible Then Continue For
            Texts.Add(CStr(Text.GetValue(Box)))
            Box.Controls.OfType(Of Windows.Forms.Button).Where(Function(B) Buttons.Contains(B.Text)).
                OrderBy(Function(B) Array.IndexOf(Buttons, B.Text)).First().PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class

''' <summary>
''' While it lives, clicks on the test run's display the buttons of the given names that other
''' programs show: in turn, each once, or the first name again and again when Repeat is set.
''' </summary>
Friend Class Clicker
    Implements IDisposable
    Private ReadOnly Names() As String
    Private ReadOnly Repeat As Boolean
    Private Done As Boolean
    Private ReadOnly Worker As Thread
    Public Clicked As Integer

    Public Sub New(ByVal Repeat As Boolean, ParamArray Names() As String)
        Me.Names = Names
        Me.Repeat = Repeat
        Worker = New Thread(AddressOf Run) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Private Sub Run()
        Do Until Done OrElse (Not Repeat AndAlso Clicked = Names.Length)
            Dim Name As String = Names(If(Repeat, 0, Clicked))
            For Each Line As String In Shell("for w in $(xdotool search --onlyvisible --name .); do echo ""$w $(xdotool getwindowname $w)""; done").Split(ChrW(10))
                If Line.EndsWith(" " & Name) Then
                    Shell("xdotool mousemove --window " & Line.Split(" "c)(0) & " 4 4 click 1")
                    Clicked += 1
                    ' Lets the window that the click closes go before the next name is looked for.
                    Thread.Sleep(1500)
                    Exit For
                End If
            Next
            Thread.Sleep(300)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Done = True
        Worker.Join(5000)
    End Sub
End Class

''' <summary>A folder bind-mounted at /mnt/fwtest, a fixed drive that fwWatcher watches.</summary>
Friend Class WatchedDrive
    Implements IDisposable
    Public Const Root As String = "/mnt/fwtest"
    Private ReadOnly Source As String = Path.Combine(Path.GetTempPath(), "fwtest-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Source)
        Directory.CreateDirectory(Root)
        Shell("umount " & Root & "; mount --bind " & Source & " " & Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Shell("umount " & Root)
        Directory.Delete(Source, True)
    End Sub
End Class

''' <summary>
''' fwWatcher started as the README starts it on a main database that lists one watched folder of a
''' bind-mounted drive, with REG16 21368954, and watching; the message boxes it shows are answered.
''' Setup, when given, runs on the database before the start.
''' </summary>
Friend Class Watching
    Implements IDisposable
    Public ReadOnly Drive As New WatchedDrive()
    Public ReadOnly Folder As String = WatchedDrive.Root & "/data"
    Public ReadOnly Watcher As Process
    Private ReadOnly Boxes As New Clicker(True, "OK")

    Public Sub New(Optional ByVal Setup As Action = Nothing, Optional ByVal MakeDatabase As Boolean = True)
        StopAll("fwWatcher")
        Directory.CreateDirectory(Folder)
        If MakeDatabase Then NewDatabase(MainDB)
        File.Delete(LogDB)
        Exec(MainDB, "INSERT INTO ListInfo VALUES ('" & Folder & "', TRUE, FALSE, FALSE, 0, NULL, 1)")
        If Setup IsNot Nothing Then Setup()
        WriteSreg("REG16=21368954")
        Watcher = StartProgram("fwWatcher.exe")
        Assert.True(WaitFor(Function() Reg("REG26") = "85705432"), "fwWatcher did not start watching")
        ' REG26 comes before the drives are watched: a file changed until it is logged tells when.
        Dim Probe As String = Folder & "/probe"
        Assert.True(WaitFor(Function()
                                File.AppendAllText(Probe, "x")
                                Return LogRows().Any(Function(R) R(1) = Probe)
                            End Function, 30), "fwWatcher logged nothing")
        File.Delete(Probe)
        Assert.True(WaitFor(Function() Logged("D", Probe)))
    End Sub

    Public Function Logged(ByVal Kind As String, ByVal FileName As String) As Boolean
        Return LogRows().Any(Function(R) R(0) = Kind AndAlso R(1) = FileName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll("fwWatcher")
        Boxes.Dispose()
        Drive.Dispose()
    End Sub
End Class
