' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0) that the programs reach through
' System.Data.OleDb: Mono's OleDb is not implemented. Only the members the programs call, doing the
' work in SQLite through Mono.Data.Sqlite. The database is the file named by the connection string's
' Data Source; the database password is not enforced.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend Db As SqliteConnection
        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>Fails, as Jet's does, when the file is missing or is no database.</summary>
        Public Sub Open()
            Dim file As String = DataSource(ConnectionString)
            If Not Global.System.IO.File.Exists(file) Then
                Throw New Global.System.IO.FileNotFoundException("Could not find file '" & file & "'.", file)
            End If
            Db = New SqliteConnection("Data Source=" & file & ";Version=3")
            Db.Open()
            Try
                Using check As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", Db)
                    check.ExecuteScalar()
                End Using
            Catch
                Close()
                Throw
            End Try
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then
                Db.Close()
                Db = Nothing
            End If
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Db.BeginTransaction())
        End Function

        ''' <summary>The Data Source of a Jet connection string as a Linux path.</summary>
        Friend Shared Function DataSource(ByVal cs As String) As String
            For Each part As String In cs.Split(";"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq > 0 AndAlso part.Substring(0, eq).Trim().ToLowerInvariant() = "data source" Then
                    Return part.Substring(eq + 1).Trim().Replace("\"c, "/"c)
                End If
            Next
            Throw New ArgumentException("No Data Source in the connection string.")
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly Command As SqliteCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Command = New SqliteCommand(sql, connection.Db)
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection, ByVal transaction As OleDbTransaction)
            Command = New SqliteCommand(sql, connection.Db, transaction.Tx)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Command.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Tx As SqliteTransaction

        Friend Sub New(ByVal tx As SqliteTransaction)
            Me.Tx = tx
        End Sub

        Public Sub Commit()
            Tx.Commit()
        End Sub

        Public Sub Rollback()
            Tx.Rollback()
        End Sub
    End Class

    ''' <summary>
    ''' Reads by column ordinal. Dates are stored as the text the programs write, Format(d, ""), and
    ''' read back in the same culture; booleans are stored as SQLite's TRUE and FALSE, 1 and 0.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.Reader = reader
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Function GetString(ByVal i As Integer) As String
            Return Convert.ToString(Reader.GetValue(i))
        End Function

        Public Function GetBoolean(ByVal i As Integer) As Boolean
            Return Convert.ToInt64(Reader.GetValue(i)) <> 0
        End Function

        Public Function GetInt32(ByVal i As Integer) As Integer
            Return Convert.ToInt32(Reader.GetValue(i))
        End Function

        Public Function GetDateTime(ByVal i As Integer) As DateTime
            Return DateTime.Parse(Convert.ToString(Reader.GetValue(i)))
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean
            Return Reader.IsDBNull(i)
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class

End Namespace
