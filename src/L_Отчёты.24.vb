' Builds the 15-ГЛР forestry-level Excel report from the Данные_15ГЛР table, either for one
' forestry or, when the forestry code is "*", one workbook per forestry recorded for the subject.
' An OleDb connection supplies header names and per-activity sums, and Excel is driven through
' late-bound automation. Each workbook is a fresh copy of a shared template: filled, protected,
' then saved under a dated subfolder of Выходные_документы. rdr, myWB and myWS are not declared
' here, so they are shared with other code rather than local. Both branches end by quitting Excel
' and calling KillEXCEL_V, and the Catch block repeats that cleanup before showing the error.
Partial Module L_Отчёты

    ''' <summary>
    ''' mySub is a subject code and myLesn a forestry code or "*". Empty arguments are only rejected
    ''' after the template check and folder creation have already run.
    ''' </summary>
    Public Sub L_Форма_15_лесн(ByVal mySub As String, ByVal myLesn As String) 'Форма 15-ГЛР
        'Рекультивация нарушенных земель (мероприятий) в разрезе лесничеств.
        Dim conn As New OleDb.OleDbConnection
        ' strConnBD is a format string, and strBD fills its placeholder.
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()
        Try
            Dim strS As String = ""
            Dim i_ As Integer = 14
            Dim I_Обход_Обв As Integer = 1

            Dim кол As Integer
            Dim Shablon_GLR As String

            Dim myKOD As String

            Dim myCommand As New OleDb.OleDbCommand

            Dim s2 As String = ""
            Dim myName As String = ""
            Dim path As String = System.IO.Directory.GetCurrentDirectory()

            ' The template is looked up under the current working directory, so the result depends
            ' on where the process was started from.
            Shablon_GLR = path & "\Шаблоны\" & Shablon_GLR_lesn
            ' Dir returns an empty string when nothing matches, and VB treats that as equal to
            ' Nothing. The connection is already open, so it is closed before leaving.
            If Dir(Shablon_GLR, FileAttribute.Normal) = Nothing Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                conn.Close()
                Exit Sub
            End If

            'Создание папки для выходных документов если её нет
            L_СозданиеПапки()

            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            Dim myApp As Object
            'Поиск субъектов (если нужно)
            '-----------------------------------------------------------------------------------------
            myApp = CreateObject("Excel.Application")

            If myLesn = "*" Then 'для всех лесничеств одного субъекта

                strS = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ" _
                        & " FROM Словарь_СубъектовРФ " _
                        & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                myCommand = New OleDb.OleDbCommand(strS, conn)
                myCommand.Parameters.AddWithValue("@sub", mySub)
                ' Only the first row is used. If the subject code is unknown, s2 stays "" and the
                ' subject cell is left blank.
                rdr = myCommand.ExecuteReader()

                While rdr.Read
                    s2 = rdr.Item(0)
                    Exit While
                End While
                rdr.Close()

                L_Выполнение_ПБ.Show()
                ' The join matches on both forestry and subject codes, so a forestry without a
                ' dictionary entry gets no workbook. DISTINCT gives one row per forestry.
                strS = "SELECT distinct Данные_15ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " _
                        & " FROM Данные_15ГЛР INNER JOIN Словарь_Лесничеств" _
                        & " ON (Данные_15ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества)" _
                        & " AND (Данные_15ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " _
                        & " WHERE (((Данные_15ГЛР.КодСубъектаРФ)=?));"
                кол = 0
                myCommand = New OleDb.OleDbCommand(strS, conn)
                myCommand.Parameters.AddWithValue("@sub", mySub)
                rdr = myCommand.ExecuteReader()
                While rdr.Read
                    кол = кол + 1
                End While
                rdr.Close()

                ' The query runs a second time because the counting pass consumed the forward-only
                ' reader.
                myCommand = New OleDb.OleDbCommand(strS, conn)
                myCommand.Parameters.AddWithValue("@sub", mySub)
                rdr = myCommand.ExecuteReader()

                While rdr.Read

                    myWB = myApp.Workbooks.Open(filename:=Shablon_GLR)
                    myWS = myApp.ActiveWorkbook.Sheets("15-ГЛР_лесничество")
                    myWS.select()
                    ' The sheet is unprotected for writing and protected again once CFRXLOut has
                    ' run.
                    myWS.UNPROTECT()

                    'субъект
                    myWS.cells(10, 2).value = s2
                    'Лесничество
                    myWS.cells(12, 2).value = rdr.Item(1)
                    'период отчёта
                    myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text
                    'Заполнение значениями из БД (табл.)
                    strS = "SELECT Sum(Данные_15ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], " _
                        & "Sum(Данные_15ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], " _
                        & "Sum(Данные_15ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица] " _
                        & "  FROM Сп_ВидыМероприятий_15 LEFT JOIN (SELECT Данные_15ГЛР.ОбъёмУстан, Данные_15ГЛР.ОбъёмВыполнение, " _
                        & "Данные_15ГЛР.КодВидыМероприятий, Данные_15ГЛР.ОбъёмВыполнениеЛица " _
                        & " FROM Данные_15ГЛР " _
                        & " WHERE (((Данные_15ГЛР.КодЛесничества)='" & Replace(rdr.Item(0) & "", "'", "''") & "') AND ((Данные_15ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'))) as Данные_15ГЛР_1 " _
                        & "ON Сп_ВидыМероприятий_15.КодВидыМероприятий = Данные_15ГЛР_1.КодВидыМероприятий " _
                        & " GROUP BY Сп_ВидыМероприятий_15.КодВидыМероприятий, Сп_ВидыМероприятий_15.Наименование, Сп_ВидыМероприятий_15.Выход " _
                        & " HAVING(((Сп_ВидыМероприятий_15.Выход) <> 0)) " _
                        & " ORDER BY Сп_ВидыМероприятий_15.КодВидыМероприятий;"

                    ' The single-forestry branch passes the same start arguments, 18 and 4, so
                    ' both paths fill the sheet alike.
                    CFRXLOut(myWS, strS, 18, 4)

                    myWS.PROTECT()

                    Dim strДата As String, myPath_2

                    ' Month and day are not zero-padded, so month 3 gives "3", not "03". The
                    ' folder name has to match the one in the final message.
                    strДата = Year(Now()) & "_" & Month(Now()) & "_" & Microsoft.VisualBasic.Day(Now())

                    ' With ООПТ_МО_Или_Нет empty, forestry X and period P, the name is
                    ' 15_ГЛР_X_P.xls; with ООПТ_МО_Или_Нет set to A, it becomes 15_ГЛР_A_X_P.xls.
                    myPath_2 = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & strДата & "\15_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Trim(Кавычки(rdr.Item(1))) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' A path over 255 characters is reported and skipped. The workbook is still
                    ' closed unsaved and the loop moves on to the next forestry.
                    If Len(myPath_2) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        ' An existing file of the same name is deleted first, so SaveAs always
                        ' writes a new file.
                        If Dir(myPath_2, FileAttribute.Normal) <> Nothing Then Kill(myPath_2)
                        myWB.SaveAs(Filename:=myPath_2)
                    End If

                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing

                End While
                L_Выполнение_ПБ.Close()
            Else

                ' In this branch the template is opened once, for the requested forestry only.
                myWB = myApp.Workbooks.Open(filename:=Shablon_GLR)
                myWS = myApp.ActiveWorkbook.Sheets("15-ГЛР_лесничество")
                myWS.select()
                myWS.UNPROTECT()

                strS = "Select Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " _
                & " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств " _
                & "On Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " _
                & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                ' OleDb binds ? markers by position, so the AddWithValue order (subject, then
                ' forestry) must match the WHERE clause; the @ names play no part in binding.
                myCommand = New OleDb.OleDbCommand(strS, conn)
                myCommand.Parameters.AddWithValue("@sub", mySub)
                myCommand.Parameters.AddWithValue("@lesn", myLesn)
                rdr = myCommand.ExecuteReader()
                ' If the pair is not found, both names stay "". The header cells are then blank
                ' and the file name loses its forestry part.
                While rdr.Read
                    s2 = rdr.Item(0)
                    myName = rdr.Item(1)
                    Exit While
                End While
                L_Выполнение_ПБ.Show()
                rdr.Close()

                'субъект
                myWS.cells(10, 2).value = s2
                'Лесничество
                myWS.cells(12, 2).value = myName
                'период отчёта
                myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text

                ' The progress label shows which forestry is being filled.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по " & vbNewLine &
                myName
                strS = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"
                myCommand = New OleDb.OleDbCommand(strS, conn)
                rdr = myCommand.ExecuteReader()
                myWS = myApp.ActiveWorkbook.Sheets("15-ГЛР_лесничество")
                myWS.select()
                'Заполнение значениями из БД (табл.)
                strS = "SELECT Sum(Данные_15ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], " _
                    & "Sum(Данные_15ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], " _
                    & "Sum(Данные_15ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица] " _
                    & " FROM Сп_ВидыМероприятий_15 LEFT JOIN (SELECT Данные_15ГЛР.ОбъёмУстан, Данные_15ГЛР.ОбъёмВыполнение, " _
                    & "Данные_15ГЛР.КодВидыМероприятий, Данные_15ГЛР.ОбъёмВыполнениеЛица " _
                    & " FROM Данные_15ГЛР " _
                    & " WHERE (((Данные_15ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') AND ((Данные_15ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'))) as Данные_15ГЛР_1 " _
                    & "ON Сп_ВидыМероприятий_15.КодВидыМероприятий = Данные_15ГЛР_1.КодВидыМероприятий " _
                    & " GROUP BY Сп_ВидыМероприятий_15.КодВидыМероприятий, Сп_ВидыМероприятий_15.Наименование, Сп_ВидыМероприятий_15.Выход " _
                    & " HAVING(((Сп_ВидыМероприятий_15.Выход) <> 0)) " _
                    & " ORDER BY Сп_ВидыМероприятий_15.КодВидыМероприятий;"

                CFRXLOut(myWS, strS, 18, 4)

                myWS.PROTECT()

                Dim strДата As String, myPath_2

                strДата = Year(Now()) & "_" & Month(Now()) & "_" & Microsoft.VisualBasic.Day(Now())

                myPath_2 = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & strДата & "\15_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Trim(Кавычки(myName)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                If Dir(myPath_2, FileAttribute.Normal) <> Nothing Then Kill(myPath_2)
                myWB.SaveAs(Filename:=myPath_2)

                myWB.close()
                myWS = Nothing
                myWB = Nothing

                L_Выполнение_ПБ.Close()
            End If

            ' Quitting through the automation object comes first; KillEXCEL_V(True) is then called
            ' on top of it.
            myApp.quit() 'выход из Excel-lite !!!
            myApp = Nothing
            KillEXCEL_V(True)

            conn.Close()
            ' The folder named here is rebuilt from the clock in the same year_month_day form as
            ' the save path.
            MsgBox("Файлы сохранены в папку " & System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & Year(Now()) & "_" & Month(Now()) & "_" & Microsoft.VisualBasic.Day(Now()))

        Catch ex As Exception
            ' The progress form is closed even if the error came before Show. Excel is not quit
            ' through myApp on this path; only KillEXCEL_V(True) is called.
            conn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub
End Module
