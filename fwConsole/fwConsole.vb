Option Strict Off
Option Explicit On
Imports System.IO

''' <summary>
''' Entry point of fwConsole. It sets the paths as fwWatcher.main does, offers to create the main
''' database when it is missing, loads the Control and MailInfo rows, shows frmReg once to an
''' unregistered copy and then runs frmMail as the window.
''' </summary>
Module fwConsole

    ''' <summary>
    ''' Windows Forms dialogs such as MsgBox and ShowDialog need the single-threaded apartment this
    ''' attribute gives Main.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        Dim rc As Integer
        ' Record cursor for RecordGet; it is set to 0 before each query so a new SELECT starts.
        Dim Fn As Integer

        ServerData.ApPath = Application.StartupPath
        ' The database sits under the machine-wide application data folder, shared by every user
        ' of the machine.
        ServerData.DBPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\FalsificationWatcher"
        ' DBFullPath must equal DBPath\DBName.fw, the file DBOpen builds from these two parts.
        ServerData.DBFullPath = ServerData.DBPath & "\fwDatabase.fw"
        ServerData.DBName = "fwDatabase"
        '
        If File.Exists(ServerData.DBFullPath) = False Then
            If MsgBox(Msg22, MsgBoxStyle.YesNo, ConsoleData.Title) <> MsgBoxResult.Yes Then
                ' Declining shows Msg221, and End then stops the process at once.
                MsgBox(Msg221, , ConsoleData.Title)
                End
            End If
            ' The folder must exist before DBOpen, because DBLock throws
            ' DirectoryNotFoundException without retrying when it is missing.
            Directory.CreateDirectory(ServerData.DBPath)
            DBFileMake(ServerData.DBFullPath)
        End If
        '
        ' With no Control row yet, FirstAccessDate is the time RegCheck would write.
        ControlTbl.FirstAccessDate = Now
        ' These defaults stand when Control has no row, so an empty table counts as unregistered
        ' and frmReg is shown.
        ControlTbl.RegFlag = False
        ControlTbl.UName = ""
        ControlTbl.PWD = ""
        ControlTbl.ExpireFlag = False
        ' Each database step ends the process silently on failure.
        If DBOpen(cn1, ServerData.DBName, ServerData.DBPath, "001") = False Then End
        If RecordCountGet(cn1, cmd1, dr1, ServerData.DBName, "Control", "", rc, "002") = False Then End
        If rc > 0 Then
            Fn = 0
            ' Fn 0 starts a new SELECT and reads the first row, the only one used.
            If RecordGet(cn1, cmd1, dr1, ServerData.DBName, "Control", "", Fn, "003") = False Then End
            ' Ordinals follow the Control column order in DBFileMake, 0 FirstAccessDate to 4
            ' ExpireFlag; only UName and PWD are nullable, so only they go through TextOf.
            ControlTbl.FirstAccessDate = dr1.GetDateTime(0)
            ControlTbl.RegFlag = dr1.GetBoolean(1)
            ControlTbl.UName = TextOf(dr1, 2)
            ControlTbl.PWD = TextOf(dr1, 3)
            ControlTbl.ExpireFlag = dr1.GetBoolean(4)
        End If
        ' Only the first MailInfo row is used, as in fwWatcher's KansiStart.
        MailInfo.SMTP = "" : MailInfo.SenderAddr = "" : MailInfo.SenderName = ""
        MailInfo.Receiver1 = "" : MailInfo.Receiver2 = "" : MailInfo.Receiver3 = ""
        MailInfo.Receiver4 = "" : MailInfo.Receiver5 = "" : MailInfo.MailSend = False
        ' Stays on connection cn1 but uses the slot-2 command and reader, so dr1 is not replaced.
        If RecordCountGet(cn1, cmd2, dr2, ServerData.DBName, "MailInfo", "", rc, "004") = False Then End
        If rc > 0 Then
            Fn = 0
            If RecordGet(cn1, cmd2, dr2, ServerData.DBName, "MailInfo", "", Fn, "005") = False Then End
            ' Columns 0 to 7 are the nullable text columns DBFileMake creates in its loop, and 8
            ' is MailSend.
            MailInfo.SMTP = TextOf(dr2, 0)
            MailInfo.SenderAddr = TextOf(dr2, 1)
            MailInfo.SenderName = TextOf(dr2, 2)
            MailInfo.Receiver1 = TextOf(dr2, 3)
            MailInfo.Receiver2 = TextOf(dr2, 4)
            MailInfo.Receiver3 = TextOf(dr2, 5)
            MailInfo.Receiver4 = TextOf(dr2, 6)
            MailInfo.Receiver5 = TextOf(dr2, 7)
            MailInfo.MailSend = dr2.GetBoolean(8)
        End If
        ' Closes cn1 and then releases the lock through FileNum.
        If DBClose(cn1, "006") = False Then End
        '
        If ControlTbl.RegFlag = False Then
            Dim Reg As New frmReg
            Reg.ShowDialog()
            ' ShowDialog does not dispose the form when it closes, so it is disposed here.
            Reg.Dispose()
        End If
        ' Application.Run returns only when frmMail closes, which ends Main.
        Application.Run(New frmMail)
    End Sub

    ''' <summary>A text column, NULL read as "".</summary>
    Private Function TextOf(ByVal dr As System.Data.OleDb.OleDbDataReader, ByVal i As Integer) As String
        ' GetString throws on a DBNull field, so NULL is checked first.
        If dr.IsDBNull(i) = True Then
            Return ""
        End If
        Return dr.GetString(i)
    End Function

    ''' <summary>
    ''' Creates the main database at DBF with the tables fwWatcher reads, in the style of its
    ''' LogFileMake. Readers use column ordinals, so the order of the columns matters.
    ''' </summary>
    Private Sub DBFileMake(ByVal DBF As String)
        ' Builds an empty Jet database with ADOX, using the same provider and password as DBOpen
        ' so that DBOpen can open it.
        Dim AdoxC As ADOX.Catalog = New ADOX.Catalog()
        Dim AdoxT As ADOX.Table

        AdoxC.Create("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';Data Source=" & DBF)
        AdoxT = New ADOX.Table()
        With AdoxT
            .Name = "Control"
            .Columns.Append("FirstAccessDate", ADOX.DataTypeEnum.adDate, 0)
            .Columns.Append("RegFlag", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("UName", ADOX.DataTypeEnum.adVarWChar, 64)
            .Columns.Append("PWD", ADOX.DataTypeEnum.adVarWChar, 64)
            .Columns.Append("ExpireFlag", ADOX.DataTypeEnum.adBoolean, 0)
            ' Nullable is set after the append; the other columns keep the default attributes.
            .Columns("UName").Attributes = ADOX.ColumnAttributesEnum.adColNullable
            .Columns("PWD").Attributes = ADOX.ColumnAttributesEnum.adColNullable
        End With
        AdoxC.Tables.Append(AdoxT)
        AdoxT = New ADOX.Table()
        With AdoxT
            .Name = "ListInfo"
            .Columns.Append("TargetPath", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("Status", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("Kind", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("YB", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns.Append("YI", ADOX.DataTypeEnum.adInteger, 0)
            .Columns.Append("YS", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("Tno", ADOX.DataTypeEnum.adInteger, 0)
            .Columns("YS").Attributes = ADOX.ColumnAttributesEnum.adColNullable
        End With
        AdoxC.Tables.Append(AdoxT)
        AdoxT = New ADOX.Table()
        With AdoxT
            .Name = "MailInfo"
            ' The eight text columns come first, 255 characters each and nullable, so MailSend is
            ' appended last at ordinal 8.
            For Each Col As String In New String() {"SMTP", "SenderAddr", "SenderName", "Receiver1", "Receiver2", "Receiver3", "Receiver4", "Receiver5"}
                .Columns.Append(Col, ADOX.DataTypeEnum.adVarWChar, 255)
                .Columns(Col).Attributes = ADOX.ColumnAttributesEnum.adColNullable
            Next
            .Columns.Append("MailSend", ADOX.DataTypeEnum.adBoolean, 0)
        End With
        AdoxC.Tables.Append(AdoxT)
        AdoxT = New ADOX.Table()
        With AdoxT
            .Name = "Program_Info"
            .Columns.Append("P_Path", ADOX.DataTypeEnum.adLongVarWChar, 0)
            .Columns.Append("P_Exe", ADOX.DataTypeEnum.adBoolean, 0)
            .Columns("P_Path").Attributes = ADOX.ColumnAttributesEnum.adColNullable
        End With
        AdoxC.Tables.Append(AdoxT)
        AdoxC.Tables.Refresh()
    End Sub

End Module
