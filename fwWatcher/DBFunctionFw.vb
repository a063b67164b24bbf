' Wraps Jet OLEDB access to the program's .fw databases in helpers that return True or False, each
' caller keeping its own connection, command and reader from the public fields below and passing
' them by reference. DBOpen takes a per-database lock file before opening and DBClose closes the
' connection and then the lock handle, so every DBOpen that returns True should be paired with a
' DBClose. Because FileNum holds one handle, DBClose releases the lock of the most recent DBOpen.
' The record helpers paste table names and WHERE, SET and VALUES text into SQL as given, so
' callers pass ready-made SQL literals. Two helpers at the end clear read-only attributes and
' delete a folder tree.
Option Strict Off
Option Explicit On 
Imports System.Data.OleDb
Imports System.Threading
Imports System.IO

Partial Module DBFunctionFw
    'データベースアクセス関連プログラム
    '使用例を参照
    Public cn1 As New OleDbConnection 'データベースコネクション
    ''' <summary>
    ''' Each cnN goes with its own cmdN and drN. In fwWatcher, cn1 serves RegCheck, cn2 serves
    ''' KansiStart with both the 2 and 22 command and reader pairs, and cn3 the log database.
    ''' </summary>
    Public cmd1 As OleDbCommand
    Public dr1 As OleDbDataReader
    Public cn2 As New OleDbConnection 'データベースコネクション
    Public cmd2 As OleDbCommand
    Public dr2 As OleDbDataReader
    Public cn3 As New OleDbConnection 'データベースコネクション
    Public cmd3 As OleDbCommand
    Public dr3 As OleDbDataReader
    Public cn4 As New OleDbConnection 'データベースコネクション
    Public cmd4 As OleDbCommand
    Public dr4 As OleDbDataReader
    Public cn22 As New OleDbConnection 'データベースコネクション
    Public cmd22 As OleDbCommand
    Public dr22 As OleDbDataReader

    ''' <summary>
    ''' Holds the one lock-file handle, set once the lock is taken; while it is held, another DBLock
    ''' "Open" keeps retrying until it is closed, for about 30 s.
    ''' </summary>
    Public FileNum As Integer

    Private MsgDB200 As String = "MsgDB200 データベースを開けませんでした。"
    Private MsgDB201 As String = "MsgDB201 データベースをクローズ出来ませんでした。"
    Private MsgDB202 As String = "MsgDB202 データベースにアクセス出来ませんでした。"


    ''' <summary>
    ''' Sw "Open" takes the lock file with an exclusive share mode; any other value closes the
    ''' handle in FileNum. A failure is retried every 30 ms for about 30 s; a missing folder, or a
    ''' lock still held then, raises the exception.
    ''' </summary>
    Public Sub DBLock(ByVal DBPath As String, ByVal DBName As String, ByVal Sw As String)
        Dim LockFile As String
        Dim Num, Tries As Integer

        ' The lock file sits beside the database and shares its name, so DBPath "C:\d" and DBName
        ' "x" give "C:\d\x.lck". Only the Open branch uses this path.
        LockFile = DBPath & "\" & DBName & ".lck"
        While True
            Try
                If Sw = "Open" Then
                    Num = FreeFile()
                    ' Append mode creates the lock file when it is missing. LockReadWrite makes
                    ' any second open of the same file fail while this handle is held, and that
                    ' failure is what sends the other caller into the retry loop.
                    FileOpen(Num, LockFile, OpenMode.Append, , OpenShare.LockReadWrite)
                    FileNum = Num
                    Exit While
                Else
                    ' A failed close is retried as well. When the close succeeds, control falls
                    ' through to the Exit While after the Try, so the loop body runs once.
                    FileClose(FileNum)
                End If
            Catch ex As Exception When Tries < 1000 And Not TypeOf ex Is DirectoryNotFoundException
                Tries = Tries + 1
                Thread.Sleep(30)    'Wait
                ' The GoTo jumps past the Exit While to the end of the loop body, so the next pass
                ' retries the same branch.
                GoTo P_Retry
            End Try
            Exit While
P_Retry:
        End While
    End Sub

    Public Function DBOpen(ByRef cn As OleDbConnection, ByVal DataBaseName As String, _
    ByVal DataBasePath As String, ByVal Sno As String) As Boolean
        Try
            'コネクションの設定
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';" & _
                "Data Source=" & DataBasePath & "\" & DataBaseName & ".fw"
            'コネクションを開く
            Call DBLock(DataBasePath, DataBaseName, "Open")
            ' The lock is taken just before Open, so two DBOpen calls cannot have the same
            ' database open together. A lock that is still held after the retry limit raises an
            ' exception, which the Catch below handles like an Open failure.
            cn.Open()
            DBOpen = True
        Catch
            ' On failure the lock handle is closed again so that a later DBOpen does not wait on
            ' it. An exception from that close is not caught here.
            DBOpen = False
            Call DBLock(DataBasePath, DataBaseName, "Close")
        End Try
    End Function

    Public Function DBClose(ByRef cn As OleDbConnection, ByVal Sno As String) As Boolean
        Try
            'コネクションを閉じる
            cn.Close()
            DBClose = True
            ' DBPath and DBName are not parameters of this function, and the Close branch of
            ' DBLock does not read them; it closes whatever handle FileNum holds. The result is
            ' True only when both the connection close and this handle close succeed.
            Call DBLock(DBPath, DBName, "Close")
        Catch
            DBClose = False
        End Try
    End Function

    Public Function RecordCountGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
        ByRef dr As OleDbDataReader, ByVal DBName As String, _
    ByVal TableName As String, ByVal Where As String, ByRef RecordCount As Integer, ByVal Sno As String) As Boolean
        Try
            'レコード数の取得
            Dim Sql As String

            ' An empty Where counts every row. Otherwise Where is raw SQL text that is appended
            ' after WHERE.
            Sql = "SELECT COUNT(*) FROM "
            Sql = Sql & TableName
            If Where <> "" Then
                Sql = Sql & " WHERE " & Where
            End If
            cmd = New OleDbCommand(Sql, cn)
            ' ExecuteScalar returns the single COUNT value. On any failure, RecordCount keeps its
            ' previous value and False is returned.
            RecordCount = CInt(cmd.ExecuteScalar())
            RecordCountGet = True
        Catch
            RecordCountGet = False
        End Try
    End Function

    Public Function TableInit(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
    ByRef dr As OleDbDataReader, ByVal DBName As String, _
    ByVal TableName As String, ByVal Sno As String) As Boolean
        Try
            Dim Sql As String

            ' Every row is removed; the table itself stays.
            Sql = "DELETE FROM " & TableName
            cmd = New OleDbCommand(Sql, cn)
            cmd.ExecuteNonQuery()
            TableInit = True
        Catch
            TableInit = False
        End Try
    End Function

    Public Function RecordDelete(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
        ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, _
        ByVal Where As String, ByVal Sno As String) As Boolean
        Try
            'レコードを削除
            If Where <> "" Then
                ' An empty Where takes the else branch and removes every row, the same as
                ' TableInit.
                cmd = New OleDbCommand("DELETE FROM " & TableName & " WHERE " & Where, cn)
            Else
                cmd = New OleDbCommand("DELETE FROM " & TableName, cn)
            End If
            'コマンドを実行
            cmd.ExecuteNonQuery()
            RecordDelete = True
        Catch
            RecordDelete = False
        End Try
    End Function

    Public Function RecordInsert(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
        ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, _
        ByVal Fields As String, ByVal Values As String, ByVal Sno As String) As Boolean
        Try

            'レコードを追加
            If Fields = "" Then
                ' Without a field list, Values must give a literal for every column, in the
                ' table's column order.
                cmd = New OleDbCommand("INSERT INTO " & TableName & " values(" & Values & ")", cn)
            Else
                cmd = New OleDbCommand("INSERT INTO " & TableName & " (" & Fields & ") values(" & Values & ")", cn)
            End If
            'コマンドを実行
            cmd.ExecuteNonQuery()
            RecordInsert = True
        Catch
            RecordInsert = False
        End Try
    End Function

    Public Function RecordUpdate(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
        ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, _
        ByVal Where As String, ByVal SetValues As String, ByVal Values As String, ByVal Sno As String) As Boolean
        Dim tr As OleDbTransaction = Nothing
        Try
            'レコードの更新
            If Where = "" Then
                ' With no Where, the table is emptied and refilled with the single row in Values,
                ' and SetValues is ignored. Both commit together: if the insert fails, the old rows
                ' stay and False is returned.
                tr = cn.BeginTransaction()
                cmd = New OleDbCommand("DELETE FROM " & TableName, cn, tr)
                cmd.ExecuteNonQuery()
                cmd = New OleDbCommand("INSERT INTO " & TableName & " values(" & Values & ")", cn, tr)
                cmd.ExecuteNonQuery()
                tr.Commit()
            Else
                ' With a Where only SetValues is used and Values is ignored, and the UPDATE runs
                ' without a transaction.
                cmd = New OleDbCommand("UPDATE " & TableName & " SET " & SetValues & " WHERE " & Where, cn)
                cmd.ExecuteNonQuery()
            End If
            RecordUpdate = True
        Catch
            ' A rollback happens only on the no-Where path, where a transaction was begun; it
            ' restores the deleted rows when the INSERT fails.
            If tr IsNot Nothing Then tr.Rollback()
            RecordUpdate = False
        End Try
    End Function

    Public Function RecordGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, _
    ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, _
    ByVal Where As String, ByRef RecCnt As Integer, ByVal Sno As String) As Boolean
        Try
            ' RecCnt 0 starts a new query and replaces dr. Any other value only advances the
            ' reader left open by an earlier call, so a scan starts with RecCnt 0 and passes the
            ' same variable back on each call.
            If RecCnt = 0 Then
                If Where = "" Then
                    cmd = New OleDbCommand("SELECT * FROM " & TableName, cn)
                Else
                    cmd = New OleDbCommand("SELECT * FROM " & TableName & " WHERE " & Where, cn)
                End If
                dr = cmd.ExecuteReader()
            End If
            ' True means no exception was raised, not that a row was found. fwWatcher takes the
            ' row count first, makes no more calls than that count, and reads the columns straight
            ' from dr.
            dr.Read()
            RecCnt = RecCnt + 1
            RecordGet = True
        Catch
            RecordGet = False
        End Try
    End Function

    '/// <summary>
    '/// 指定されたディレクトリを VB 6.0 の Kill ステートメントのように強制的に削除する
    '/// </summary>
    '/// <param name="dir">削除したいディレクトリのフルパス</param>
    Public Sub DeleteDirectory(ByVal dir As String)
        '指定されたディレクトリが存在しなければ終了
        If Directory.Exists(dir) = False Then
            Return
        End If

        ' Read-only entries are cleared first because a recursive Delete stops at a read-only
        ' file.
        Dim dirInfo As New DirectoryInfo(dir)

        'Readonly属性があればそれをはずす
        RemoveReadonlyAttribute(dirInfo)

        'ディレクトリを削除
        dirInfo.Delete(True)
    End Sub


    '/// <summary>
    '/// ディレクトリおよびファイルに ReadOnly 属性が付与されている場合、それをすべて解除する
    '/// </summary>
    '/// <param name="dirInfo">ReadOnly属性を解除したいディレクトリ</param>
    Public Sub RemoveReadonlyAttribute(ByVal dirInfo As DirectoryInfo)
        '処理対象ディレクトリ自体がReadOnlyなら解除
        If (dirInfo.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
            ' Assigning Normal clears every other attribute too, not only ReadOnly.
            dirInfo.Attributes = FileAttributes.Normal
        End If

        'ディレクトリ内の全ファイルに対し、ReadOnly属性が付与されていればそれを解除する
        For Each fileInfo As FileInfo In dirInfo.GetFiles
            If (fileInfo.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                fileInfo.Attributes = FileAttributes.Normal
            End If
        Next

        'ディレクトリ内の全ディレクトリに対し、再帰的に本メソッドを呼び出す
        For Each subDirInfo As DirectoryInfo In dirInfo.GetDirectories
            ' The recursion goes depth-first through every subfolder, so the whole tree is cleared
            ' before DeleteDirectory deletes it.
            RemoveReadonlyAttribute(subDirInfo)
        Next
    End Sub

End Module
