' Helpers for late-bound Excel worksheets and an OLE DB or ADO database: they read query results,
' paste recordsets into sheets, and format cell ranges with bold text, crosses, zeros, borders and
' row numbers. Other helpers read the machine and user name, build dated output folders under the
' current directory, and end running Excel processes. The database helpers open and close the
' shared connection `cn` themselves on each call, using the connection string held in `strConnBD`.
Imports System.Data.OleDb
Imports ADODB
Module L_program
    Public mySQL As String  'Переменная для хранения sql запросов
    Public myCommand As New OleDbCommand()
    ''' <summary>
    ''' Get_Column declares its own local reader with this name, so it never reads or writes this
    ''' module-level field.
    ''' </summary>
    Public rdr As OleDbDataReader 'Получаем столбец
    Public Function Get_Column(ByVal kol As Integer) As String
        Dim str As String = ""
        Try
            Dim strNameTable As String = ""
            cn.ConnectionString = strConnBD
            cn.Open()
            Dim cmd As New OleDb.OleDbCommand(strNameTable, cn)
            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
            ' Each row overwrites str, so the value returned is the column at index kol from the
            ' last row read, or "" when there are no rows.
            While rdr.Read
                str = rdr.Item(kol)
            End While
            cn.Close()
            Return str
        Catch ex As Exception
            ' On an exception the connection is closed and the message is shown, and the function
            ' then returns Nothing instead of a string.
            cn.Close()
            MsgBox(ex.Message)
        End Try
    End Function
    Sub СтрокаЖирно(ByVal myWS As Object, ByVal myRow As Integer, ByVal myStr1 As Integer, ByVal myStr2 As Integer)
        Dim myRange = myWS.range(myWS.cells(myRow, myStr1), myWS.cells(myRow, myStr2))
        myRange.Font.Bold = True
    End Sub

    Sub Кресты(ByVal myWS As Object, ByVal myRow1 As Integer, ByVal myRow2 As Integer, ByVal myStr1 As Integer, ByVal myStr2 As Integer)

        myWS.select()

        Dim myRange = myWS.range(myWS.cells(myRow1, myStr1), myWS.cells(myRow2, myStr2))
        ' Every cell in the rectangle gets the literal text x, and is then centered both
        ' horizontally and vertically (-4108 is Excel's center constant).
        myRange.FormulaR1C1 = "x"

        Dim myRange1 = myWS.range(myWS.cells(myRow1, myStr1), myWS.cells(myRow2, myStr2))
        myRange1.HorizontalAlignment = -4108

        Dim myRange2 = myWS.range(myWS.cells(myRow1, myStr1), myWS.cells(myRow2, myStr2))
        myRange2.VerticalAlignment = -4108
    End Sub
    Sub УбратьНули(ByVal myWS As Object, ByVal myRow1 As Integer, ByVal myRow2 As Integer, ByVal myStr1 As Integer, ByVal myStr2 As Integer)

        myWS.select
        Dim i, j As Integer
        For i = myRow1 To myRow2
            For j = myStr1 To myStr2
                ' An empty cell also compares equal to 0 under late binding, so it is set to "" as
                ' well.
                If myWS.Cells(i,j).value = 0 Then
                    myWS.Cells(i,j).value = ""
                End If
            Next j
        Next i
    End Sub
    Sub Нули(ByVal myWS As Object, ByVal myRow1 As Integer, ByVal myRow2 As Integer, ByVal myStr1 As Integer, ByVal myStr2 As Integer)

        myWS.select
        Dim i, j As Integer
        For i = myRow1 To myRow2
            ' Whether a row is filled with zeros depends only on column 2: when it is empty,
            ' columns myStr1 to myStr2 of that row are set to 0.
            If myWS.Cells(i,2).value = Nothing Then
                For j = myStr1 To myStr2
                    myWS.Cells(i,j).value = 0
                Next j
            End If
        Next i
    End Sub
    Sub Сетка(ByVal myWS As Object, ByVal myRow1 As Integer, ByVal myStr1 As Integer, ByVal myRow2 As Integer, ByVal myStr2 As Integer)
        Try
            myWS.select
            Dim myRange = myWS.Range(myWS.Cells(myRow1,myStr1),myWS.Cells(myRow2,myStr2))
            myRange.Select()

            'Рисуем границы
            With myRange.Borders(7)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myRange.Borders(8)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myRange.Borders(9)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myRange.Borders(10)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myRange.Borders(11)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myRange.Borders(12)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With

            'сняли выделение
            myWS.Cells(myRow1,myStr1).Select()
        Catch ex As Exception
        End Try
    End Sub
    Public Function ComputerName() As String
        Dim objNet As Object
        ' The Windows Script Host network object reports the NetBIOS computer name; UserName below
        ' uses the same object for the logged-on user.
        objNet = CreateObject("WScript.Network")
        ComputerName = objNet.ComputerName
    End Function
    Public Function UserName() As String
        Dim objNet As Object
        objNet = CreateObject("WScript.Network")
        UserName = objNet.UserName
    End Function
    Public Function CFRXLOut(ByVal myWS As Object, ByVal sql As String, ByVal myRow As Integer, ByVal myCol As Integer)
        CFRXLOut = True
        Dim cn As ADODB.Connection

        cn = New ADODB.Connection
        Try
            If sql <> "" Then
                'Открываем Соединение
                cn.ConnectionString = String.Format(strConnBD, strBD)
                cn.Open("", "", "")

                'Создаем объект Recordset и открываем его
                Dim rs As New ADODB.Recordset
                rs.Open(sql, cn)

                'Добавляем таблицу в лист Excel
                If rs.RecordCount <> 0 Then
                    ' CopyFromRecordset writes all rows starting at this cell and spreading down
                    ' and to the right; column headers are not written.
                    myWS.Cells(myRow, myCol).CopyFromRecordset(rs)
                End If

                'Закрываем соединение с базой данных
                rs.Close()
                cn.Close()
            End If
        Catch ex As Exception
            ' The return value is True unless an exception occurs, and an empty sql string does
            ' nothing and still returns True.
            CFRXLOut = False
            If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
            MsgBox(ex.Message)
        End Try
    End Function
    Public Sub Нумерация(ByVal myWS As Object, ByVal myRow As Integer, ByVal myCol As Integer)
        Dim i As Integer
        i = 0
        ' The loop stops at the first row whose right-hand neighbour is empty, so the numbered
        ' block must have no gaps.
        While myWS.cells(myRow + i, myCol + 1).value IsNot Nothing
            ' The formula subtracts 13 from the row of the cell to the right, so the cell in row
            ' 14 shows 1 and the one in row 15 shows 2.
            myWS.cells(myRow + i, myCol).value = "=ROW(RC[1])-13"
            i += 1
        End While
    End Sub
    Sub ФорматированиеФайла_QueryTables(ByVal myWS As Object, ByVal Row_1 As Integer, ByVal Col_1 As Integer)
        Try
            myWS.Range(myWS.cells(20, 1), myWS.cells(20, Col_1)).Copy
            ' Paste type -4122 copies only formats, so rows 21 to Row_1 take the look of row 20
            ' and keep their values.
            myWS.Range(myWS.cells(21, 1), myWS.cells(Row_1, Col_1)).PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
            myWS.Range("A1").Select
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Function Кавычки(ByVal myText As String)
        Dim Массив() As String
        Dim i As Long
        Dim myLen As Integer
        myLen = Len(myText)
        ' The array is used from index 1 to match Mid's 1-based positions, so index 0 stays
        ' unused.
        ReDim Массив(myLen)
        For i = 1 To myLen
            Массив(i) = Mid(myText, i, 1)
        Next i
        Кавычки = ""
        For i = 1 To myLen
            ' Every double quote and period is dropped; for example a."b" becomes ab.
            If Массив(i) <> """" And Массив(i) <> "." Then
                Кавычки = Кавычки & Массив(i)
            End If
        Next i
    End Function
    Public Sub L_СозданиеПапки()
        'Создаем рабочую папку
        Dim SaveAs As String
        Dim Ответ As Integer
        Dim currentPath As String = IO.Directory.GetCurrentDirectory()
        If Dir(currentPath + "\Выходные_документы", vbDirectory) = "" Then
            MkDir(currentPath + "\Выходные_документы")
        End If

        ' The date folder name has no leading zeros, so month 3 and day 5 give a name ending in
        ' _3_5.
        Dim NamePath As String = CStr(Year(Now())) + "_" + CStr(Month(Now())) + "_" + CStr(DateAndTime.Day(Now()))
        SaveAs = Dir(currentPath + "\Выходные_документы\" + NamePath, vbDirectory) 'Проверяем, существует ли уже текущая папка с таким названием
        If SaveAs = vbNullString Then
            MkDir(currentPath + "\Выходные_документы\" + NamePath)
        Else
            Select Case Ответ
                Case 6
                Case 7
                    MsgBox("Операция прервана пользователем.")
            End Select
        End If
    End Sub
    Public Sub L_СозданиеПодпапки(nameFolder As String)
        ' The main output folder is ensured first, then nameFolder is created only when Dir finds
        ' nothing at that path.
        L_СозданиеПапки()
        Dim SaveAs As String
        Dim currentPath As String = IO.Directory.GetCurrentDirectory() + CStr(Year(Now())) + "_" + CStr(Month(Now())) + "_" + CStr(DateAndTime.Day(Now()))
        SaveAs = Dir(currentPath + "\" + nameFolder, vbDirectory) 'Проверяем, существует ли уже текущая папка с таким названием
        If SaveAs <> vbNullString Then
        Else
            MkDir(currentPath + "\" + nameFolder)
        End If
    End Sub
    Public Sub KillKillEXCEL()
        Dim Processes() As Process
        Processes = Process.GetProcessesByName("Excel")
        For Each P In Processes
            P.Kill()
        Next
    End Sub
    Public Sub KillEXCEL_V(ByVal flag As Boolean) 'Процедура закрывает все процессы по EXCEL без сохранения

        Dim Processes() As Process
        Processes = Process.GetProcessesByName("Excel")
        For Each P In Processes
            On Error Resume Next
            If flag = False Then
                ' Because flag is passed ByVal, the warning is shown at most once per call, and
                ' only when an Excel process exists; the caller's variable is not changed.
                MsgBox("Перед продолжением работы сохраните и закройте все открытые файлы Excel. Иначе они будут закрыты без сохранения!!! ")
                flag = True
            End If
            ' On Error Resume Next lets the loop go on when a process cannot be killed, for
            ' example if it has already exited.
            P.Kill()
        Next

    End Sub

End Module
