' Stands in for ADODB (Microsoft ActiveX Data Objects, COM; not on Mono): a connection and a read-only recordset
' on the OleDb stand-in (stubs/OleDb). A recordset holds all its rows once opened; the Excel stand-in's
' Range.CopyFromRecordset reads them through GetRows.
Imports System.Data.OleDb

Namespace Global.ADODB
    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Friend ReadOnly Inner As New OleDbConnection

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Inner.Inner Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' As in ADO, a non-empty connectionString replaces ConnectionString; Jet needs no user or password.
        ''' </summary>
        Public Sub Open(connectionString As String, userID As String, password As String)
            If connectionString <> "" Then Me.ConnectionString = connectionString
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly Table As New DataTable

        Public Sub Open(source As String, activeConnection As Connection)
            Using da As New OleDbDataAdapter(source, activeConnection.Inner)
                da.Fill(Table)
            End Using
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Table.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' All rows as ADO gives them: indexed (field, row); a Null field is DBNull.Value.
        ''' </summary>
        Public Function GetRows() As Object(,)
            Dim result(Table.Columns.Count - 1, Table.Rows.Count - 1) As Object
            For r As Integer = 0 To Table.Rows.Count - 1
                For f As Integer = 0 To Table.Columns.Count - 1
                    result(f, r) = Table.Rows(r)(f)
                Next
            Next
            Return result
        End Function

        Public Sub Close()
            Table.Clear()
        End Sub
    End Class
End Namespace
