Imports System
Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' Shared OLE DB helpers over three connection slots, cn1, cn2 and cn3, each with its own command
''' and reader fields. Most helpers choose the slot from callname: "2" picks cn2, "3" picks cn3, and
''' any other value picks cn1. The chosen slot is written back through the ByRef cnn argument. SQL
''' text is joined from the arguments as given, so table names, column lists, values and where
''' clauses must already be valid Jet SQL.
''' </summary>
Module DBFunctionFw
    Public dr1 As OleDbDataReader
    Public dr2 As OleDbDataReader
    Public dr22 As OleDbDataReader
    Public dr222 As OleDbDataReader
    Public dr3 As OleDbDataReader
    Public dr31 As OleDbDataReader
    Public dr32 As OleDbDataReader
    Public cmd1 As OleDbCommand
    Public cmd2 As OleDbCommand
    Public cmd22 As OleDbCommand
    Public cmd222 As OleDbCommand
    Public cmd3 As OleDbCommand
    Public cmd31 As OleDbCommand
    Public cmd32 As OleDbCommand
    Public cn1 As OleDbConnection
    Public cn2 As OleDbConnection
    Public cn3 As OleDbConnection
    '
    Public DBOpenCnt1 As Integer
    Public DBOpenCnt2 As Integer
    Public DBOpenCnt3 As Integer
    Public DBOpenCall1 As String
    Public DBOpenCall2 As String
    Public DBOpenCall3 As String
    Public DBOpenName1 As String
    Public DBOpenName2 As String
    Public DBOpenName3 As String
    Public DBOpenPath1 As String
    Public DBOpenPath2 As String
    Public DBOpenPath3 As String
    '
    Public DBCloseCnt1 As Integer
    Public DBCloseCnt2 As Integer
    Public DBCloseCnt3 As Integer
    Public DBCloseCall1 As String
    Public DBCloseCall2 As String
    Public DBCloseCall3 As String
    '
    Public Function DBOpen(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal DBPath As String, ByVal callname As String) As Boolean
        ' For callname "1", "2" or "3", the slot and the name and path fields are filled before
        ' the new connection is made. The slot therefore receives whatever cnn referred to on
        ' entry, not the connection created below. Other callnames record nothing.
        Select Case callname
            Case "1"
                cn1 = cnn
                DBOpenCall1 = callname
                DBOpenName1 = DBName
                DBOpenPath1 = DBPath
            Case "2"
                cn2 = cnn
                DBOpenCall2 = callname
                DBOpenName2 = DBName
                DBOpenPath2 = DBPath
            Case "3"
                cn3 = cnn
                DBOpenCall3 = callname
                DBOpenName3 = DBName
                DBOpenPath3 = DBPath
        End Select
        Try
            ' The file opened is DBPath\DBName.fw. For example, DBPath "...\FalsificationWatcher"
            ' with DBName "fwDatabase" opens "...\FalsificationWatcher\fwDatabase.fw". The
            ' database password is passed in the connection string.
            cnn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';Data Source=" & DBPath & "\" & DBName & ".fw")
            cnn.Open()
        Catch ex As Exception
            ' On failure cnn still holds the unopened connection object, and the open flags are
            ' left as they were.
            DBOpen = False
            Exit Function
        End Try
        ' Reached only after Open succeeded. DBOpenCnt1 to DBOpenCnt3 are set to 1 rather than
        ' incremented, so they record that the slot opened, not how often.
        Select Case callname
            Case "1"
                DBOpenCnt1 = 1
            Case "2"
                DBOpenCnt2 = 1
            Case "3"
                DBOpenCnt3 = 1
        End Select
        DBOpen = True
    End Function
    ''' <summary>
    ''' Runs INSERT INTO TName (FName) VALUES (VName). VName is spliced in verbatim, so text must
    ''' already be quoted with inner single quotes doubled and dates quoted, as LogWrite does. A
    ''' failing statement returns False instead of throwing.
    ''' </summary>
    Public Function RecordInsert(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByRef drdr As OleDbDataReader, ByVal DBName As String, ByVal TName As String, ByVal FName As String, ByVal VName As String, ByVal callname As String) As Boolean
        ' "2" selects cn2 and "3" selects cn3; anything else selects cn1. The ByRef cnn is
        ' replaced by that slot.
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        cmnd = New OleDbCommand("INSERT INTO " & TName & " (" & FName & ") VALUES (" & VName & ")", cnn)
        Try
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            RecordInsert = False
            Exit Function
        End Try
        RecordInsert = True
    End Function
    ''' <summary>
    ''' Puts SELECT COUNT(*) of TName into rCnt. sWhere is the condition without the WHERE keyword;
    ''' an empty string counts every row.
    ''' </summary>
    Public Function RecordCountGet(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByRef drdr As OleDbDataReader, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByRef rCnt As Integer, ByVal callname As String) As Boolean
        Dim sSQLString As String
        '
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        sSQLString = "SELECT COUNT(*) FROM " & TName
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        drdr = cmnd.ExecuteReader
        '
        Try
            ' ExecuteReader runs before this Try, so a bad table name or a closed connection
            ' throws to the caller instead of returning False. Only the read is guarded: on
            ' failure rCnt is 0 and the reader is closed.
            drdr.Read()
            rCnt = drdr.GetInt32(0)
            drdr.Close()
        Catch ex As Exception
            drdr.Close()
            rCnt = 0
            RecordCountGet = False
            Exit Function
        End Try
        '
        RecordCountGet = True
    End Function
    ''' <summary>
    ''' Opens a reader over SELECT * and advances it Ndx times. On success drdr is left open on row
    ''' Ndx (1-based) so the caller can read its columns. The reader stays attached to the
    ''' connection until the caller closes it or the connection closes. ExecuteReader sits outside
    ''' the Try, as in RecordCountGet.
    ''' </summary>
    Public Function RecordGet(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByRef drdr As OleDbDataReader, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByRef Ndx As Integer, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim i As Integer
        '
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        sSQLString = "SELECT * from " & TName
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        drdr = cmnd.ExecuteReader
        '
        Try
            i = 0
            ' Only an exception ends this loop early; running past the last row is not reported
            ' here.
            Do Until i = Ndx
                drdr.Read()
                i = i + 1
            Loop
        Catch ex As Exception
            drdr.Close()
            RecordGet = False
            Exit Function
        End Try
        '
        RecordGet = True
    End Function
    ''' <summary>
    ''' Closes the slot chosen by callname ("2" cn2, "3" cn3, otherwise cn1), which is also written
    ''' back to cnn.
    ''' </summary>
    Public Function DBClose(ByRef cnn As OleDbConnection, ByVal callname As String) As Boolean
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        '
        DBCloseCnt1 = DBCloseCnt1 + 1
        ' Every close bumps DBCloseCnt1, whatever the slot. The third close overall, requested as
        ' "203", stores "from 203 0 cnt=3".
        DBCloseCall1 = "from " & callname & " 0 cnt=" & DBCloseCnt1
        Try
            cnn.Close()
        Catch ex As Exception
            DBClose = False
            Exit Function
        End Try
        '
        DBClose = True
    End Function
    ''' <summary>
    ''' Deletes the rows of TName matching sWhere; an empty sWhere deletes every row in the table.
    ''' </summary>
    Public Function RecordDelete(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        '
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        sSQLString = "DELETE FROM " & TName
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        Try
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            RecordDelete = False
            Exit Function
        End Try
        '
        RecordDelete = True
    End Function
    ''' <summary>
    ''' sUpdate is the raw SET list, for example "Status = FALSE". An empty sWhere updates every
    ''' row.
    ''' </summary>
    Public Function RecordUpdate(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal sUpdate As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        '
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        sSQLString = "UPDATE " & TName & " SET " & sUpdate
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        Try
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            RecordUpdate = False
            Exit Function
        End Try
        '
        RecordUpdate = True
    End Function
    ''' <summary>
    ''' Sets column CName to NULL in the matching rows. The statement is built before the slot is
    ''' chosen, using the same slot rule as the other helpers.
    ''' </summary>
    Public Function CommandImageDelete(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal CName As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        '
        sSQLString = "UPDATE " & TName & " SET " & CName & "= null"
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cnn = cn1
        Select Case callname
            Case "2"
                cnn = cn2
            Case "3"
                cnn = cn3
        End Select
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        Try
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            CommandImageDelete = False
            Exit Function
        End Try
        '
        CommandImageDelete = True
    End Function
    ''' <summary>
    ''' Same statement as CommandImageDelete, but it always runs on cn3 through cmd3, so cn3 must
    ''' already be open.
    ''' </summary>
    Public Function CommandBinaryDelete(ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal CName As String) As Boolean
        Dim sSQLString As String
        '
        sSQLString = "UPDATE " & TName & " SET " & CName & "= null"
        '
        '
        If sWhere <> "" Then
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmd3 = New OleDbCommand(sSQLString, cn3)
        '
        Try
            cmd3.ExecuteNonQuery()
        Catch ex As Exception
            CommandBinaryDelete = False
            Exit Function
        End Try
        '
        CommandBinaryDelete = True
    End Function
End Module
