' Stand-in for ADOX, the COM library fwWatcher's LogFileMake makes the log database with: only the
' members the programs call. Catalog.Create makes an empty SQLite database file and Tables.Append
' creates the table in it, its columns in order, NOT NULL unless marked adColNullable.
Imports System.Data.OleDb
Imports Mono.Data.Sqlite

Namespace ADOX

    ''' <summary>ADO's values for the types the programs use.</summary>
    Public Enum DataTypeEnum
        adInteger = 3
        adDate = 7
        adBoolean = 11
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Enum ColumnAttributesEnum
        adColFixed = 1
        adColNullable = 2
    End Enum

    Public Class Catalog
        Friend File As String
        Public ReadOnly Property Tables As New Tables(Me)

        ''' <summary>Fails when the file already exists, as ADOX's does.</summary>
        Public Sub Create(ByVal connectionString As String)
            Dim path As String = OleDbConnection.DataSource(connectionString)
            If Global.System.IO.File.Exists(path) Then
                Throw New Global.System.IO.IOException("Database already exists.")
            End If
            SqliteConnection.CreateFile(path)
            File = path
        End Sub
    End Class

    Public Class Tables
        Private ReadOnly Catalog As Catalog

        Friend Sub New(ByVal catalog As Catalog)
            Me.Catalog = catalog
        End Sub

        Public Sub Append(ByVal table As Table)
            Dim cols As New List(Of String)
            For Each c As Column In table.Columns.Items
                ' Dates stay the text the programs write; see OleDbDataReader.
                Dim type As String = If(c.Type = DataTypeEnum.adInteger OrElse c.Type = DataTypeEnum.adBoolean, "INTEGER", "TEXT")
                cols.Add("[" & c.Name & "] " & type & If(c.Attributes And ColumnAttributesEnum.adColNullable, "", " NOT NULL"))
            Next
            Dim cn As New OleDbConnection("Data Source=" & Catalog.File)
            cn.Open()
            Try
                Call New OleDbCommand("CREATE TABLE [" & table.Name & "] (" & String.Join(", ", cols) & ")", cn).ExecuteNonQuery()
            Finally
                cn.Close()
            End Try
        End Sub

        Public Sub Refresh()
        End Sub
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Columns
        Friend ReadOnly Items As New List(Of Column)

        Public Sub Append(ByVal name As String, ByVal type As DataTypeEnum, ByVal definedSize As Integer)
            Items.Add(New Column With {.Name = name, .Type = type})
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Column
            Get
                Return Items.Find(Function(c) c.Name = name)
            End Get
        End Property
    End Class

    Public Class Column
        Friend Name As String
        Friend Type As DataTypeEnum
        Public Property Attributes As ColumnAttributesEnum
    End Class

End Namespace
