Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Module DBFunctionFw

    'DBファイルの操作は、すべてADOを使用して行う
    'こうすはVBのバージョンには依存しない

    'DB関連変数
    Dim MsgDB200 As String = "MsgDB200 データベースを開けませんでした。" '"データベースを開けませんでした。"
    Dim MsgDB201 As String = "MsgDB201 データベースをクローズ出来ませんでした。" '"データベースをクローズ出来ませんでした。"
    Dim MsgDB202 As String = "MsgDB202 データベースにアクセス出来ませんでした。" '"データベースにアクセス出来ませんでした。"


    ''' <summary>
    ''' Each cnN starts unopened until DBOpen sets its connection string and opens it; callers pass
    ''' cnN with cmdN and drN so each slot keeps its own command and reader.
    ''' </summary>
    Public cn1 As New OleDbConnection
    Public cmd1 As OleDbCommand
    Public dr1 As OleDbDataReader

    Public cn2 As New OleDbConnection
    Public cmd2 As OleDbCommand
    Public dr2 As OleDbDataReader

    Public cn3 As New OleDbConnection
    Public cmd3 As OleDbCommand
    Public dr3 As OleDbDataReader

    Public cn4 As New OleDbConnection
    Public cmd4 As OleDbCommand
    Public dr4 As OleDbDataReader

    Public cn22 As New OleDbConnection
    Public cmd22 As OleDbCommand
    Public dr22 As OleDbDataReader

    ''' <summary>
    ''' Holds the handle from the last DBLock Open; there is only this one field, so DBLock Close
    ''' always closes the most recently taken handle.
    ''' </summary>
    Public FileNum As Integer

    ''' <summary>
    ''' Open holds DBPath\DBName.lck with an exclusive share, and any other Sw closes the handle in
    ''' FileNum; a failed attempt is retried until it succeeds or the filter lets the exception
    ''' through.
    ''' </summary>
    Public Sub DBLock(ByVal DBPath As String, ByVal DBName As String, ByVal Sw As String)

        Dim FileName As String
        Dim Num, Tries As Integer
        ' With the names Main passes, this is fwDatabase.lck beside fwDatabase.fw.
        FileName = DBPath + "\" + DBName + ".lck"
        While (1)
            Try
                If Sw = "Open" Then
                    Num = FreeFile()
                    ' Append creates the file when absent and never truncates it; LockReadWrite
                    ' makes any other open of the file fail while the handle is held, which sends
                    ' that caller into the retry branch.
                    FileOpen(Num, FileName, OpenMode.Append, OpenAccess.Default, OpenShare.LockReadWrite)
                    FileNum = Num
                Else
                    ' Only FileNum is used, so the path and name arguments do not choose what is
                    ' closed.
                    FileClose(FileNum)
                End If
            Catch ex As Exception When Tries < 1000 And Not TypeOf ex Is DirectoryNotFoundException
                'ロックの解放を約30秒待つ。フォルダがなければ待たずに例外を返す
                Tries += 1
                ' At most 1000 retries of 30 ms, about 30 s plus the attempts themselves; the next
                ' failure, or a missing folder at once, reaches the caller.
                System.Threading.Thread.Sleep(30)
                Continue While
            End Try
            Exit While
        End While

    End Sub

    ''' <summary>
    ''' The data file is DataBasePath\DataBaseName.fw, opened with the Jet 4.0 provider and the same
    ''' password DBFileMake uses; errors give False instead of an exception.
    ''' </summary>
    Public Function DBOpen(ByRef cn As OleDbConnection, ByVal DataBaseName As String, ByVal DataBasePath As String, ByVal Sno As String) As Boolean

        Try
            'DB Open
            '*** DBへアクセス
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='YOUR_DB_PASSWORD';Data Source=" + DataBasePath + "\" + DataBaseName + ".fw"
            ' The lock is taken first, so a second process calling DBOpen waits in DBLock until
            ' the first calls DBClose.
            DBLock(DataBasePath, DataBaseName, "Open")
            cn.Open()
            'この処理は、実行者、日付等は記録しない（本件は、オプションオン連動の設定）ので書かない
            DBOpen = True
        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する

            DBOpen = False
            ' Releases the lock taken above, so a failed open does not leave other callers
            ' waiting.
            DBLock(DataBasePath, DataBaseName, "Close")
        End Try


    End Function
    ''' <summary>
    ''' The lock is released only after the connection closed; if Close throws, the lock file stays
    ''' held and False is returned.
    ''' </summary>
    Public Function DBClose(ByRef cn As OleDbConnection, ByVal Sno As String) As Boolean


        'Close エラーのトラップ
        Try
            'DBへのスコープを閉じる
            cn.Close()
            DBClose = True
            DBLock(ServerData.DBPath, ServerData.DBName, "Close")
        Catch ex As Exception
            ' OLE,ODBC エラーを無視

            DBClose = False
        End Try

    End Function
    ''' <summary>
    ''' The count goes to RecordCount through ExecuteScalar; on failure RecordCount keeps its
    ''' earlier value.
    ''' </summary>
    Public Function RecordCountGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Where As String, ByRef RecordCount As Integer, ByVal Sno As String) As Boolean

        'Select Count処理 エラーのトラップ
        Try
            Dim Sql As String
            Sql = "SELECT COUNT(*) FROM "
            Sql = Sql + TableName
            If Where <> "" Then
                ' Where is given without the keyword and inserted as written: Where RegFlag = TRUE
                ' on Control gives SELECT COUNT(*) FROM Control WHERE RegFlag = TRUE.
                Sql = Sql + " WHERE " + Where
            End If
            cmd = New OleDbCommand(Sql, cn)
            RecordCount = cmd.ExecuteScalar()
            RecordCountGet = True

        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する
            RecordCountGet = False
            Exit Function
        End Try

    End Function
    '-- DELETE処理 エラーのトラップ
    Public Function TableInit(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Sno As String) As Boolean

        Try
            '全レコード削除はWhereなしでDELETE

            Dim Sql As String
            ' Removes every row but keeps the table and its columns.
            Sql = "DELETE FROM " + TableName
            cmd = New OleDbCommand(Sql, cn)
            cmd.ExecuteNonQuery()
            TableInit = True

        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する
            TableInit = False
        End Try

    End Function
    '                        DBへのアクセスはエラートラップが必須？としない

    '                        アクセス先DBもしくは、テーブルによってDeleteかDropか変わる

    '-DELETE処理 エラーのトラップ  't_Session は別途
    Public Function RecordDelete(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Where As String, ByVal Sno As String) As Boolean

        Try

            If Where <> "" Then
                cmd = New OleDbCommand("DELETE FROM " + TableName + " WHERE " + Where, cn)
            Else
                cmd = New OleDbCommand("DELETE FROM " + TableName, cn)
            End If
            cmd.ExecuteNonQuery()
            RecordDelete = True

        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する
            RecordDelete = False
        End Try

    End Function
    '-- INSERT処理 エラーのトラップ
    Public Function RecordInsert(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Fields As String, ByVal Values As String, ByVal Sno As String) As Boolean

        Try
            ' Without Fields, Values must hold a literal for every column in table order; for
            ' Control that is FirstAccessDate, RegFlag, UName, PWD, ExpireFlag as DBFileMake
            ' creates them.
            If Fields = "" Then
                cmd = New OleDbCommand("INSERT INTO " + TableName + " values(" + Values & ")", cn)
            Else
                cmd = New OleDbCommand("INSERT INTO " + TableName + " (" + Fields & ") values(" + Values & ")", cn)
            End If
            cmd.ExecuteNonQuery()
            RecordInsert = True

        Catch ex As Exception
            ''エラーの場合は、ここで処理を終了する
            RecordInsert = False
        End Try
    End Function
    '-- UPDATE処理 エラーのトラップ
    Public Function RecordUpdate(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Where As String, ByVal SetValues As String, ByVal Values As String, ByVal Sno As String) As Boolean

        ' Stays Nothing in the UPDATE branch, so the catch rolls back only the delete-and-insert
        ' path.
        Dim tr As OleDbTransaction = Nothing
        Try
            Dim sql As String
            ' An empty Where replaces the whole table with the one row in Values and ignores
            ' SetValues.
            If Where = "" Then
                'DELETEとINSERTは一つのトランザクションで行い、INSERTの失敗で元のレコードを失わない
                tr = cn.BeginTransaction()
                cmd = New OleDbCommand("DELETE FROM " + TableName, cn, tr)
                cmd.ExecuteNonQuery()
                cmd = New OleDbCommand("INSERT INTO " + TableName + " values(" + Values & ")", cn, tr)
                cmd.ExecuteNonQuery()
                ' Before Commit, a failing INSERT is rolled back in the catch together with the
                ' DELETE, so the old rows remain.
                tr.Commit()
            Else
                sql = "UPDATE " + TableName
                sql = sql + " SET " + SetValues
                sql = sql + " WHERE " + Where
                cmd = New OleDbCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End If
            RecordUpdate = True

        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する
            If tr IsNot Nothing Then tr.Rollback()
            RecordUpdate = False
        End Try
    End Function
    '-- SELECT処理 エラーのトラップ
    Public Function RecordGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal TableName As String, ByVal Where As String, ByRef RecCnt As Integer, ByVal Sno As String) As Boolean

        Try
            ' RecCnt 0 runs a new SELECT * into dr; any other value reads on from the dr passed
            ' in, so callers keep passing the same dr and counter.
            If RecCnt = 0 Then
                If Where = "" Then
                    cmd = New OleDbCommand("SELECT * FROM " + TableName, cn)
                Else
                    cmd = New OleDbCommand("SELECT * FROM " + TableName + " WHERE " + Where, cn)
                End If
                dr = cmd.ExecuteReader()
            End If
            ' The result of Read is not checked, so True comes back even past the last row and
            ' later column reads fail; Main calls this only after a count above zero.
            dr.Read()
            RecCnt += 1
            RecordGet = True

        Catch ex As Exception
            'エラーの場合は、ここで処理を終了する
            RecordGet = False
        End Try

    End Function
    Sub DeleteDirectory(ByVal dir As String)
        '指定したディレクトリが存在しない時は何もしない
        If System.IO.Directory.Exists(dir) = False Then
            Return
        End If

        'ディレクトリとその中にあるディレクトリ、ファイルを再帰的に
        '処理する
        Dim di As DirectoryInfo = New DirectoryInfo(dir)
        ' Delete(True) fails on read-only entries, so attributes are cleared through the whole
        ' tree first.
        RemoveReadonlyAttribute(di)
        di.Delete(True)
    End Sub

    Sub RemoveReadonlyAttribute(ByVal dirInfo As DirectoryInfo)
        Dim fi As System.IO.FileInfo
        Dim di As DirectoryInfo

        '読み取り属性があればはずす
        If (dirInfo.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
            ' Setting Normal also clears Hidden, System and the other attributes, not only
            ' ReadOnly.
            dirInfo.Attributes = IO.FileAttributes.Normal
        End If

        'フォルダ内の全ファイルの読み取り属性を解除
        For Each fi In dirInfo.GetFiles()
            If (fi.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                fi.Attributes = IO.FileAttributes.Normal
            End If
        Next fi

        'サブフォルダ内の全ファイルについて、再帰的に
        'RemoveReadonlyAttributeを呼び出す
        For Each di In dirInfo.GetDirectories
            RemoveReadonlyAttribute(di)
        Next di
    End Sub

End Module
