' Stand-in for the SQL Server OLE DB provider and the server behind it, which can't be had here
' (Mono's System.Data.OleDb is not implemented). It hands the work to SQLite through
' Mono.Data.Sqlite. The types sit in DalsaRa, the program's root namespace, so its own names bind
' to them before System.Data.OleDb. Data Source names a folder that stands for the server; Initial
' Catalog names the database file <folder>/<catalog>.db, and each <folder>/<catalog>.<schema>.db
' is attached under its schema name. Other keys are ignored.
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace DalsaRa

    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub Open()
            Dim keys As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim folder As String = If(keys.ContainsKey("Data Source"), keys("Data Source").ToString(), "")
            Dim catalog As String = If(keys.ContainsKey("Initial Catalog"), keys("Initial Catalog").ToString(), "")
            Dim file As New SqliteConnectionStringBuilder With {.DataSource = Path.Combine(folder, catalog & ".db"), .FailIfMissing = True}

            Sqlite = New SqliteConnection(file.ConnectionString)
            Sqlite.Open()
            For Each schemaFile In Directory.GetFiles(If(folder = "", ".", folder), catalog & ".*.db")
                Dim schema As String = Path.GetFileNameWithoutExtension(schemaFile).Substring(catalog.Length + 1)
                Using attach As New SqliteCommand("ATTACH DATABASE ? AS [" & schema & "]", Sqlite)
                    attach.Parameters.Add(New SqliteParameter With {.Value = schemaFile})
                    attach.ExecuteNonQuery()
                End Using
            Next
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    ''' <summary>
    ''' Values bind to the ? markers by position; their names are ignored, as OLE DB ignores them.
    ''' </summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(name As String, value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Private Function Prepare() As SqliteCommand
            Dim cmd As New SqliteCommand(CommandText, Connection.Sqlite)
            For Each value In Parameters.Values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            Return cmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader())
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd = Prepare()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class OleDbDataReader
        Friend ReadOnly Rows As DbDataReader

        Friend Sub New(rows As DbDataReader)
            Me.Rows = rows
        End Sub

        Public Function Read() As Boolean
            Return Rows.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Rows(name)
            End Get
        End Property

        Public Sub Close()
            Rows.Close()
        End Sub

    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        Public Function Fill(table As DataTable) As Integer
            Dim reader = SelectCommand.ExecuteReader()
            table.Load(reader.Rows)
            reader.Close()
            Return table.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
