' Stands in for System.Data.OleDb.OleDbDataReader (not in Mono): a Mono.Data.Sqlite reader, read by column index.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbDataReader
        Private ReadOnly Connection As OleDbConnection
        Private ReadOnly Command As SqliteCommand
        Private ReadOnly Inner As SqliteDataReader

        Friend Sub New(connection As OleDbConnection, command As SqliteCommand)
            Me.Connection = connection
            Me.Command = command
            Inner = command.ExecuteReader()
            connection.Readers.Add(Me)
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property

        ''' <summary>
        ''' Only this indexer by ordinal exists here; OleDbDataReader also takes a column name.
        ''' </summary>
        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Inner.GetValue(ordinal)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Inner.IsClosed
            End Get
        End Property

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public Function GetValue(ordinal As Integer) As Object
            Return Inner.GetValue(ordinal)
        End Function

        Public Sub Close()
            Inner.Close()
            Command.Dispose()
            Connection.Readers.Remove(Me)
        End Sub
    End Class
End Namespace
