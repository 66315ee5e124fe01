' Stands in for System.Data.OleDb.OleDbConnection (Microsoft Jet 4.0 OLE DB provider, not in Mono): the .mdb named
' by Data Source is opened as a SQLite file through Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable

        Friend Inner As SqliteConnection
        ' Readers left open would keep the file open after Close; like Jet, closing the connection closes them.
        Friend ReadOnly Readers As New List(Of OleDbDataReader)

        ''' <summary>
        ''' Read only by Open, so a string for another Jet driver (dBASE, Excel) can be kept without error.
        ''' </summary>
        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            Inner = New SqliteConnection(JetSql.SqliteConnectionString(ConnectionString))
            Inner.Open()
        End Sub

        Public Sub Close()
            For Each reader As OleDbDataReader In Readers.ToArray()
                reader.Close()
            Next
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Me, Inner.BeginTransaction())
        End Function

        Public Function BeginTransaction(isolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Me, Inner.BeginTransaction(isolationLevel))
        End Function

        ''' <summary>
        ''' The callers ask only for the tables (restriction TABLE_TYPE = "TABLE") and read TABLE_NAME.
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim table As New DataTable
            Using cmd As New SqliteCommand("SELECT name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!'", Inner), da As New SqliteDataAdapter(cmd)
                da.Fill(table)
            End Using
            Return table
        End Function
    End Class
End Namespace
