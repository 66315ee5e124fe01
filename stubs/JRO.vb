' Stands in for JRO (Microsoft Jet and Replication Objects, COM; not on Mono): compacting the SQLite file that
' stands in for the .mdb.
Imports System.Data.OleDb
Imports Mono.Data.Sqlite

Namespace Global.JRO
    Public Class JetEngine
        ''' <summary>
        ''' Writes a compacted copy of the source database to the destination file (which must not exist yet).
        ''' Mono.Data.Sqlite does not pool connections and OleDbConnection.Close closes its readers, so no handle of
        ''' the program keeps the source open when the caller copies the result back.
        ''' </summary>
        Public Sub CompactDatabase(sourceConnection As String, destConnection As String)
            Using cn As New SqliteConnection(JetSql.SqliteConnectionString(sourceConnection))
                cn.Open()
                Using cmd As New SqliteCommand("VACUUM INTO ?", cn)
                    cmd.Parameters.Add(New SqliteParameter With {.Value = JetSql.DataSource(destConnection)})
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class
End Namespace
