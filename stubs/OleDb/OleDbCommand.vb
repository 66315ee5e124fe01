' Stands in for System.Data.OleDb.OleDbCommand and its parameters (not in Mono): the Jet SQL is translated
' (JetSql.Translate) and run as a Mono.Data.Sqlite command. Parameters bind by position, as with OLE DB.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        ''' <summary>
        ''' Build never reads this, so a command runs without its connection's pending transaction
        ''' set, unlike OleDbCommand, which then throws InvalidOperationException.
        ''' </summary>
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Friend Function Build() As SqliteCommand
            Dim sql As String = JetSql.Translate(CommandText)
            Dim cmd As New SqliteCommand(sql, Connection.Inner)
            Dim types As List(Of String) = If(Parameters.Values.Count > 0, JetSql.InsertColumnTypes(sql, Connection.Inner), Nothing)
            For i As Integer = 0 To Parameters.Values.Count - 1
                Dim value As Object = Parameters.Values(i)
                If types IsNot Nothing AndAlso i < types.Count Then value = JetSql.ToColumnType(value, types(i))
                ' "?" is OLE DB's nameless marker; two parameters of one name would bind one value.
                cmd.Parameters.Add(New SqliteParameter(If(Parameters.Names(i) = "?", Nothing, Parameters.Names(i)), value))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Build()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = Build()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Connection, Build())
        End Function

        ''' <summary>
        ''' Does nothing here; each Execute call builds its own SqliteCommand and disposes it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(parameterName As String, value As Object)
            Names.Add(parameterName)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Names.Clear()
            Values.Clear()
        End Sub
    End Class
End Namespace
