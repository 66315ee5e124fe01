' Stands in for System.Data.OleDb.OleDbDataAdapter (not in Mono): fills through a Mono.Data.Sqlite adapter, so
' column types follow the declared SQLite types (DOUBLE → Double, TEXT → String, DATETIME → DateTime, BIT → Boolean).
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Using cmd As SqliteCommand = SelectCommand.Build(), da As New SqliteDataAdapter(cmd)
                Return da.Fill(dataTable)
            End Using
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Using cmd As SqliteCommand = SelectCommand.Build(), da As New SqliteDataAdapter(cmd)
                Return da.Fill(dataSet, srcTable)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
