' Stands in for System.Data.OleDb.OleDbTransaction (not in Mono): a SQLite transaction. SQLite transactions belong to
' the connection, so every command on it takes part, whether or not its Transaction is set.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbTransaction
        Private ReadOnly Inner As SqliteTransaction
        Private ReadOnly Owner As OleDbConnection

        Friend Sub New(owner As OleDbConnection, inner As SqliteTransaction)
            Me.Owner = owner
            Me.Inner = inner
        End Sub

        ''' <summary>The connection, or Nothing once the transaction is committed or rolled back.</summary>
        Public ReadOnly Property Connection As OleDbConnection
            Get
                Return If(Inner.Connection Is Nothing, Nothing, Owner)
            End Get
        End Property

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class
End Namespace
