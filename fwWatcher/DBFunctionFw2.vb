' Provides a second set of OLEDB helpers for the same .fw databases, under mostly the same names
' as DBFunctionFw but with no lock file. DBOpen puts a fresh connection into the caller's
' variable, and each record helper then builds its own command on that connection, runs it and
' returns True or False. Callers open with DBOpen, run helpers on that connection and finish with
' DBClose. Table names, field lists and WHERE or SET text are pasted into SQL exactly as given.
Imports System
Imports System.Data
Imports System.Data.OleDb

Module DBFunctionFw2
    '
    '
    Public Function DBOpen(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal DBPath As String, ByVal callname As String) As Boolean
        Try
            ' A new OleDbConnection replaces whatever the caller's variable held. If Open fails,
            ' False is returned and that new, unopened object stays in cnn.
            cnn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';Data Source=" & DBPath & "\" & DBName & ".fw")
            cnn.Open()
        Catch ex As Exception
            DBOpen = False
            Exit Function
        End Try
        DBOpen = True
    End Function
    Public Function RecordInsert(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal FName As String, ByVal VName As String, ByVal callname As String) As Boolean
        Dim cmnd As OleDbCommand

        ' FName is always wrapped in parentheses, so a field list is required here, unlike in
        ' DBFunctionFw.RecordInsert.
        cmnd = New OleDbCommand("INSERT INTO " & TName & " (" & FName & ") VALUES (" & VName & ")", cnn)
        Try
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            RecordInsert = False
            Exit Function
        End Try
        RecordInsert = True
        cmnd = Nothing
    End Function
    ''' <summary>
    ''' Counts the rows through a reader rather than ExecuteScalar, and closes the reader before
    ''' returning.
    ''' </summary>
    Public Function RecordCountGet(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByRef rCnt As Integer, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim cmnd As OleDbCommand
        Dim drdr As OleDbDataReader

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
            ' ExecuteReader runs before this Try, so a bad table name or WHERE text raises to the
            ' caller. Only a failure while reading returns False, and rCnt is then 0.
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

        drdr = Nothing
        cmnd = Nothing
    End Function
    ''' <summary>
    ''' Advances a reader over SELECT * Ndx times and closes it. True only when the Ndx-th row
    ''' exists, so a negative Ndx or one past the last row gives False. On an exception it is
    ''' closed and False is returned.
    ''' </summary>
    Public Function RecordGet(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByRef Ndx As Integer, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim cmnd As OleDbCommand
        Dim drdr As OleDbDataReader
        Dim i As Integer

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
            ' The loop stops when i reaches Ndx or when the rows run out. Ndx 0 reads nothing and
            ' gives True even for an empty table. With three rows and Ndx 2, two reads succeed and
            ' i = 2 gives True; with one row, the second read fails at i = 1 and the result is
            ' False.
            i = 0
            Do Until i = Ndx OrElse drdr.Read() = False
                i = i + 1
            Loop
            ' The reader is closed before the function returns, so callers learn only whether the
            ' row exists, not its values.
            drdr.Close()
        Catch ex As Exception
            drdr.Close()
            RecordGet = False
            Exit Function
        End Try
        '
        RecordGet = (i = Ndx)

        drdr = Nothing
        cmnd = Nothing
    End Function
    Public Function DBClose(ByRef cnn As OleDbConnection, ByVal callname As String) As Boolean
        Try
            ' False only when Close throws; no lock file is involved.
            cnn.Close()
        Catch ex As Exception
            DBClose = False
            Exit Function
        End Try
        '
        DBClose = True
    End Function
    Public Function RecordDelete(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim cmnd As OleDbCommand
        '
        sSQLString = "DELETE FROM " & TName
        '
        '
        If sWhere <> "" Then
            ' An empty sWhere deletes every row of the table.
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

        cmnd = Nothing
    End Function
    Public Function RecordUpdate(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal sUpdate As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim cmnd As OleDbCommand
        '
        sSQLString = "UPDATE " & TName & " SET " & sUpdate
        '
        '
        If sWhere <> "" Then
            ' An empty sWhere applies sUpdate to every row.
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

        cmnd = Nothing
    End Function
    ''' <summary>
    ''' Sets column CName to NULL in the rows matching sWhere, or in every row when sWhere is empty,
    ''' and returns whether the command ran.
    ''' </summary>
    Public Function CommandImageDelete(ByRef cnn As OleDbConnection, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal CName As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        Dim cmnd As OleDbCommand
        '
        sSQLString = "UPDATE " & TName & " SET " & CName & "= null"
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
            CommandImageDelete = False
            Exit Function
        End Try
        '
        CommandImageDelete = True

        cmnd = Nothing
    End Function
End Module
