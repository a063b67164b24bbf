' Builds DELETE and UPDATE statements from a table name, an optional where text and, for updates,
' a SET list or a column to clear to null, then runs them with ExecuteNonQuery. The connection is
' picked by callname: "2" gives cn2, "3" gives cn3, and anything else gives cn1. Each function
' returns True when the statement runs and False when running it throws, dropping the exception.
' The ByRef cnn and cmnd hand the chosen connection and the new command back to the caller.
Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Module DBFunctionFw
    Public dr222 As OleDbDataReader
    Public dr31 As OleDbDataReader
    Public dr32 As OleDbDataReader
    Public cmd222 As OleDbCommand
    Public cmd31 As OleDbCommand
    Public cmd32 As OleDbCommand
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
    Public Function RecordDelete(ByRef cnn As OleDbConnection, ByRef cmnd As OleDbCommand, ByVal DBName As String, ByVal TName As String, ByVal sWhere As String, ByVal callname As String) As Boolean
        Dim sSQLString As String
        '
        cnn = cn1
        ' Only "2" and "3" switch away from cn1, which was assigned just above. Any other value,
        ' including "", keeps cn1.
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
            ' The where text is appended as written, so an empty sWhere deletes every row of
            ' TName. For example, TName "T" with sWhere "ID=5" gives "DELETE FROM T where ID=5".
            sSQLString = sSQLString & " where " & sWhere
        End If
        '
        cmnd = New OleDbCommand(sSQLString, cnn)
        '
        Try
            ' Only execution sits inside the Try. On failure, cmnd still refers to the command
            ' that failed.
            cmnd.ExecuteNonQuery()
        Catch ex As Exception
            RecordDelete = False
            Exit Function
        End Try
        '
        RecordDelete = True
    End Function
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
        ' sUpdate is the SET list as the caller writes it. For example, "A=1, B='x'" with sWhere
        ' "ID=2" gives "UPDATE T SET A=1, B='x' where ID=2".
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
    ''' Sets column CName to null in the matching rows instead of deleting them. The SQL is built
    ''' before the connection is chosen, which does not matter because the text does not depend on
    ''' the connection.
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
    ''' Always runs on cn3 through the module's cmd3, which is left holding this command. It takes
    ''' no callname and returns no connection or command.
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
