' Runs one monitor process. main checks registration in the Control table, then polls registry
' values every 3 s to decide whether to start monitoring or end. KansiStart loads targets and the
' mail and launch settings, starts EventMove and puts a watcher on each fixed drive. The watcher
' handlers match events to targets and queue them under SaveMtx; EventMove drains the queues every
' 500 ms, drops near-duplicate Changed events and passes the rest to LogWrite or RLogWrite. Those
' store a log row under DBMtx and may hand main a launch line and send mail, while DBAccess lets
' EndProcess wait for a write.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Module fwWatcher
    Public SendSaveData As String()
    Public SendSaveCnt As Integer
    Public SendSaveCntWk As Integer
    Public SendSaveData2 As String()
    ''' <summary>
    ''' Upper bound of the event arrays. main sets it to 2000, and it grows by MaxSSS whenever
    ''' SendSaveCnt passes it, so the 2001st queued event raises it to 3000.
    ''' </summary>
    Public SendSaveSize As Integer
    Public Const MaxSSS As Integer = 1000
    ''' <summary>
    ''' Parallel arrays. Slot n holds the nth queued event, the time it was queued and the target it
    ''' matched. Slots run from 1 to SendSaveCnt; watcherHDD_Changed fills them and EventMove drains
    ''' them, both under SaveMtx.
    ''' </summary>
    Public SaveE As FileSystemEventArgs()
    Public SaveETime As DateTime()
    Public SaveTarget As ListInfo_STR()
    '
    Public SaveEWk As FileSystemEventArgs()
    ''' <summary>
    ''' The Wk arrays are EventMove's own copies of the queue, so the handlers can keep queuing
    ''' while it filters and writes. Only that thread fills and shrinks them.
    ''' </summary>
    Public SaveETimeWk As DateTime()
    Public SaveTargetWk As ListInfo_STR()
    '
    Public SaveEDummy As FileSystemEventArgs
    ''' <summary>
    ''' main passes these to LogWriteDummy. With Sw False that method reads neither SE nor the
    ''' incoming SETm and overwrites the target fields, so their contents do not matter.
    ''' </summary>
    Public SaveETimeDummy As DateTime
    Public SaveTargetDummy As ListInfo_STR
    '
    Private watcher As FileSystemWatcher()
    ''' <summary>
    ''' The return codes of the Win32 GetDriveType call, in order from 0; only DRIVE_FIXED (3) is
    ''' tested.
    ''' </summary>
    Private Enum DRIVETYPE
        DRIVE_UNKNOWN
        DRIVE_NO_ROOT_DIR
        DRIVE_REMOVABLE
        DRIVE_FIXED
        DRIVE_REMOTE
        DRIVE_CDROM
        DRIVE_RAMDISK
    End Enum
    Public RSendSaveData As String()
    ''' <summary>
    ''' Rename queue, kept like the event queue but holding RenamedEventArgs so the old path is
    ''' kept. RSendSaveSize starts at 0 and main never allocates these arrays, so the first queued
    ''' rename creates them with bound 100.
    ''' </summary>
    Public RSendSaveCnt As Integer
    Public RSendSaveCntWk As Integer
    Public RSendSaveData2 As String()
    Public RSendSaveSize As Integer
    ''' <summary>
    ''' The growth step of the rename queue, as MaxSSS is of the event queue.
    ''' </summary>
    Public Const RMaxSSS As Integer = 100
    Public RSaveE As RenamedEventArgs()
    Public RSaveEWk As RenamedEventArgs()
    Public RSaveETime As DateTime()
    Public RSaveETimeWk As DateTime()
    Public RSaveTarget As ListInfo_STR()
    Public RSaveTargetWk As ListInfo_STR()
    '
    Public BufPage As Integer
    '
    Public Const ThreadFlag As Boolean = True

    ''' <summary>
    ''' Takes a drive root such as "C:\", as returned by Directory.GetLogicalDrives, and returns one
    ''' of the DRIVETYPE codes.
    ''' </summary>
    <DllImport("KERNEL32.DLL", EntryPoint:="GetDriveType", CharSet:=CharSet.Auto)> _
    Private Function GetDriveType(<MarshalAs(UnmanagedType.LPTStr)> ByVal nDrive As String) As Integer
    End Function


    ''' <summary>
    ''' Startup and supervisor loop. It ends at once when another instance is running, when the main
    ''' database is missing or when the trial has expired. Otherwise it starts the hourly
    ''' registration thread if the program is unregistered, then polls every 3 s. Each pass reads
    ''' the REG26, REG27 and REG15 values, and usually REG16, under the program's registry key. From
    ''' them it decides whether to record a work-area event, end, or start monitoring, and it then
    ''' runs the configured program for any parameter line left by LogWrite or RLogWrite. The method
    ''' never returns; every exit goes through End.
    ''' </summary>
    <STAThread()> _
    Public Sub main()
        Dim Pd1() As Process
        Dim Total As Integer
        Dim rst As Integer

        ' The processes running this program include this one, so UBound is 0 when it runs alone.
        ' With one other instance there are two entries and UBound is 1.
        Pd1 = Array.FindAll(Process.GetProcesses(), Function(P) ProgramName(P) = Process.GetCurrentProcess.ProcessName)
        Total = UBound(Pd1)
        If Total <> 0 Then
            End
        End If

        ' DBPath is a folder under the all-users application data folder. The main database, the
        ' log database fwLogData.fw and their .lck and .ldb files all live there, and the watcher
        ' handlers recognise them by these names.
        ApPath = System.Windows.Forms.Application.StartupPath
        DBPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\FalsificationWatcher"
        DBFullPath = DBPath & "\fwDatabase.fw"
        DBName = "fwDatabase"
        LogfileName = "fwLogData"
        '
        RegFlag = False
        ' RegFlag, ExpireFlag and EndReqFlag are shared with RegWatchThread, which changes them
        ' under FlagMtx. The expiry and REG27/REG15 steps of the loop below also change them under
        ' FlagMtx.
        ExpireFlag = False
        EndReqFlag = False
        ' InitKansi is True only during the first pass of the loop. On that pass an absent REG26
        ' is normal, and monitoring may start.
        Dim InitKansi As Boolean = True
        '
        ParamReady = False
        ' KansiStart sets SelfWatchFlag when it adds the database file itself as a watch target.
        SelfWatchFlag = False
        '
        SendSaveCnt = 0
        ' The event arrays start with bound 2000 and are used from slot 1. The rename arrays are
        ' not allocated here.
        ReDim SaveE(2000)
        ReDim SaveETime(2000)
        ReDim SaveTarget(2000)
        SendSaveSize = 2000
        ' DBAccess marks a log write in progress, and DBAccessAllow permits new ones. EndProcess
        ' clears DBAccessAllow and then waits for DBAccess to fall.
        DBAccess = False
        DBAccessAllow = True
        ' KansiStart sets Kansizumi once a target is being watched; the work-area branch below
        ' reads it.
        Kansizumi = False
        '
        If System.IO.File.Exists(DBFullPath) = False Then
            End
        End If
        '
        rst = RegCheck()
        ' RegCheck gives -1 when the trial is over and the program is not registered, 0 while the
        ' trial runs, and 1 when the registration is valid.
        Select Case rst
            Case -1 'Expire
                ExpireFlag = True
            Case 0 '必要なし
                '
            Case 1 'Regist
                RegFlag = True
        End Select
        '
        If ExpireFlag = True Then
            End
        End If
        If RegFlag = False Then
            ' 登録されていないので、スレッドを起動して、条件の変化を調べる
            Dim RegWatchThr As Thread = New Thread(AddressOf RegWatchThread)
            ' The thread sets ExpireFlag or RegFlag under FlagMtx. The loop below turns a later
            ' expiry into an end request.
            RegWatchThr.IsBackground = True
            RegWatchThr.Start()
        End If
        '
        Do While (True)
            '
            If RegFlag = False AndAlso ExpireFlag = True Then
                ' An expiry that RegWatchThread reports after startup sets the end request here.
                ' The steps below read it, and only the work-area branch, when Kansizumi is set,
                ' clears it again.
                FlagMtx.WaitOne()
                EndReqFlag = True
                FlagMtx.ReleaseMutex()
            End If
            '
            Dim EndReg As String = ""
            Dim CancelReg As String = ""
            Dim StatusReg As String = ""
            '
            rst = DestroyCheck(StatusReg, EndReg, CancelReg)
            ' StatusReg receives the REG26 value; EndReg and CancelReg receive REG27 and REG15.
            If rst = 1 Then
                ' 終了コマンドあり
                '
            Else
                ' Nothing is done here when rst is 1. rst 0 means REG26 is absent, which is the
                ' normal start on the first pass. On any later pass with rst 0, or with rst -1 (an
                ' unexpected REG26, REG27 or REG15 value), the branch below records a work-area
                ' event and removes REG15, REG27 and REG16.
                If rst = 0 And InitKansi = True Then
                    ' 初めてのケースで、
                    ' なにもしないで、とびこし
                    '
                Else
                    '
                    ' 終了確認
                    EndReqFlag = True
                    ' DBMtx is held across the file check and the write. LogWriteDummy takes it
                    ' again, which a Mutex allows for the thread that already owns it, and
                    ' releases it once, so this hold ends at the release below.
                    DBMtx.WaitOne()
                    '
                    Dim LogLck As String
                    '
                    LogLck = DBPath & "\" & LogfileName & ".fw"
                    ' When the log database is missing it is created. When it exists but cannot be
                    ' opened it is deleted and created again, so the write below always has a file
                    ' that opens.
                    If System.IO.File.Exists(LogLck) = False Then
                        LogFileMake(LogLck)
                    End If
                    ' The open here is only a test, and the connection is closed again at once. A
                    ' failed close ends the process while DBMtx is still held.
                    If DBFunctionFw.DBOpen(cn3, LogfileName, DBPath, "590") = False Then
                        File.Delete(LogLck)
                        LogFileMake(LogLck)
                    Else
                        If DBFunctionFw.DBClose(cn3, "591") = False Then
                            End
                        End If
                    End If
                    DBAccessMtx.WaitOne()
                    DBAccess = True
                    DBAccessMtx.ReleaseMutex()
                    ' With Sw False, LogWriteDummy stores a Kind "Y" work-area record. It also
                    ' runs the program and sends mail when those are set up.
                    LogWriteDummy(SaveEDummy, SaveETimeDummy, SaveTargetDummy, False)
                    DBAccessMtx.WaitOne()
                    DBAccess = False
                    DBAccessMtx.ReleaseMutex()
                    '
                    DBMtx.ReleaseMutex()
                    '
                    '
                    DeleteReg("Software\FalsificationWatcher", "REG15")
                    ' With these values gone, the next DestroyCheck sees REG27 and REG15 as
                    ' absent, so only REG26 decides its result.
                    DeleteReg("Software\FalsificationWatcher", "REG27")
                    DeleteReg("Software\FalsificationWatcher", "REG16")
                    '
                    If Kansizumi = True Then
                        ' Once monitoring has started, the end request set above is withdrawn and
                        ' REG26 and REG16 are rewritten. StatusReg is updated too, so the status
                        ' test below sees the new REG26 value in this same pass.
                        EndReqFlag = False
                        SetReg("Software\FalsificationWatcher", "REG26", "85705432")
                        StatusReg = "85705432"
                        SetReg("Software\FalsificationWatcher", "REG16", "21368954")
                    End If
                End If
            End If
            '
            If EndReqFlag = False Then
                ' A REG27 request value is acknowledged by switching REG27 to its second accepted
                ' value before ending, and REG15 is handled the same way. Both checks are skipped
                ' once an end has already been requested.
                If EndReg = "12546780" Then
                    FlagMtx.WaitOne()
                    SetReg("Software\FalsificationWatcher", "REG27", "42368046")
                    EndReqFlag = True
                    FlagMtx.ReleaseMutex()
                End If
                If CancelReg = "25823764" Then
                    FlagMtx.WaitOne()
                    SetReg("Software\FalsificationWatcher", "REG15", "86912412")
                    EndReqFlag = True
                    FlagMtx.ReleaseMutex()
                End If
            End If
            ' EndProcess does not return, so the status handling below runs only when no end was
            ' requested.
            If EndReqFlag = True Then
                EndProcess()
            End If
            '
            CurrentStatus = StatusReg
            ' When the work-area branch has deleted REG16 and not restored it, a status other than
            ' "85705432" reaches the else branch and ends the process. With status "85705432",
            ' monitoring starts only on the first pass. KansiStart writes "85705432" to REG26 once
            ' it starts, so later passes take this first branch.
            If CurrentStatus = "85705432" Then
                ' 初めてのケースのときもここを通る
                If GetReg("Software\FalsificationWatcher", "REG16") = "16542868" Then
                    SetReg("Software\FalsificationWatcher", "REG26", "14270257")
                    EndProcess()
                Else
                    ' Later passes with this status start nothing.
                    If InitKansi = True Then
                        KansiStart()
                    End If
                End If
            Else
                If GetReg("Software\FalsificationWatcher", "REG16") = "21368954" Then
                    ' This branch runs on every pass in which the status is different and REG16
                    ' holds "21368954", so KansiStart can run here after startup too.
                    KansiStart()
                Else
                    ' Any other status, with REG16 not holding "21368954", ends the process.
                    EndProcess()
                End If
            End If
            '
            '
            '   相手側からのパラメーターを実行
            Dim LoopSw As Boolean
            Dim ParamExe As Boolean
            Dim PrA As String
            '
            LoopSw = False
            ' Takes the parameter lines left by LogWrite and RLogWrite. Each line taken clears
            ' ParamReady, which releases the writer waiting for it, and the loop repeats while a
            ' line was taken, so a writer that sets the next line quickly is served in the same
            ' pass.
            Do
                ' When P_Exe is False, no parameter lines are handled here, and LogWrite and
                ' RLogWrite do not set any, since they check P_Exe too.
                If P_Exe = True Then
                    P_ExeMtx.WaitOne()
                    If ParamReady = True Then
                        ParamExe = True
                        PrA = Param
                        ParamReady = False
                        LoopSw = True
                    Else
                        PrA = ""
                        ParamExe = False
                        LoopSw = False
                    End If
                    P_ExeMtx.ReleaseMutex()
                    '
                    If ParamExe = True Then
                        ' The program starts outside P_ExeMtx so a slow start does not hold up the
                        ' writers. A failure to start is ignored.
                        Try
                            Process.Start(P_Path, PrA)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Loop While LoopSw = True
            '
            InitKansi = False

            ' This 3 s pause sets how often the registry values are polled, and about how long a
            ' writer can wait for its parameter line to be taken.
            Thread.Sleep(3000)
        Loop
    End Sub
    ''' <summary>
    ''' Stops new log writes by clearing DBAccessAllow, then checks every 100 ms, under DBAccessMtx,
    ''' whether a write is still marked in progress. Once none is, it sets REG26 to "14270257" and
    ''' ends the process while still holding the mutex, so no write can begin in between. It never
    ''' returns.
    ''' </summary>
    Private Sub EndProcess()
        DBAccessAllow = False
        Do While (True)
            DBAccessMtx.WaitOne()
            If DBAccess = False Then
                SetReg("Software\FalsificationWatcher", "REG26", "14270257")
                End
            End If
            DBAccessMtx.ReleaseMutex()
            Thread.Sleep(100)
        Loop
    End Sub
    ''' <summary>
    ''' Copies REG26 into RStat and REG27 and REG15 into EndReg and CancelReg. It returns 1 when
    ''' REG26 holds one of its two listed values, 0 when REG26 is empty, and -1 otherwise. A REG27
    ''' or REG15 that is non-empty and not one of its two accepted values forces -1 whatever REG26
    ''' holds; for example, REG26 "85705432" with an unrecognised REG27 gives -1.
    ''' </summary>
    Private Function DestroyCheck(ByRef RStat As String, ByRef EndReg As String, ByRef CancelReg As String) As Integer
        Dim ret As Integer
        ' This local CurrentStatus is separate from the CurrentStatus that main assigns.
        Dim CurrentStatus As String

        ret = -1
        CurrentStatus = GetReg("Software\FalsificationWatcher", "REG26")
        If CurrentStatus = "" Then
            ' RegNothing...
            ret = 0
        Else
            If CurrentStatus = "85705432" Or CurrentStatus = "14270257" Then
                ' End Request
                ret = 1
            End If
        End If
        RStat = CurrentStatus
        '
        EndReg = GetReg("Software\FalsificationWatcher", "REG27")
        If EndReg <> "12546780" And EndReg <> "42368046" And EndReg <> "" Then
            ret = -1
        End If
        CancelReg = GetReg("Software\FalsificationWatcher", "REG15")
        If CancelReg <> "25823764" And CancelReg <> "86912412" And CancelReg <> "" Then
            ret = -1
        End If
        '
        DestroyCheck = ret
    End Function
    ''' <summary>
    ''' Starts monitoring from the main database while holding DBMtx. Each ListInfo row is loaded
    ''' into ListInfo(1..rc). At the first enabled row whose file (Kind True) or folder (Kind False)
    ''' exists, it loads the mail and launch settings, starts EventMove and writes the started value
    ''' to REG26. If such a row exists, the database file is added as a target unless an enabled
    ''' target already covers it, and a watcher is put on every fixed drive. With no such row, the
    ''' process ends.
    ''' </summary>
    Private Sub KansiStart()
        Dim rc As Integer
        Dim related As Boolean
        Dim Fn As Integer
        Dim ThObj As Thread
        Dim rc2 As Integer
        Dim Fn2 As Integer
        Dim rc3 As Integer
        Dim Fn3 As Integer

        DBMtx.WaitOne()
        related = False
        ' Any database failure in this method ends the process while DBMtx is still held.
        If DBFunctionFw.DBOpen(cn2, DBName, DBPath, "200") = False Then
            End
        End If
        If DBFunctionFw.RecordCountGet(cn2, cmd22, dr22, DBName, "ListInfo", "", rc, "201") = False Then
            End
        End If
        ' An empty ListInfo table skips loading and watching, and the process then ends below
        ' because no target is related.
        If rc > 0 Then
            Fn = 0
            ' Slots 1 to rc are used. ListInfoCnt tells the watcher handlers how many slots to
            ' scan.
            ReDim ListInfo(rc)
            ListInfoCnt = rc

            For Ai = 1 To rc
                ' Fn starts at 0, so the first call runs SELECT * into dr22 and later calls
                ' advance it. The column numbers below assume TargetPath is first and Tno is
                ' seventh.
                If DBFunctionFw.RecordGet(cn2, cmd22, dr22, DBName, "ListInfo", "", Fn, "202") = False Then
                    End
                End If
                ' Columns 3 to 5 are not read; YB, YI and YS are reset instead.
                ListInfo(Ai).TargetPath = dr22.GetString(0)
                ListInfo(Ai).Status = dr22.GetBoolean(1)
                ListInfo(Ai).Kind = dr22.GetBoolean(2)
                ListInfo(Ai).YB = False
                ListInfo(Ai).YI = 0
                ListInfo(Ai).YS = ""
                ListInfo(Ai).Tno = dr22.GetInt32(6)

                ' A target counts only when it exists right now: Kind True needs a file at the
                ' path, Kind False a folder. Missing and disabled targets still stay in ListInfo,
                ' and the watcher handlers compare events with them too.
                Dim chkKind As Boolean = False
                If ListInfo(Ai).Kind = True Then
                    If File.Exists(ListInfo(Ai).TargetPath) = True Then
                        chkKind = True
                    End If
                Else
                    If Directory.Exists(ListInfo(Ai).TargetPath) = True Then
                        chkKind = True
                    End If
                End If

                If chkKind = True Then
                    If ListInfo(Ai).Status = True Then

                        ThreadMtx.WaitOne()
                        ' ListInfoWk is a shared scratch record guarded by ThreadMtx; here it is
                        ' only assigned.
                        ListInfoWk = ListInfo(Ai)
                        ThreadMtx.ReleaseMutex()
                        ' Only the first related target loads the settings and starts EventMove,
                        ' so one run of this method starts one EventMove thread.
                        If related = False Then
                            ' MailInfo is reset first, so an empty MailInfo table leaves mail off
                            ' and every address empty.
                            MailInfo.SMTP = ""
                            MailInfo.SenderAddr = ""
                            MailInfo.SenderName = ""
                            MailInfo.Receiver1 = ""
                            MailInfo.Receiver2 = ""
                            MailInfo.Receiver3 = ""
                            MailInfo.Receiver4 = ""
                            MailInfo.Receiver5 = ""
                            MailInfo.MailSend = False
                            '
                            '   メール情報を読込む
                            '
                            If DBFunctionFw.RecordCountGet(cn2, cmd2, dr2, DBName, "MailInfo", "", rc2, "211") = False Then
                                End
                            End If
                            If rc2 > 0 Then
                                Fn2 = 0
                                ' Only the first MailInfo row is read, through cmd2 and dr2, so
                                ' the ListInfo reader in dr22 keeps its position. Columns 0 to 7
                                ' are nullable text (server, sender address and name, and five
                                ' receivers), and column 8 is the send switch.
                                If DBFunctionFw.RecordGet(cn2, cmd2, dr2, DBName, "MailInfo", "", Fn2, "212") = False Then
                                    End
                                End If
                                ' A NULL text column becomes "", so the later tests only need to
                                ' compare with "".
                                If dr2.IsDBNull(0) = False Then
                                    MailInfo.SMTP = dr2.GetString(0)
                                Else
                                    MailInfo.SMTP = ""
                                End If
                                If dr2.IsDBNull(1) = False Then
                                    MailInfo.SenderAddr = dr2.GetString(1)
                                Else
                                    MailInfo.SenderAddr = ""
                                End If
                                If dr2.IsDBNull(2) = False Then
                                    MailInfo.SenderName = dr2.GetString(2)
                                Else
                                    MailInfo.SenderName = ""
                                End If
                                If dr2.IsDBNull(3) = False Then
                                    MailInfo.Receiver1 = dr2.GetString(3)
                                Else
                                    MailInfo.Receiver1 = ""
                                End If
                                If dr2.IsDBNull(4) = False Then
                                    MailInfo.Receiver2 = dr2.GetString(4)
                                Else
                                    MailInfo.Receiver2 = ""
                                End If
                                If dr2.IsDBNull(5) = False Then
                                    MailInfo.Receiver3 = dr2.GetString(5)
                                Else
                                    MailInfo.Receiver3 = ""
                                End If
                                If dr2.IsDBNull(6) = False Then
                                    MailInfo.Receiver4 = dr2.GetString(6)
                                Else
                                    MailInfo.Receiver4 = ""
                                End If
                                If dr2.IsDBNull(7) = False Then
                                    MailInfo.Receiver5 = dr2.GetString(7)
                                Else
                                    MailInfo.Receiver5 = ""
                                End If
                                MailInfo.MailSend = dr2.GetBoolean(8)
                            End If
                            '
                            '   プログラム名を取得
                            '
                            P_Path = ""
                            ' P_Exe stays False when Program_Info is empty. No program is launched
                            ' then, and the writers skip the hand-off of parameter lines.
                            P_Exe = False
                            If DBFunctionFw.RecordCountGet(cn2, cmd2, dr2, DBName, "Program_Info", "", rc3, "221") = False Then
                                End
                            End If
                            If rc3 > 0 Then
                                Fn3 = 0
                                ' Only the first Program_Info row is read. Column 0 is the program
                                ' path, and column 1 says whether the program is run for each log
                                ' record.
                                If DBFunctionFw.RecordGet(cn2, cmd2, dr2, DBName, "Program_Info", "", Fn3, "222") = False Then
                                    End
                                End If
                                If dr2.IsDBNull(0) = False Then
                                    P_Path = dr2.GetString(0)
                                Else
                                    P_Path = ""
                                End If
                                P_Exe = dr2.GetBoolean(1)
                            End If
                            '
                            ThObj = New Thread(AddressOf EventMove)
                            ' EventMove starts only after MailInfo, P_Path and P_Exe are set,
                            ' because LogWrite reads them for each record.
                            ThObj.IsBackground = True
                            ThObj.Start()
                            ' REG26 gets the started value that main's status test and
                            ' DestroyCheck look for.
                            SetReg("Software\FalsificationWatcher", "REG26", "85705432")

                        End If
                        related = True
                        ' Kansizumi tells main's work-area branch that monitoring is running, so
                        ' that branch withdraws its end request.
                        Kansizumi = True
                    End If
                End If
            Next Ai
            If related = True Then
                Dim SelfW As Boolean
                SelfW = False
                ' The test is a substring test: an enabled target "C:\ProgramData" is contained in
                ' the database path, so no self entry is added for it. When no enabled target
                ' matches, the database file is appended as an enabled file target and
                ' SelfWatchFlag is set.
                For Ai = 1 To rc
                    If ListInfo(Ai).Status = True Then
                        If DBFullPath.Contains(ListInfo(Ai).TargetPath) = True Then
                            SelfW = True
                            Exit For
                        End If
                    End If
                Next Ai
                If SelfW = False Then
                    ' The self entry is built in ListInfoWk under ThreadMtx and stored in a new
                    ' last ListInfo slot.
                    With ListInfoWk
                        ThreadMtx.WaitOne()
                        .TargetPath = DBFullPath
                        .Status = True
                        .Kind = True
                        ListInfoCnt = ListInfoCnt + 1
                        ' ListInfoCnt is raised before the resize, so the new last slot exists
                        ' when it is filled. Both steps happen under ThreadMtx.
                        ReDim Preserve ListInfo(ListInfoCnt)
                        ListInfo(ListInfoCnt) = ListInfoWk
                        ThreadMtx.ReleaseMutex()
                    End With
                    ' Records that this method added the database file as a target.
                    SelfWatchFlag = True
                End If

                ' ハードディスクの監視
                DriveCnt = 0
                ' Each fixed drive root is stored in DL(1..DriveCnt). watcher is re-dimensioned to
                ' the current count on each find, before any watcher has been created.
                For Each DrvName As String In Directory.GetLogicalDrives()
                    Drive = DrvName
                    ' Only fixed disks are watched; removable, network, optical and RAM drives are
                    ' skipped.
                    If GetDriveType(Drive) = DRIVETYPE.DRIVE_FIXED Then
                        ' 固定ディスク
                        DriveCnt = DriveCnt + 1
                        If DriveCnt = 1 Then
                            ReDim DL(DriveCnt)
                        Else
                            ReDim Preserve DL(DriveCnt)
                        End If
                        DL(DriveCnt) = Drive
                        ReDim watcher(DriveCnt)
                    End If
                Next DrvName
                '
                If DriveCnt > 0 Then
                    For j As Integer = 1 To DriveCnt
                        ThreadMtx.WaitOne()
                        ' ListInfoWk and ParamGet are set under ThreadMtx before each watcher is
                        ' created.
                        ListInfoWk.TargetPath = DL(j)
                        ListInfoWk.Status = True
                        ListInfoWk.Kind = False
                        ParamGet = False
                        ThreadMtx.ReleaseMutex()
                        ' WatchHddThread runs synchronously on this thread and only sets up the
                        ' watcher. Its events later arrive on thread-pool threads.
                        WatchHddThread(j)
                    Next j
                End If
            End If
        End If
        If DBFunctionFw.DBClose(cn2, "203") = False Then
            End
        End If
        ' With no enabled, existing target, the process ends here; the database was closed just
        ' above.
        If related = False Then
            'When the first time.
            End
        End If

        DBMtx.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Creates the watcher for drive DL(TBNo) over its whole tree, for file-name, folder-name and
    ''' last-write changes, and the empty Filter matches every name. Changed, Created and Deleted
    ''' share watcherHDD_Changed, while renames go to watcher_Renamed so that the old path is kept.
    ''' InternalBufferSize is 1024 × BufPage bytes, and FileSystemWatcher raises any smaller value
    ''' to its 4096-byte minimum. Any exception during setup leaves that drive unwatched, with no
    ''' report.
    ''' </summary>
    Private Sub WatchHddThread(ByVal TBNo As Integer)

        Try
            watcher(TBNo) = New FileSystemWatcher()
            watcher(TBNo).IncludeSubdirectories = True
            watcher(TBNo).InternalBufferSize = 1024 * BufPage
            watcher(TBNo).Path = DL(TBNo)
            watcher(TBNo).NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite
            watcher(TBNo).Filter = ""
            ' Add event handlers.
            AddHandler watcher(TBNo).Changed, New FileSystemEventHandler(AddressOf watcherHDD_Changed)
            AddHandler watcher(TBNo).Created, New FileSystemEventHandler(AddressOf watcherHDD_Changed)
            AddHandler watcher(TBNo).Deleted, New FileSystemEventHandler(AddressOf watcherHDD_Changed)
            AddHandler watcher(TBNo).Renamed, New RenamedEventHandler(AddressOf watcher_Renamed)
            ' Begin watching.
            watcher(TBNo).EnableRaisingEvents = True
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Handles each Changed, Created or Deleted event on a watcher thread. It skips the program's
    ''' own working files, looks for the first ListInfo entry whose path relation fits the change
    ''' type, and if one fits, queues the event under SaveMtx with the current time and that entry.
    ''' </summary>
    Private Sub watcherHDD_Changed(ByVal [source] As Object, ByVal e As System.IO.FileSystemEventArgs)
        System.Windows.Forms.Application.DoEvents()
        Dim FP As String = e.FullPath
        Dim bfp As String = ""
        '
        Dim Fl As Boolean
        Dim Fn As Integer
        Dim lockFile As String
        Dim lockFileB As String

        ' lockFile here is the log database itself (.fw), and lockFileB is the .lck file that
        ' DBLock uses for it.
        lockFile = DBPath & "\" & LogfileName & ".fw"
        lockFileB = DBPath & "\" & LogfileName & ".lck"
        ' The log database and its .lck file change on every log write, so those Changed events
        ' are skipped, and the .lck is also created by DBLock's append open. Jet's .ldb lock files
        ' for both databases are skipped for any change.
        If e.ChangeType = IO.WatcherChangeTypes.Changed Then
            If FP = lockFile Then
                Exit Sub
            End If
            If FP = lockFileB Then
                Exit Sub
            End If
        End If
        If e.ChangeType = IO.WatcherChangeTypes.Created Then
            If FP = lockFileB Then
                Exit Sub
            End If
        End If
        If FP = DBPath & "\" & LogfileName & ".ldb" Then
            Exit Sub
        End If
        If FP = DBPath & "\" & DBName & ".ldb" Then
            Exit Sub
        End If
        '
        Dim sreg As String
        ' The .sreg file under the all-users data folder is skipped for any change, like the
        ' database files.
        sreg = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Software\FalsificationWatcher.sreg"
        If FP = sreg Then
            Exit Sub
        End If
        If e.ChangeType = IO.WatcherChangeTypes.Renamed Then
            If bfp = sreg Then
                Exit Sub
            End If
        End If

        Fl = False
        '
        If ListInfoCnt > 0 Then
            ' The first match wins and sets Fn. Created events match only folder targets whose
            ' path is contained in the event path, so a new file inside a watched folder is
            ' logged, but re-creating a file target is not. Contains is a substring test, so
            ' target "C:\a" also matches "C:\ab\x".
            For Ai = 1 To ListInfoCnt
                Select Case e.ChangeType
                    Case IO.WatcherChangeTypes.Created
                        If ListInfo(Ai).Kind = True Then
                            ' ファイル単位
                        Else
                            ' ディレクトリ単位
                            If FP.Contains(ListInfo(Ai).TargetPath) = True Then
                                Fl = True
                            End If
                        End If
                    ' A file target needs the exact path. A folder target ignores Changed events
                    ' on folders themselves and matches any other path that contains it.
                    Case IO.WatcherChangeTypes.Changed
                        If ListInfo(Ai).Kind = True Then
                            ' ファイル単位
                            If FP = ListInfo(Ai).TargetPath Then
                                Fl = True
                            End If
                        Else
                            ' ディレクトリ単位
                            If Directory.Exists(FP) = False Then
                                If FP.Contains(ListInfo(Ai).TargetPath) = True Then
                                    Fl = True
                                End If
                            End If
                        End If
                    ' Deletes match in both directions. Removing "C:\a" matches a file target
                    ' "C:\a\b.txt", because the target path contains the deleted path.
                    Case IO.WatcherChangeTypes.Deleted
                        If ListInfo(Ai).Kind = True Then
                            ' ファイル単位
                            If FP = ListInfo(Ai).TargetPath Then
                                Fl = True
                            End If
                            If ListInfo(Ai).TargetPath.Contains(FP) = True Then
                                Fl = True
                            End If
                        Else
                            ' ディレクトリ単位
                            If FP.Contains(ListInfo(Ai).TargetPath) = True Then
                                Fl = True
                            End If
                            If ListInfo(Ai).TargetPath.Contains(FP) = True Then
                                Fl = True
                            End If
                        End If
                End Select
                If Fl = True Then
                    Fn = Ai
                    Exit For
                End If
            Next Ai
        End If

        ' The count is raised first, and the arrays grow by MaxSSS when it passes SendSaveSize, so
        ' slot SendSaveCnt always exists before it is written.
        If Fl = True Then
            SaveMtx.WaitOne()
            SendSaveCnt = SendSaveCnt + 1
            If SendSaveCnt > SendSaveSize Then
                SendSaveSize = SendSaveSize + MaxSSS
                ReDim Preserve SaveE(SendSaveSize)
                ReDim Preserve SaveETime(SendSaveSize)
                ReDim Preserve SaveTarget(SendSaveSize)
            End If
            SaveE(SendSaveCnt) = e
            SaveETime(SendSaveCnt) = Now
            ' The matched entry is stored with the event, so the log row names the target that
            ' caused the match.
            SaveTarget(SendSaveCnt) = ListInfo(Fn)
            SaveMtx.ReleaseMutex()
        End If

    End Sub
    ''' <summary>
    ''' Handles renames in the same way, but matches on the old path only. A file target matches
    ''' when the old path equals it or is contained in it; a folder target matches when the old path
    ''' contains it or is contained in it. Matches go to the rename queue, which grows by RMaxSSS,
    ''' under the same SaveMtx as the event queue.
    ''' </summary>
    Private Sub watcher_Renamed(ByVal [source] As Object, ByVal e As RenamedEventArgs)
        System.Windows.Forms.Application.DoEvents()
        Dim FP As String = e.FullPath
        Dim bfp As String = e.OldFullPath
        '
        If FP = DBPath & "\" & LogfileName & ".ldb" Then
            Exit Sub
        End If
        If FP = DBPath & "\" & DBName & ".ldb" Then
            Exit Sub
        End If
        '
        Dim Fl As Boolean
        Dim Fn As Integer
        '
        Dim sreg As String
        sreg = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Software\FalsificationWatcher.sreg"
        ' Both the new and the old path are compared with the .sreg file, so renaming it in either
        ' direction is not logged.
        If FP = sreg Then
            Exit Sub
        End If
        If e.ChangeType = IO.WatcherChangeTypes.Renamed Then
            If bfp = sreg Then
                Exit Sub
            End If
        End If
        '
        Fl = False
        '
        If ListInfoCnt > 0 Then
            For Ai = 1 To ListInfoCnt
                If ListInfo(Ai).Kind = True Then
                    ' ファイル単位
                    If bfp = ListInfo(Ai).TargetPath Then
                        Fl = True
                    End If
                    If ListInfo(Ai).TargetPath.Contains(bfp) = True Then
                        Fl = True
                    End If
                Else
                    ' ディレクトリ単位
                    If bfp.Contains(ListInfo(Ai).TargetPath) = True Then
                        Fl = True
                    End If
                    If ListInfo(Ai).TargetPath.Contains(bfp) = True Then
                        Fl = True
                    End If
                End If
                '
                If Fl = True Then
                    Fn = Ai
                    Exit For
                End If
            Next Ai
        End If
        '
        If Fl = True Then
            SaveMtx.WaitOne()
            RSendSaveCnt = RSendSaveCnt + 1
            If RSendSaveCnt > RSendSaveSize Then
                RSendSaveSize = RSendSaveSize + RMaxSSS
                ReDim Preserve RSaveE(RSendSaveSize)
                ReDim Preserve RSaveETime(RSendSaveSize)
                ReDim Preserve RSaveTarget(RSendSaveSize)
            End If
            RSaveE(RSendSaveCnt) = e
            RSaveETime(RSendSaveCnt) = Now
            RSaveTarget(RSendSaveCnt) = ListInfo(Fn)
            SaveMtx.ReleaseMutex()
        End If
    End Sub
    ''' <summary>
    ''' Runs RegCheck again once an hour while the program is unregistered. A result of -1 or 1 sets
    ''' ExpireFlag or RegFlag under FlagMtx and ends the thread, so each is reported once; a result
    ''' of 0 keeps the thread polling. main reads these flags on its next 3 s pass.
    ''' </summary>
    Private Sub RegWatchThread()
        Dim rst As Integer
        Dim EndReq As Boolean
        Dim InterVal As Integer

        EndReq = False
        ' 3,600,000 ms is one hour.
        InterVal = 3600000 'Interval

        Do While (True)
            FlagMtx.WaitOne()
            ' RegCheck runs inside FlagMtx and takes DBMtx itself, so main never sees the flags
            ' half-way through an update.
            rst = RegCheck()
            Select Case rst
                Case -1 'Expire
                    ExpireFlag = True
                    EndReq = True
                Case 0 '必要なし
                Case 1 'Regist
                    RegFlag = True
                    EndReq = True
            End Select
            FlagMtx.ReleaseMutex()
            If EndReq = True Then
                Exit Do
            End If
            Thread.Sleep(InterVal)
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
    ''' <summary>
    ''' Reads the first Control row while holding DBMtx. When the table is empty it inserts a trial
    ''' row dated now, and any database failure ends the process. It returns 1 when RegFlag is set
    ''' and PWDCheck accepts the stored name and password; otherwise 0 while today is no later than
    ''' the first access date plus 30 days and ExpireFlag is clear; otherwise -1.
    ''' </summary>
    Private Function RegCheck() As Integer
        Dim rc As Integer
        DBMtx.WaitOne()
        Dim rst As Integer
        Dim colName As String
        Dim ColVal As String
        '
        rst = -1
        If DBFunctionFw.DBOpen(cn1, DBName, DBPath, "991") = False Then
            End
        End If
        ' Only the first Control row is used, and an empty table means a first run.
        If DBFunctionFw.RecordCountGet(cn1, cmd1, dr1, DBName, "Control", "", rc, "992") = False Then
            End
        End If
        If rc <= 0 Then
            ControlTbl.FirstAccessDate = Now
            ControlTbl.RegFlag = False
            ControlTbl.UName = ""
            ControlTbl.PWD = ""
            '
            colName = "FirstAccessDate, RegFlag, UName, PWD, ExpireFlag"
            ' These are SQL literals in colName's order: the date is quoted, UName and PWD are
            ' NULL, and both flags are FALSE.
            ColVal = "'" & Format(ControlTbl.FirstAccessDate, "") & "', "
            ColVal = ColVal & "FALSE, NULL, NULL, FALSE"
            '
            If DBFunctionFw.RecordInsert(cn1, cmd1, dr1, DBName, "Control", colName, ColVal, "993") = False Then
                End
            End If
        Else
            rc = 0
            If DBFunctionFw.RecordGet(cn1, cmd1, dr1, DBName, "Control", "", rc, "994") = False Then
                End
            End If
            ' Columns are read by position: 0 FirstAccessDate, 1 RegFlag, 2 UName, 3 PWD, 4
            ' ExpireFlag. A NULL name or password becomes "".
            ControlTbl.FirstAccessDate = dr1.GetDateTime(0)
            ControlTbl.RegFlag = dr1.GetBoolean(1)
            If dr1.IsDBNull(2) = False Then
                ControlTbl.UName = dr1.GetString(2)
            Else
                ControlTbl.UName = ""
            End If
            If dr1.IsDBNull(3) = False Then
                ControlTbl.PWD = dr1.GetString(3)
            Else
                ControlTbl.PWD = ""
            End If
            ControlTbl.ExpireFlag = dr1.GetBoolean(4)
        End If
        If DBFunctionFw.DBClose(cn1, "995") = False Then
            End
        End If

        ' Registration takes precedence over the trial rules, so a valid registration gives 1 even
        ' after 30 days.
        If ControlTbl.RegFlag = True And PWDCheck(ControlTbl.UName, ControlTbl.PWD) = True Then
            rst = 1
        End If
        If rst = -1 Then
            Dim dtm As DateTime
            '
            dtm = ControlTbl.FirstAccessDate.AddDays(30)
            ' The test compares dates only. A first access at any hour of day D gives 0 through
            ' all of day D+30 and -1 from day D+31, unless ExpireFlag is already set.
            If ((dtm.Date >= Now.Date) = True) And ControlTbl.ExpireFlag = False Then
                rst = 0
            End If
        End If

        DBMtx.ReleaseMutex()
        RegCheck = rst
    End Function
    ''' <summary>
    ''' True only when both values equal the fixed pair compared here.
    ''' </summary>
    Public Function PWDCheck(ByVal Uname As String, ByVal PWD As String) As Boolean
        Dim retC As Boolean

        retC = False
        If Uname = "Proper User" And PWD = "YOUR_REGISTRATION_PASSWORD" Then
            retC = True
        End If

        PWDCheck = retC
    End Function
    ''' <summary>
    ''' Creates a new Jet database at LogF with one AccessInfo table. Its 16 columns are in the same
    ''' order as the writers' column lists, and the text columns and OperationDate accept NULL, so
    ''' empty names can be stored as NULL. Callers create the file only after finding it missing or
    ''' deleting it. AccessRightChange is then applied to the new file.
    ''' </summary>
    Private Sub LogFileMake(ByVal LogF As String)
        Dim AdoxC As ADOX.Catalog = New ADOX.Catalog()
        Dim AdoxT As ADOX.Table

        AdoxT = New ADOX.Table()
        AdoxC.Create("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';Data Source=" & LogF)
        '   テーブルの作成
        With AdoxT
            ' Kind holds a single letter (C, M, D, R or Y from the writers) in a column of width
            ' 4.
            .Name = "AccessInfo"        '    テーブル名の登録
            '
            '  列の作成
            .Columns.Append("Kind", ADOX.DataTypeEnum.adVarWChar, 4)
            .Columns.Append("CreateDate", ADOX.DataTypeEnum.adDate, 0)
            .Columns.Append("UpdateDate", ADOX.DataTypeEnum.adDate, 0)
            .Columns.Append("DeleteDate", ADOX.DataTypeEnum.adDate, 0)
            .Columns.Append("FileName", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("FileSize", ADOX.DataTypeEnum.adInteger, 0)
            .Columns.Append("NewFileName", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("TargetPath", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("WatchTarget", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("TargetKind", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("IR", ADOX.DataTypeEnum.adInteger, 0)
            .Columns.Append("DR", ADOX.DataTypeEnum.adDate, 0)
            .Columns.Append("BR", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("SR1", ADOX.DataTypeEnum.adVarWChar, 32)
            .Columns.Append("SR2", ADOX.DataTypeEnum.adVarWChar, 32)
            .Columns.Append("OperationDate", ADOX.DataTypeEnum.adDate, 0)
            '    Null を許可する設定（フィールド名）
            .Columns("Kind").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("FileName").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("NewFileName").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("TargetPath").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("SR1").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("SR2").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("OperationDate").Attributes = ADOX.ColumnAttributesEnum.adColNullable
        End With
        '    テーブル登録
        AdoxC.Tables.Append(AdoxT)
        AdoxC.Tables.Refresh()    '  テーブルを登録
        '
        AccessRightChange(LogF)
    End Sub
    ''' <summary>
    ''' Background consumer started by KansiStart. Every 500 ms it moves both queues into the Wk
    ''' arrays under SaveMtx and resets their counts, so the handlers refill from slot 1 while it
    ''' works. It then makes sure the log database exists and opens, filters Changed events in two
    ''' passes, and writes each remaining event with LogWrite and each rename with RLogWrite.
    ''' DBAccess is raised around every write so that EndProcess waits for it.
    ''' </summary>
    Private Sub EventMove()
        SendSaveCntWk = 0
        RSendSaveCntWk = 0
        Do While (True)
            SaveMtx.WaitOne()
            If SendSaveCnt > 0 Then
                Dim j As Integer
                SendSaveCntWk = SendSaveCnt
                ReDim SaveEWk(SendSaveCntWk)
                ReDim SaveETimeWk(SendSaveCntWk)
                ' SaveTargetWk gets the full queue bound and the other two get the event count;
                ' only slots 1 to the count are read.
                ReDim SaveTargetWk(SendSaveSize)
                For j = 1 To SendSaveCntWk
                    SaveEWk(j) = SaveE(j)
                    SaveETimeWk(j) = SaveETime(j)
                    SaveTargetWk(j) = SaveTarget(j)
                Next j
                ' Resetting the count leaves the arrays and their bound in place, and new events
                ' overwrite them from slot 1.
                SendSaveCnt = 0
            End If
            If RSendSaveCnt > 0 Then
                Dim j As Integer
                RSendSaveCntWk = RSendSaveCnt
                ReDim RSaveEWk(RSendSaveCntWk)
                ReDim RSaveETimeWk(RSendSaveCntWk)
                ReDim RSaveTargetWk(RSendSaveSize)
                For j = 1 To RSendSaveCntWk
                    RSaveEWk(j) = RSaveE(j)
                    RSaveETimeWk(j) = RSaveETime(j)
                    RSaveTargetWk(j) = RSaveTarget(j)
                Next j
                RSendSaveCnt = 0
            End If
            ' SaveMtx is released before any database work, so watcher threads are held up only
            ' while the copy is made.
            SaveMtx.ReleaseMutex()
            '
            If SendSaveCntWk > 0 Or RSendSaveCntWk > 0 Then
                ' When DBAccessAllow is False, the events just taken from the queues are not
                ' written, because a shutdown is under way.
                If DBAccessAllow = True Then
                    DBMtx.WaitOne()
                    Dim LogLck As String
                    Dim i As Integer

                    LogLck = DBPath & "\" & LogfileName & ".fw"
                    ' Same check as in main: create the log database when it is missing, and
                    ' delete and re-create it when it cannot be opened. DBAccess is raised during
                    ' each creation so EndProcess does not end the process in the middle of one.
                    If System.IO.File.Exists(LogLck) = False Then
                        DBAccessMtx.WaitOne()
                        DBAccess = True
                        DBAccessMtx.ReleaseMutex()
                        LogFileMake(LogLck)
                        DBAccessMtx.WaitOne()
                        DBAccess = False
                        DBAccessMtx.ReleaseMutex()
                    End If
                    If DBFunctionFw.DBOpen(cn3, LogfileName, DBPath, "390") = False Then
                        File.Delete(LogLck)
                        DBAccessMtx.WaitOne()
                        DBAccess = True
                        DBAccessMtx.ReleaseMutex()
                        LogFileMake(LogLck)
                        DBAccessMtx.WaitOne()
                        DBAccess = False
                        DBAccessMtx.ReleaseMutex()
                    Else
                        If DBFunctionFw.DBClose(cn3, "391") = False Then
                            End
                        End If
                    End If
                    DBMtx.ReleaseMutex()
                    If SendSaveCntWk > 0 Then
                        Dim SendEzitu() As Boolean
                        Dim FndND As Boolean
                        Dim Ai As Integer
                        Dim Bi As Integer
                        Dim Liet As FileSystemEventArgs
                        Dim Secund As FileSystemEventArgs
                        Dim szA As Integer
                        Dim szB As Integer
                        Dim stA As DateTime
                        Dim stB As DateTime
                        Dim ts As TimeSpan
                        Dim ExA As Exception
                        '
                        AccessInfoTblCount = SendSaveCntWk
                        ' SendEzitu(n) marks event n as dropped in the current pass. Slots run
                        ' from 1.
                        ReDim SendEzitu(AccessInfoTblCount)
                        '
                        For Ai = 1 To AccessInfoTblCount
                            SendEzitu(Ai) = False
                        Next Ai
                        '
                        Do While (True)
                            ' Pass 1 drops a Changed event that comes within 1 s of a Created
                            ' event for the same path, provided the file can still be read and the
                            ' sizes agree. For a queue of [Created p at T, Changed p at T+0.2 s,
                            ' Changed p at T+0.5 s], both Changed events match the Created one and
                            ' are dropped in a single pass, leaving only the Created event. When
                            ' the file is gone, Length throws, so the events for it are kept.
                            FndND = False
                            For Ai = 1 To AccessInfoTblCount
                                Liet = SaveEWk(Ai)
                                If Liet.ChangeType = IO.WatcherChangeTypes.Changed And SendEzitu(Ai) = False Then
                                    For Bi = 1 To AccessInfoTblCount
                                        If Bi <> Ai Then
                                            Secund = SaveEWk(Bi)
                                            If Secund.ChangeType = IO.WatcherChangeTypes.Created Then
                                                If SendEzitu(Bi) = False Then
                                                    If Liet.FullPath = Secund.FullPath Then
                                                        ' The file-time and size tests both read the one
                                                        ' file that both events name; the 1 s test uses the
                                                        ' queue times in SaveETimeWk.
                                                        If System.IO.File.GetCreationTime(Liet.FullPath) = System.IO.File.GetCreationTime(Secund.FullPath) Then
                                                            If System.IO.File.GetLastWriteTime(Liet.FullPath) = System.IO.File.GetLastWriteTime(Secund.FullPath) Then
                                                                Dim dirA As FileInfo = New FileInfo(Liet.FullPath)
                                                                Dim dirB As FileInfo = New FileInfo(Secund.FullPath)
                                                                ' ファイルサイズの取得
                                                                Try
                                                                    szA = dirA.Length										' 変更後のファイルの長さを取得
                                                                    szB = dirB.Length										' 変更後のファイルの長さを取得
                                                                    If szA = szB Then
                                                                        stA = SaveETimeWk(Ai)
                                                                        stB = SaveETimeWk(Bi)
                                                                        ' stA takes the later time and stB the earlier one,
                                                                        ' so ts is never negative and the 1 s window works
                                                                        ' whichever event was queued first.
                                                                        If stA < SaveETimeWk(Bi) Then
                                                                            stA = SaveETimeWk(Bi)
                                                                            stB = SaveETimeWk(Ai)
                                                                        End If
                                                                        ts = stA.Subtract(stB)
                                                                        If ts.TotalSeconds <= 1 Then
                                                                            SendEzitu(Ai) = True
                                                                            FndND = True
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                Catch ExA
                                                                End Try
                                                                dirA = Nothing
                                                                dirB = Nothing
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next Bi
                                End If
                                Liet = Nothing
                            Next Ai
                            '
                            If FndND = False Then
                                Exit Do
                            Else
                                Dim Cnt As Integer
                                '
                                Cnt = 0
                                ' Dropped events are removed by moving the kept ones down in
                                ' order. The pass repeats until one drops nothing, and the arrays
                                ' become Nothing if no events are left.
                                For i = 1 To AccessInfoTblCount
                                    If SendEzitu(i) = False Then
                                        Cnt = Cnt + 1
                                        SaveEWk(Cnt) = SaveEWk(i)
                                        SaveETimeWk(Cnt) = SaveETimeWk(i)
                                        SaveTargetWk(Cnt) = SaveTargetWk(i)
                                    End If
                                Next i
                                AccessInfoTblCount = Cnt

                                If AccessInfoTblCount > 0 Then
                                    ReDim Preserve SaveEWk(AccessInfoTblCount)
                                    ReDim Preserve SaveETimeWk(AccessInfoTblCount)
                                    ReDim Preserve SaveTargetWk(AccessInfoTblCount)
                                Else
                                    SaveEWk = Nothing
                                    SaveETimeWk = Nothing
                                    SaveTargetWk = Nothing
                                    Exit Do
                                End If
                            End If
                        Loop
                        ' The events that survive pass 1 are the input to pass 2.
                        SendSaveCntWk = AccessInfoTblCount
                    End If
                    '
                    If SendSaveCntWk > 0 Then
                        Dim SendEzituR() As Boolean
                        Dim FndND As Boolean
                        Dim Ai As Integer
                        Dim Bi As Integer
                        Dim Liet As FileSystemEventArgs
                        Dim Secund As FileSystemEventArgs
                        Dim szA As Integer
                        Dim szB As Integer
                        Dim stA As DateTime
                        Dim stB As DateTime
                        Dim ts As TimeSpan
                        Dim ExA As Exception

                        AccessInfoTblCount = SendSaveCntWk
                        ReDim SendEzituR(AccessInfoTblCount)
                        '
                        For Ai = 1 To AccessInfoTblCount
                            SendEzituR(Ai) = False
                        Next Ai
                        Do While (True)
                            FndND = False
                            For Ai = 1 To AccessInfoTblCount
                                Liet = SaveEWk(Ai)
                                ' Pass 2 drops a Changed event when another Changed event for the
                                ' same path, not yet dropped, lies within 1 s of it. For [T, T+0.4
                                ' s, T+0.8 s], event 1 is dropped against event 2 and event 2
                                ' against event 3; event 3 then finds only dropped partners and is
                                ' kept, so the last event of a burst survives.
                                If Liet.ChangeType = IO.WatcherChangeTypes.Changed And SendEzituR(Ai) = False Then
                                    For Bi = 1 To AccessInfoTblCount
                                        If Bi <> Ai Then
                                            Secund = SaveEWk(Bi)
                                            If Secund.ChangeType = IO.WatcherChangeTypes.Changed Then
                                                If SendEzituR(Bi) = False Then
                                                    If Liet.FullPath = Secund.FullPath Then
                                                        If System.IO.File.GetCreationTime(Liet.FullPath) = System.IO.File.GetCreationTime(Secund.FullPath) Then
                                                            If System.IO.File.GetLastWriteTime(Liet.FullPath) = System.IO.File.GetLastWriteTime(Secund.FullPath) Then
                                                                Dim dirA As FileInfo = New FileInfo(Liet.FullPath)
                                                                Dim dirB As FileInfo = New FileInfo(Secund.FullPath)
                                                                ' ファイルサイズの取得
                                                                Try
                                                                    szA = dirA.Length										' 変更後のファイルの長さを取得
                                                                    szB = dirB.Length										' 変更後のファイルの長さを取得
                                                                    If szA = szB Then
                                                                        stA = SaveETimeWk(Ai)
                                                                        stB = SaveETimeWk(Bi)
                                                                        If stA < SaveETimeWk(Bi) Then
                                                                            stA = SaveETimeWk(Bi)
                                                                            stB = SaveETimeWk(Ai)
                                                                        End If
                                                                        ts = stA.Subtract(stB)
                                                                        If ts.TotalSeconds <= 1 Then
                                                                            SendEzituR(Ai) = True
                                                                            FndND = True
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                Catch ExA
                                                                End Try
                                                                dirA = Nothing
                                                                dirB = Nothing
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next Bi
                                End If
                                Liet = Nothing
                            Next Ai
                            '
                            If FndND = False Then
                                Exit Do
                            Else
                                Dim Cnt As Integer
                                '
                                Cnt = 0
                                For i = 1 To AccessInfoTblCount
                                    If SendEzituR(i) = False Then
                                        Cnt = Cnt + 1
                                        SaveEWk(Cnt) = SaveEWk(i)
                                        SaveETimeWk(Cnt) = SaveETimeWk(i)
                                        SaveTargetWk(Cnt) = SaveTargetWk(i)
                                    End If
                                Next i
                                AccessInfoTblCount = Cnt

                                If AccessInfoTblCount > 0 Then
                                    ReDim Preserve SaveEWk(AccessInfoTblCount)
                                    ReDim Preserve SaveETimeWk(AccessInfoTblCount)
                                    ReDim Preserve SaveTargetWk(AccessInfoTblCount)
                                Else
                                    SaveEWk = Nothing
                                    SaveETimeWk = Nothing
                                    SaveTargetWk = Nothing
                                    Exit Do
                                End If
                            End If
                        Loop
                        SendSaveCntWk = AccessInfoTblCount
                        If SendSaveCntWk > 0 Then
                            For i = 1 To SendSaveCntWk
                                ' DBAccessAllow is checked before each write, so an EndProcess in
                                ' progress stops the remaining writes. The DBAccess pair lets
                                ' EndProcess wait for the write in progress to finish.
                                If DBAccessAllow = True Then
                                    DBAccessMtx.WaitOne()
                                    DBAccess = True
                                    DBAccessMtx.ReleaseMutex()
                                    LogWrite(SaveEWk(i), SaveETimeWk(i), SaveTargetWk(i), True)
                                    DBAccessMtx.WaitOne()
                                    DBAccess = False
                                    DBAccessMtx.ReleaseMutex()
                                End If
                            Next i
                            ' Resetting the working count means the next cycle starts clean.
                            SendSaveCntWk = 0
                        End If
                    End If
                    If RSendSaveCntWk > 0 Then
                        ' Renames skip both filter passes and are written in queue order.
                        For i = 1 To RSendSaveCntWk
                            If DBAccessAllow = True Then
                                DBAccessMtx.WaitOne()
                                DBAccess = True
                                DBAccessMtx.ReleaseMutex()
                                RLogWrite(RSaveEWk(i), RSaveETimeWk(i), RSaveTargetWk(i), True)
                                DBAccessMtx.WaitOne()
                                DBAccess = False
                                DBAccessMtx.ReleaseMutex()
                            End If
                        Next i
                        RSendSaveCntWk = 0
                    End If
                End If
            End If
            Thread.Sleep(500)
        Loop
    End Sub
    ''' <summary>
    ''' Turns one queued event into an AccessInfo row in the log database. With Sw True, the Kind
    ''' comes from the change type: M for Changed, C for Created and D for Deleted; any other type
    ''' leaves X, and then nothing happens. After the insert, it hands main a parameter line when
    ''' P_Exe is set and sends mail when MailSend is set. With DBAccessAllow False it does nothing,
    ''' and a shutdown during the hand-off also skips the mail.
    ''' </summary>
    Private Sub LogWrite(ByVal SE As FileSystemEventArgs, ByVal SETm As DateTime, ByVal Stgt As ListInfo_STR, ByVal Sw As Boolean)
        Dim LogRec As AccessInfo_Str
        '
        If DBAccessAllow = False Then
            Exit Sub
        End If
        ' X means there is no record to write. Setting a Kind below turns on the insert, the
        ' hand-off and the mail.
        LogRec.Kind = "X"
        LogRec.FileName = ""
        LogRec.NewFileName = ""
        Dim FPC As String
        Dim bFPC As String
        '
        If Sw = True Then
            FPC = SE.FullPath
            bFPC = ""
            Select Case SE.ChangeType
                Case IO.WatcherChangeTypes.Changed
                    ' Update
                    LogRec.Kind = "M"
                    LogRec.CreateDate = File.GetCreationTime(FPC)
                    LogRec.UpdateDate = File.GetLastWriteTime(FPC)
                    ' DeleteDate is set to now even for records that are not deletes, because
                    ' every date column is written.
                    LogRec.DeleteDate = Now
                    LogRec.FileName = FPC
                    LogRec.NewFileName = FPC
                    '
                    Dim dir1 As FileInfo = New FileInfo(FPC)
                    Try
                        ' If Length throws, for a folder or a file that is gone, FileSize stays 0.
                        LogRec.FileSize = dir1.Length		' ファイルの長さを取得
                    Catch ex As Exception
                    End Try
                    dir1 = Nothing
                    '
                    If SETm < LogRec.CreateDate Then
                        ' OperationDate becomes the latest of the queue time, the creation time
                        ' and the last write time. An event queued at T for a file last written at
                        ' T+2 s gives T+2 s.
                        SETm = LogRec.CreateDate
                    End If
                    If SETm < LogRec.UpdateDate Then
                        SETm = LogRec.UpdateDate
                    End If
                Case IO.WatcherChangeTypes.Created
                    ' Create
                    LogRec.Kind = "C"
                    LogRec.CreateDate = File.GetCreationTime(FPC)
                    LogRec.UpdateDate = File.GetLastWriteTime(FPC)
                    LogRec.DeleteDate = Now
                    LogRec.FileName = FPC
                    LogRec.NewFileName = FPC
                    '
                    Dim dir1 As FileInfo = New FileInfo(FPC)
                    Try
                        LogRec.FileSize = dir1.Length		' ファイルの長さを取得
                    Catch ex As Exception
                    End Try
                    dir1 = Nothing
                    '
                    If SETm < LogRec.CreateDate Then
                        SETm = LogRec.CreateDate
                    End If
                    If SETm < LogRec.UpdateDate Then
                        SETm = LogRec.UpdateDate
                    End If
                Case IO.WatcherChangeTypes.Deleted
                    ' Delete
                    LogRec.Kind = "D"
                    ' A deleted path has no file times, so all three dates come from now, and the
                    ' operation time is raised to now if it is earlier.
                    LogRec.CreateDate = Now
                    LogRec.UpdateDate = Now
                    LogRec.DeleteDate = Now
                    LogRec.FileName = FPC
                    LogRec.NewFileName = FPC
                    LogRec.FileSize = 0
                    '
                    If SETm < LogRec.CreateDate Then
                        SETm = LogRec.CreateDate
                    End If
                ' Renamed events are written by RLogWrite instead, so here Kind stays X.
                Case IO.WatcherChangeTypes.Renamed
                Case IO.WatcherChangeTypes.Created Or IO.WatcherChangeTypes.Deleted
                    ' nothing
            End Select
        Else
            ' ワークエリア保存
            FPC = ""
            ' The work-area record has no file or target, so TargetPath is written as NULL and
            ' both flags as FALSE.
            bFPC = ""
            LogRec.Kind = "Y"
            LogRec.CreateDate = Now
            LogRec.UpdateDate = Now
            LogRec.DeleteDate = Now
            LogRec.FileName = "Falsification Watcherワークエリア"
            LogRec.NewFileName = "Falsification Watcherワークエリア"
            LogRec.FileSize = 0
            SETm = Now
            Stgt.TargetPath = ""
            Stgt.Status = False
            Stgt.Kind = False
        End If
        '
        '
        If LogRec.Kind <> "X" Then
            ' ファイルテーブルの更新
            LogRec.IR = 0
            ' IR, DR, BR, SR1 and SR2 get fixed defaults, and SR1 and SR2 are written as NULL
            ' because they are empty.
            LogRec.DR = Now
            LogRec.BR = False
            LogRec.SR1 = ""
            LogRec.SR2 = ""
            LogRec.TargetPath = Stgt.TargetPath
            LogRec.WatchTarget = Stgt.Status
            LogRec.TargetKind = Stgt.Kind
            LogRec.OperationDate = SETm
            '
            Dim colname As String
            Dim colval As String
            '
            colname = "Kind, CreateDate, UpdateDate, DeleteDate, FileName, FileSize, NewFileName, TargetPath, WatchTarget, TargetKind, IR, DR, BR, SR1, SR2, OperationDate"
            ' colval lists SQL literals in colname's order. Text is single-quoted, with embedded
            ' quotes doubled in the path columns; dates are quoted text; booleans are TRUE or
            ' FALSE; and empty text is NULL.
            colval = "'" & LogRec.Kind & "', "
            colval = colval & "'" & Format(LogRec.CreateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.UpdateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.DeleteDate, "") & "', "
            '
            If LogRec.FileName <> "" Then
                ' A path such as C:\it's.txt is stored as 'C:\it''s.txt'.
                colval = colval & "'" & Replace(LogRec.FileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & LogRec.FileSize.ToString & ", "
            If LogRec.NewFileName <> "" Then
                colval = colval & "'" & Replace(LogRec.NewFileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.TargetPath <> "" Then
                colval = colval & "'" & Replace(LogRec.TargetPath, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.WatchTarget = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.TargetKind = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            colval = colval & LogRec.IR.ToString & ", "
            colval = colval & "'" & Format(LogRec.DR, "") & "', "
            If LogRec.BR = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.SR1 <> "" Then
                colval = colval & "'" & LogRec.SR1 & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.SR2 <> "" Then
                colval = colval & "'" & LogRec.SR2 & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & "'" & Format(LogRec.OperationDate, "") & "'"
            '
            DBMtx.WaitOne()
            ' The log database is opened and closed around each insert while DBMtx is held. Any
            ' failure ends the process with the mutex still held.
            If DBFunctionFw.DBOpen(cn3, LogfileName, DBPath, "300") = False Then
                End
            End If
            If DBFunctionFw.RecordInsert(cn3, cmd3, dr3, LogfileName, "AccessInfo", colname, colval, "301") = False Then
                End
            End If
            If DBFunctionFw.DBClose(cn3, "310") = False Then
                End
            End If
            DBMtx.ReleaseMutex()
            '
            '
            ' Write Event Log
            If P_Exe = True Then
                Try
                    Dim exitSw As Boolean
                    P_ExeMtx.WaitOne()
                    ' The fields are tab-separated: operation time, kind, the three dates, old
                    ' name, size, new name, target path, then File or Dir. The path fields go
                    ' through QuoteArg, so spaces inside a path stay in one argument of the
                    ' launched program.
                    Param = LogRec.OperationDate.ToString & Chr(&H9) & LogRec.Kind & Chr(&H9) & LogRec.CreateDate.ToString & Chr(&H9) & LogRec.UpdateDate.ToString & Chr(&H9) & LogRec.DeleteDate.ToString & Chr(&H9) & QuoteArg(LogRec.FileName) & Chr(&H9) & LogRec.FileSize.ToString & Chr(&H9) & QuoteArg(LogRec.NewFileName) & Chr(&H9) & QuoteArg(LogRec.TargetPath) & Chr(&H9)
                    If LogRec.TargetKind = True Then
                        Param = Param & "File"
                    Else
                        Param = Param & "Dir"
                    End If
                    ' Setting ParamReady hands the line to main's parameter loop. This thread then
                    ' polls every 100 ms until main clears the flag, so at most one line waits at
                    ' a time, and a record can wait for about one 3 s pass of main.
                    ParamReady = True
                    P_ExeMtx.ReleaseMutex()
                    exitSw = False
                    Do
                        ' A shutdown ends the wait and leaves without sending mail.
                        If DBAccessAllow = False Then
                            Exit Sub
                        End If
                        P_ExeMtx.WaitOne()
                        If ParamReady = False Then
                            exitSw = True
                        End If
                        P_ExeMtx.ReleaseMutex()
                        Thread.Sleep(100)
                    Loop While exitSw = False
                Catch ex As Exception
                End Try
            End If
            If DBAccessAllow = False Then
                Exit Sub
            End If
            ' Mail goes out only when at least one receiver address is set. An invalid address or
            ' sender, or a failed send, is caught and ignored, and the message is disposed in
            ' every case.
            If MailInfo.MailSend = True Then
                Dim Cnt As Boolean
                Dim myMessage As System.Net.Mail.MailMessage
                Dim MB As String
                '
                Cnt = False
                myMessage = New MailMessage()
                Try
                    If MailInfo.Receiver1 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver1))
                        Cnt = True
                    End If
                    If MailInfo.Receiver2 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver2))
                        Cnt = True
                    End If
                    If MailInfo.Receiver3 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver3))
                        Cnt = True
                    End If
                    If MailInfo.Receiver4 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver4))
                        Cnt = True
                    End If
                    If MailInfo.Receiver5 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver5))
                        Cnt = True
                    End If
                    If Cnt = True Then
                        ' The body labels depend on Kind. The name label says file when FileSize >
                        ' 0 and folder otherwise, so an empty file gets the folder label.
                        MB = "改竄種別："
                        Select Case LogRec.Kind
                            Case "M"
                                MB = MB & "変更" & Chr(&HD) & Chr(&HA)
                                MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "作成日時:" & LogRec.CreateDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "最終更新日時：" & LogRec.UpdateDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "ファイルサイズ：" & Format(LogRec.FileSize, "###,###,###,##0") & "Byte" & Chr(&HD) & Chr(&HA)
                                If LogRec.FileSize > 0 Then
                                    MB = MB & "ファイル名："
                                Else
                                    MB = MB & "ディレクトリ名："
                                End If
                                MB = MB & LogRec.FileName & Chr(&HD) & Chr(&HA)
                                MB = MB & "監視パス：" & LogRec.TargetPath & Chr(&HD) & Chr(&HA)
                                If LogRec.TargetKind = True Then
                                    MB = MB & "監視対象種別=ファイル" & Chr(&HD) & Chr(&HA)
                                Else
                                    MB = MB & "監視対象種別=ディレクトリ" & Chr(&HD) & Chr(&HA)
                                End If
                            Case "C"
                                MB = MB & "作成" & Chr(&HD) & Chr(&HA)
                                MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "作成日時:" & LogRec.CreateDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "最終更新日時：" & LogRec.UpdateDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "ファイルサイズ：" & Format(LogRec.FileSize, "###,###,###,##0") & "Byte" & Chr(&HD) & Chr(&HA)
                                If LogRec.FileSize > 0 Then
                                    MB = MB & "ファイル名："
                                Else
                                    MB = MB & "ディレクトリ名："
                                End If
                                MB = MB & LogRec.FileName & Chr(&HD) & Chr(&HA)
                                MB = MB & "監視パス：" & LogRec.TargetPath & Chr(&HD) & Chr(&HA)
                                If LogRec.TargetKind = True Then
                                    MB = MB & "監視対象種別=ファイル" & Chr(&HD) & Chr(&HA)
                                Else
                                    MB = MB & "監視対象種別=ディレクトリ" & Chr(&HD) & Chr(&HA)
                                End If
                            Case "D"
                                MB = MB & "削除" & Chr(&HD) & Chr(&HA)
                                MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "削除日時:" & LogRec.DeleteDate.ToString & Chr(&HD) & Chr(&HA)
                                MB = MB & "ファイル名(ディレクトリ名)："
                                MB = MB & LogRec.FileName & Chr(&HD) & Chr(&HA)
                                MB = MB & "監視パス：" & LogRec.TargetPath & Chr(&HD) & Chr(&HA)
                                If LogRec.TargetKind = True Then
                                    MB = MB & "監視対象種別=ファイル" & Chr(&HD) & Chr(&HA)
                                Else
                                    MB = MB & "監視対象種別=ディレクトリ" & Chr(&HD) & Chr(&HA)
                                End If
                            Case "Y" 'Falsification Watcherワークエリアの改竄
                                MB = MB & "Falsification Watcherワークエリア改竄" & Chr(&HD) & Chr(&HA)
                                MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                        End Select
                        myMessage.From = New MailAddress(MailInfo.SenderAddr, MailInfo.SenderName)
                        myMessage.Subject = "Falsification Watcher Mail"
                        myMessage.Body = MB
                        ' SmtpClient uses MailInfo.SMTP as its host, with its default port and
                        ' settings, and is disposed after the send.
                        Using smtpobj As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient()
                            smtpobj.Host = MailInfo.SMTP
                            smtpobj.Send(myMessage)
                        End Using
                    End If
                Catch ex As Exception
                Finally
                    myMessage.Dispose()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes a rename as Kind R, with the old path as FileName and the new path as NewFileName;
    ''' the times and size come from the new path. Building the row, the insert, the hand-off to
    ''' main and the mail all work as in LogWrite, and the mail shows the old name followed by the
    ''' new one.
    ''' </summary>
    Private Sub RLogWrite(ByVal SE As RenamedEventArgs, ByVal SETm As DateTime, ByVal Stgt As ListInfo_STR, ByVal Sw As Boolean)
        Dim LogRec As AccessInfo_Str
        '
        If DBAccessAllow = False Then
            Exit Sub
        End If
        LogRec.Kind = "X"
        LogRec.FileName = ""
        LogRec.NewFileName = ""
        '
        Dim FPC As String = SE.FullPath
        Dim bFPC As String = SE.OldFullPath

        ' Update
        LogRec.Kind = "R"
        ' The times are read from the new path, which is the one that exists after the rename.
        LogRec.CreateDate = File.GetCreationTime(FPC)
        LogRec.UpdateDate = File.GetLastWriteTime(FPC)
        LogRec.DeleteDate = Now
        LogRec.FileName = bFPC
        LogRec.NewFileName = FPC
        ' FileSize starts at 0 and stays 0 when the new path is a folder or is already gone.
        LogRec.FileSize = 0
        '
        Dim dir1 As FileInfo = New FileInfo(FPC)
        Try
            LogRec.FileSize = dir1.Length		' ファイルの長さを取得
        Catch ex As Exception
        End Try
        dir1 = Nothing
        '
        If SETm < LogRec.CreateDate Then
            SETm = LogRec.CreateDate
        End If
        If SETm < LogRec.UpdateDate Then
            SETm = LogRec.UpdateDate
        End If
        '
        If LogRec.Kind <> "X" Then
            ' ファイルテーブルの更新
            LogRec.IR = 0
            LogRec.DR = Now
            LogRec.BR = False
            LogRec.SR1 = ""
            LogRec.SR2 = ""
            LogRec.TargetPath = Stgt.TargetPath
            LogRec.WatchTarget = Stgt.Status
            LogRec.TargetKind = Stgt.Kind
            LogRec.OperationDate = SETm
            '
            Dim colname As String
            Dim colval As String
            '
            colname = "Kind, CreateDate, UpdateDate, DeleteDate, FileName, FileSize, NewFileName, TargetPath, WatchTarget, TargetKind, IR, DR, BR, SR1, SR2, OperationDate"
            colval = "'" & LogRec.Kind & "', "
            colval = colval & "'" & Format(LogRec.CreateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.UpdateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.DeleteDate, "") & "', "
            '
            If LogRec.FileName <> "" Then
                colval = colval & "'" & Replace(LogRec.FileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & LogRec.FileSize.ToString & ", "
            If LogRec.NewFileName <> "" Then
                colval = colval & "'" & Replace(LogRec.NewFileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.TargetPath <> "" Then
                colval = colval & "'" & Replace(LogRec.TargetPath, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.WatchTarget = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.TargetKind = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            colval = colval & LogRec.IR.ToString & ", "
            colval = colval & "'" & Format(LogRec.DR, "") & "', "
            If LogRec.BR = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.SR1 <> "" Then
                colval = colval & "'" & LogRec.SR1 & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.SR2 <> "" Then
                colval = colval & "'" & LogRec.SR2 & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & "'" & Format(LogRec.OperationDate, "") & "'"
            '
            DBMtx.WaitOne()
            If DBFunctionFw.DBOpen(cn3, LogfileName, DBPath, "300") = False Then
                End
            End If
            If DBFunctionFw.RecordInsert(cn3, cmd3, dr3, LogfileName, "AccessInfo", colname, colval, "301") = False Then
                End
            End If
            If DBFunctionFw.DBClose(cn3, "310") = False Then
                End
            End If
            DBMtx.ReleaseMutex()
            '
            ' Write Event Log
            If P_Exe = True Then
                Try
                    Dim exitSw As Boolean
                    ' The parameter line has the same field order as in LogWrite, with OldFullPath
                    ' in the FileName field.
                    Param = LogRec.OperationDate.ToString & Chr(&H9) & LogRec.Kind & Chr(&H9) & LogRec.CreateDate.ToString & Chr(&H9) & LogRec.UpdateDate.ToString & Chr(&H9) & LogRec.DeleteDate.ToString & Chr(&H9) & QuoteArg(LogRec.FileName) & Chr(&H9) & LogRec.FileSize.ToString & Chr(&H9) & QuoteArg(LogRec.NewFileName) & Chr(&H9) & QuoteArg(LogRec.TargetPath) & Chr(&H9)
                    If LogRec.TargetKind = True Then
                        Param = Param & "File"
                    Else
                        Param = Param & "Dir"
                    End If
                    ' This is the same hand-off as in LogWrite: set ParamReady, then wait until
                    ' main clears it, or leave on shutdown.
                    P_ExeMtx.WaitOne()
                    ParamReady = True
                    P_ExeMtx.ReleaseMutex()
                    exitSw = False
                    Do
                        If DBAccessAllow = False Then
                            Exit Sub
                        End If
                        P_ExeMtx.WaitOne()
                        If ParamReady = False Then
                            exitSw = True
                        End If
                        P_ExeMtx.ReleaseMutex()
                        Thread.Sleep(100)
                    Loop While exitSw = False
                Catch ex As Exception
                End Try
            End If
            If DBAccessAllow = False Then
                Exit Sub
            End If
            If MailInfo.MailSend = True Then
                Dim Cnt As Boolean
                Dim myMessage As System.Net.Mail.MailMessage
                Dim MB As String
                '
                Cnt = False
                myMessage = New MailMessage()
                Try
                    If MailInfo.Receiver1 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver1))
                        Cnt = True
                    End If
                    If MailInfo.Receiver2 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver2))
                        Cnt = True
                    End If
                    If MailInfo.Receiver3 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver3))
                        Cnt = True
                    End If
                    If MailInfo.Receiver4 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver4))
                        Cnt = True
                    End If
                    If MailInfo.Receiver5 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver5))
                        Cnt = True
                    End If
                    If Cnt = True Then
                        MB = "改竄種別："
                        MB = MB & "ファイル名変更" & Chr(&HD) & Chr(&HA)
                        MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                        MB = MB & "作成日時:" & LogRec.CreateDate.ToString & Chr(&HD) & Chr(&HA)
                        MB = MB & "最終更新日時：" & LogRec.UpdateDate.ToString & Chr(&HD) & Chr(&HA)
                        MB = MB & "ファイルサイズ：" & Format(LogRec.FileSize, "###,###,###,##0") & "Byte" & Chr(&HD) & Chr(&HA)
                        If LogRec.FileSize > 0 Then
                            MB = MB & "ファイル名："
                        Else
                            MB = MB & "ディレクトリ名："
                        End If
                        ' The old name is followed by an indented arrow line that shows the new
                        ' name.
                        MB = MB & LogRec.FileName & Chr(&HD) & Chr(&HA) & "　　　　　→" & LogRec.NewFileName & Chr(&HD) & Chr(&HA)
                        MB = MB & "監視パス：" & LogRec.TargetPath & Chr(&HD) & Chr(&HA)
                        If LogRec.TargetKind = True Then
                            MB = MB & "監視対象種別=ファイル" & Chr(&HD) & Chr(&HA)
                        Else
                            MB = MB & "監視対象種別=ディレクトリ" & Chr(&HD) & Chr(&HA)
                        End If
                        myMessage.From = New MailAddress(MailInfo.SenderAddr, MailInfo.SenderName)
                        myMessage.Subject = "Falsification Watcher Mail"
                        myMessage.Body = MB
                        Using smtpobj As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient()
                            smtpobj.Host = MailInfo.SMTP
                            smtpobj.Send(myMessage)
                        End Using
                    End If
                Catch ex As Exception
                Finally
                    myMessage.Dispose()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores the Kind Y work-area record for main when Sw is False; with Sw True no Kind is set
    ''' and nothing happens. Unlike LogWrite, it does not check DBAccessAllow, and it starts the
    ''' program itself rather than handing Param to main. It runs on main's thread, so a line left
    ''' for main's parameter loop would not be taken until this method returned, and a
    ''' LogWrite-style wait would never end.
    ''' </summary>
    Private Sub LogWriteDummy(ByVal SE As FileSystemEventArgs, ByVal SETm As DateTime, ByVal Stgt As ListInfo_STR, ByVal Sw As Boolean)
        Dim LogRec As AccessInfo_Str
        Dim FPC As String
        Dim bFPC As String
        Dim ExeParam As String
        '
        LogRec.Kind = "X"
        LogRec.FileName = ""
        LogRec.NewFileName = ""
        '
        If Sw = True Then
        Else
            ' ワークエリア保存
            FPC = ""
            bFPC = ""
            LogRec.Kind = "Y"
            LogRec.CreateDate = Now
            LogRec.UpdateDate = Now
            LogRec.DeleteDate = Now
            LogRec.FileName = "Falsification Watcherワークエリア"
            LogRec.NewFileName = "Falsification Watcherワークエリア"
            LogRec.FileSize = 0
            ' OperationDate is now, and the target fields are cleared, so TargetPath is written as
            ' NULL.
            SETm = Now
            Stgt.TargetPath = ""
            Stgt.Status = False
            Stgt.Kind = False
        End If
        '
        '
        If LogRec.Kind <> "X" Then
            ' ファイルテーブルの更新
            LogRec.IR = 0
            LogRec.DR = Now
            LogRec.BR = False
            LogRec.SR1 = ""
            LogRec.SR2 = ""
            LogRec.TargetPath = Stgt.TargetPath
            LogRec.WatchTarget = Stgt.Status
            LogRec.TargetKind = Stgt.Kind
            LogRec.OperationDate = SETm
            '
            Dim colname As String
            Dim colval As String
            '
            colname = "Kind, CreateDate, UpdateDate, DeleteDate, FileName, FileSize, NewFileName, TargetPath, WatchTarget, TargetKind, IR, DR, BR, SR1, SR2, OperationDate"
            colval = "'" & LogRec.Kind & "', "
            colval = colval & "'" & Format(LogRec.CreateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.UpdateDate, "") & "', "
            colval = colval & "'" & Format(LogRec.DeleteDate, "") & "', "
            '
            If LogRec.FileName <> "" Then
                colval = colval & "'" & Replace(LogRec.FileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & LogRec.FileSize.ToString & ", "
            If LogRec.NewFileName <> "" Then
                colval = colval & "'" & Replace(LogRec.NewFileName, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.TargetPath <> "" Then
                colval = colval & "'" & Replace(LogRec.TargetPath, "'", "''") & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.WatchTarget = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.TargetKind = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            colval = colval & LogRec.IR.ToString & ", "
            colval = colval & "'" & Format(LogRec.DR, "") & "', "
            If LogRec.BR = True Then
                colval = colval & "TRUE, "
            Else
                colval = colval & "FALSE, "
            End If
            If LogRec.SR1 <> "" Then
                colval = colval & "'" & LogRec.SR1 & "', "
            Else
                colval = colval & "NULL, "
            End If
            If LogRec.SR2 <> "" Then
                colval = colval & "'" & LogRec.SR2 & "', "
            Else
                colval = colval & "NULL, "
            End If
            colval = colval & "'" & Format(LogRec.OperationDate, "") & "'"
            '
            DBMtx.WaitOne()
            If DBFunctionFw.DBOpen(cn3, LogfileName, DBPath, "300") = False Then
                End
            End If
            If DBFunctionFw.RecordInsert(cn3, cmd3, dr3, LogfileName, "AccessInfo", colname, colval, "301") = False Then
                End
            End If
            If DBFunctionFw.DBClose(cn3, "310") = False Then
                End
            End If
            DBMtx.ReleaseMutex()
            '
            '
            ' Write Event Log
            If P_Exe = True Then
                Try
                    ' Same tab-separated layout as in LogWrite, with Kind Y and the fixed
                    ' work-area name in both name fields.
                    ExeParam = LogRec.OperationDate.ToString & Chr(&H9) & LogRec.Kind & Chr(&H9) & LogRec.CreateDate.ToString & Chr(&H9) & LogRec.UpdateDate.ToString & Chr(&H9) & LogRec.DeleteDate.ToString & Chr(&H9) & QuoteArg(LogRec.FileName) & Chr(&H9) & LogRec.FileSize.ToString & Chr(&H9) & QuoteArg(LogRec.NewFileName) & Chr(&H9) & QuoteArg(LogRec.TargetPath) & Chr(&H9)
                    If LogRec.TargetKind = True Then
                        ExeParam = ExeParam & "File"
                    Else
                        ExeParam = ExeParam & "Dir"
                    End If
                    ' A failure to start the program is ignored, as in main's parameter loop.
                    Process.Start(P_Path, ExeParam)
                Catch ex As Exception
                End Try
            End If
            ' The mail body holds only the work-area label and the detection time.
            If MailInfo.MailSend = True Then
                Dim Cnt As Boolean
                Dim myMessage As System.Net.Mail.MailMessage
                Dim MB As String
                Cnt = False
                myMessage = New MailMessage()
                Try
                    If MailInfo.Receiver1 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver1))
                        Cnt = True
                    End If
                    If MailInfo.Receiver2 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver2))
                        Cnt = True
                    End If
                    If MailInfo.Receiver3 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver3))
                        Cnt = True
                    End If
                    If MailInfo.Receiver4 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver4))
                        Cnt = True
                    End If
                    If MailInfo.Receiver5 <> "" Then
                        myMessage.To.Add(New MailAddress(MailInfo.Receiver5))
                        Cnt = True
                    End If
                    If Cnt = True Then
                        MB = "改竄種別："
                        MB = MB & "Falsification Watcherワークエリア改竄" & Chr(&HD) & Chr(&HA)
                        MB = MB & "改竄検知日時：" & LogRec.OperationDate.ToString & Chr(&HD) & Chr(&HA)
                        myMessage.From = New MailAddress(MailInfo.SenderAddr, MailInfo.SenderName)
                        myMessage.Subject = "Falsification Watcher Mail"
                        myMessage.Body = MB
                        Using smtpobj As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient()
                            smtpobj.Host = MailInfo.SMTP
                            smtpobj.Send(myMessage)
                        End Using
                    End If
                Catch ex As Exception
                Finally
                    myMessage.Dispose()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Quotes s by the usual Windows command-line rules. Backslashes before a double quote are
    ''' doubled and one more is added to escape the quote, trailing backslashes are doubled before
    ''' the closing quote, and other backslashes stay as they are. For example, C:\d\ becomes
    ''' "C:\d\\" and a"b becomes "a\"b". An empty string comes back without quotes, so an empty
    ''' field stays empty.
    ''' </summary>
    Private Function QuoteArg(ByVal s As String) As String
        If s = "" Then
            Return s
        End If
        Dim sb As New System.Text.StringBuilder()
        Dim bs As Integer = 0
        sb.Append(""""c)
        For Each c As Char In s
            If c = "\"c Then
                bs = bs + 1
            ElseIf c = """"c Then
                ' The pending backslashes are doubled, plus one to escape the quote.
                sb.Append("\"c, bs * 2 + 1)
                sb.Append(""""c)
                bs = 0
            Else
                sb.Append("\"c, bs)
                sb.Append(c)
                bs = 0
            End If
        Next
        ' Trailing backslashes are doubled so that the closing quote is not escaped.
        sb.Append("\"c, bs * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Returns True, with ProcessID set to the first process whose ProgramName equals myName
    ''' without its last four characters. ProcessID keeps its earlier value when no process matches.
    ''' </summary>
    Public Function ProcessAliveCheck(ByRef myName As String, ByVal ExeLength As Integer, ByRef ProcessID As Integer) As Boolean
        Dim ProDs() As Process
        Dim ProDW As Process
        Dim ret As Boolean

        ProDs = Process.GetProcesses()
        ret = False
        For Each ProDW In ProDs
            ' Mid keeps characters 1 to ExeLength − 4, so "tool.exe" with ExeLength 8 is compared
            ' as "tool".
            If ProgramName(ProDW) = Mid(myName, 1, ExeLength - 4) Then
                ProcessID = ProDW.Id
                ret = True
                Exit For
            End If
        Next ProDW

        ProcessAliveCheck = ret
    End Function
    ''' <summary>
    ''' Brings the process named by ExeName to the wanted state. With Fork True, it starts Dvn when
    ''' no matching process is running; with Fork False, it kills the one found. It then checks up
    ''' to ten times, 100 ms apart, until the state matches, so it waits about 1 s at most.
    ''' </summary>
    Public Sub ProcessFork(ByVal Fork As Boolean, ByVal Dvn As String, ByVal ExeName As String)
        Dim Ai As Integer
        Dim ret As Boolean
        Dim PID As Integer

        ' ret says whether a matching process is running, and nothing is done when it already
        ' equals Fork.
        ret = ProcessAliveCheck(ExeName, ExeName.Length, PID)
        If ret <> Fork Then
            If Fork = True Then
                ' Dvn is the path that is started, while ExeName only names the process to look
                ' for.
                Process.Start(Dvn)
            Else
                Dim PrA As Process
                ' Any error while finding or killing the process jumps straight to the wait loop.
                On Error GoTo stp
                'おそらくexeファイルがプロジェクトに含まれているため起動してしまうのだと思われる。
                PrA = Process.GetProcessById(PID)
                PrA.Kill()
            End If

stp:
            ' The loop ends early once the process state matches Fork.
            For Ai = 1 To 10
                ret = ProcessAliveCheck(ExeName, ExeName.Length, PID)
                If ret = Fork Then
                    Exit For
                End If
                Thread.Sleep(100)
            Next Ai

        End If
    End Sub
End Module
