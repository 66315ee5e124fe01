' Stands in for System.Data.OleDb.OleDbTransaction (not in Mono): a SQLite transaction. SQLite transactions belong to
' the connection, so every command on it takes part, whether or not its Transaction is set.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbTransaction
        Private ReadOnly Inner As SqliteTransaction

        Friend Sub New(inner As SqliteTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class
End Namespace
