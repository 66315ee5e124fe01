' Builds the 16-ГЛР summary workbook for one subject code: it opens an Excel template through
' late-bound automation, fills it from the Access database and saves a copy in a per-day folder
' under Выходные_документы. Both methods run the same steps in order: open the OleDb connection,
' check the template and subject code, start Excel, look up the subject name, fill the header
' cells, hand a grouped sum query to CFRXLOut, protect the sheet, save, then close Excel and the
' connection. The first divides each sum by 1000 and rounds it to seven decimals; the second
' writes raw sums from its own template. The workbook, sheet and reader are held in myWB, myWS and
' rdr, which are declared outside these methods and so are shared with other code.
Partial Module L_Отчёты
    'Форма 16-ГЛР  Всё сразу, без разбивки по странице (последняя)
    Public Sub L_Форма_16_Свод(mySub As String)

        'Подключение через ADO.NET
        Dim myConn As New System.Data.OleDb.OleDbConnection()
        ' strBD is substituted into the format string strConnBD to give the connection string.
        myConn.ConnectionString = String.Format(strConnBD, strBD)
        myConn.Open()


        ' The connection is opened before Try, so each early Exit Sub below must close it itself,
        ' and the Catch block closes it on any error.
        Try
            Dim strSQL As String = ""
            Dim nnn As Integer = 19 - 5 '14
            Dim jjj As Integer = 1 'счетчик колонок таблицы-результата запроса
            Dim fileSh As String

            Dim cmd As New OleDb.OleDbCommand
            Dim objT1, objT2 As Object

            Dim strNAME_SUB As String = ""
            Dim strVid_md As String = ""

            Dim strMainDir As String = System.IO.Directory.GetCurrentDirectory

            ' The template path is resolved against the process's current directory, so it follows
            ' the working directory and not the executable's folder.
            fileSh = strMainDir & "\Шаблоны\" & Shablon_GLR_sub

            'проверка наличия шаблона
            If Dir$(fileSh) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                myConn.Close()
                Exit Sub
            End If

            L_СозданиеПапки()

            ' An empty subject code is rejected only after L_СозданиеПапки has run, but before
            ' Excel is started, so no Excel instance is left running.
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                myConn.Close()
                Exit Sub
            End If


            'Запуск приложения Excel
            Dim objXL1 = CreateObject("Excel.Application")
            objT1 = objXL1.Workbooks
            myWB = objT1.Open(filename:=fileSh)  'объявление переменной для книги
            myWS = objXL1.ActiveWorkbook.Sheets("16-ГЛР_суб")  'объявление переменной для листа
            ' The sheet is unprotected before the header and table are written and is protected
            ' again just before saving, so the saved copy is protected.
            myWS.UNPROTECT()

            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                      " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cmd = New OleDb.OleDbCommand(strSQL, myConn)
            ' OleDb binds parameters by position, so the "?" name is only a placeholder.
            cmd.Parameters.AddWithValue("?", mySub)
            rdr = cmd.ExecuteReader()
            ' Only the first matching row is used; if the code is not in Словарь_СубъектовРФ,
            ' strNAME_SUB stays empty and both the header and the file name get an empty name.
            While rdr.Read()
                strNAME_SUB = rdr.Item(0)

                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()  'отобразится прогресс-бар

            myWS.select
            ' Заполнение шапкм 
            myWS.cells(9, 2).value = strNAME_SUB
            ' Header cells: row 9, column 2 gets the subject name and row 7, column 2 gets the
            ' period text from the main form's combo box.
            myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text


            ' The query that follows LEFT JOINs the subject's rows to Сп_ВидыМероприятий_16, so
            ' every kind whose Выход is not 0 yields a row even without data. Each sum is divided
            ' by 1000 and rounded to 7 places; for example, 1234567 becomes 1234.567. UNION (not
            ' UNION ALL) removes duplicates, so each fixed code 20405, 20000, 20305 and 20205 adds
            ' one zero row however many rows the list table has. Only the three sums reach
            ' CFRXLOut, ordered by КодСтроки.
            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbNewLine & strNAME_SUB


            'выборка из подчиненных таблиц с Query-суммспре, в колонках выборки - Сумма (как в отчете)
            strSQL = "SELECT Запрос2.[Sum-ОбъёмУстан], " & _
                            "Запрос2.[Sum-ОбъёмВыполнение], Запрос2.[Sum-ОбъёмВыполнениеЛица] " & _
                            " FROM (SELECT Round(Sum(Данные_16ГЛР_1.ОбъёмУстан)/1000,7) AS [Sum-ОбъёмУстан], " & _
                            "Round(Sum(Данные_16ГЛР_1.ОбъёмВыполнение)/1000,7) AS [Sum-ОбъёмВыполнение], " & _
                            "Round(Sum(Данные_16ГЛР_1.ОбъёмВыполнениеЛица)/1000,7) AS [Sum-ОбъёмВыполнениеЛица], Сп_ВидыМероприятий_16.КодСтроки " & _
                            " FROM Сп_ВидыМероприятий_16 LEFT JOIN (SELECT Данные_16ГЛР.ОбъёмУстан, " & _
                            "Данные_16ГЛР.ОбъёмВыполнение, Данные_16ГЛР.ОбъёмВыполнениеЛица, Данные_16ГЛР.КодВидыМероприятий " & _
                            " FROM Данные_16ГЛР " & _
                            " WHERE (((Данные_16ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')))  AS Данные_16ГЛР_1 ON Сп_ВидыМероприятий_16.КодВидыМероприятий = Данные_16ГЛР_1.КодВидыМероприятий " & _
                            " GROUP BY Сп_ВидыМероприятий_16.КодСтроки, Сп_ВидыМероприятий_16.Наименование, " & _
                            "Сп_ВидыМероприятий_16.Выход  HAVING(((Сп_ВидыМероприятий_16.Выход) <> 0)) " & _
                            " UNION select 0,0,0, '20405' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20000' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20305' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20205' from Сп_ВидыМероприятий_16 " & _
                 " ORDER BY Сп_ВидыМероприятий_16.КодСтроки)  AS Запрос2 " & _
                 " ORDER BY Запрос2.КодСтроки;"

            'заполнение шаблона
            CFRXLOut(myWS, strSQL, 19, 4)

            myWS.PROTECT()
            Dim tecDate As Object, fname As String
            fname = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
            ' The folder name is year_month_day with no zero padding. The file name adds
            ' ООПТ_МО_Или_Нет plus an underscore only when it is not empty, then the name after
            ' Кавычки cut to 30 characters, then the period text.
            tecDate = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & fname & "\16_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_на подпись_" & Left(Кавычки(strNAME_SUB), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            'проверка длинны пути
            If Len(tecDate) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
                GoTo K
            End If
            ' Any earlier report with the same name is deleted first, so SaveAs never meets an
            ' existing file.
            If Dir$(tecDate) <> "" Then
                Kill(tecDate)
            End If

            myWB.SaveAs(Filename:=tecDate)
K:
            ' Closing with False discards pending changes; the template itself is never written,
            ' because the filled copy is saved under a new name or not at all.
            myWB.close(False)

            ' The sheet and workbook references are released before Quit.
            myWS = Nothing
            myWB = Nothing
            objXL1.quit()
            objXL1 = Nothing
            KillEXCEL_V(True)

            '********************************
            'завершение соединения с БД Access
            myConn.Close()

            L_Выполнение_ПБ.Close()  'закрывается прогресс-бар

        Catch ex As Exception
            ' On any error the connection and progress bar are closed and the message is shown;
            ' objXL1 is not quit here, and only KillEXCEL_V runs.
            myConn.Close()
            L_Выполнение_ПБ.Close()  'закрывается прогресс-бар
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub 'L_Форма_16_Свод()

   
 
    'Форма 16-ГЛР (Свод) неокурлённые значения - всё сразу
    Public Sub L_Форма_16_Свод_неокр(mySub As String)

        'Подключение через ADO.NET
        Dim myConn As New System.Data.OleDb.OleDbConnection()
        myConn.ConnectionString = String.Format(strConnBD, strBD)
        myConn.Open()
        Try
            Dim strSQL As String = ""
            Dim nnn As Integer = 19 - 5 '14
            Dim jjj As Integer = 1 'счетчик колонок таблицы-результата запроса
            Dim fileSh As String

            Dim cmd As New OleDb.OleDbCommand
            Dim objT1, objT2 As Object

            Dim strNAME_SUB As String = ""
            Dim strVid_md As String = ""

            Dim strMainDir As String = System.IO.Directory.GetCurrentDirectory
            Dim NameRep As String
            ' This variant uses its own fixed template name rather than Shablon_GLR_sub, but it
            ' reads the same sheet name, 16-ГЛР_суб.
            NameRep = "16-ГЛР_шаблон_суб_неокругл.xls"

            fileSh = strMainDir & "\Шаблоны\" & NameRep

            'проверка наличия шаблона
            If Dir$(fileSh) = "" Then
                MsgBox("В текущей директории не найден файл шаблона 16-ГЛР_шаблон_суб_неокругл" & NameRep)
                myConn.Close()
                Exit Sub
            End If

            L_СозданиеПапки()

            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                myConn.Close()
                Exit Sub
            End If


            'Запуск приложения Excel
            Dim objXL1 = CreateObject("Excel.Application")
            objT1 = objXL1.Workbooks
            myWB = objT1.Open(filename:=fileSh)  'объявление переменной для книги
            myWS = objXL1.ActiveWorkbook.Sheets("16-ГЛР_суб")  'объявление переменной для листа


            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                      " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cmd = New OleDb.OleDbCommand(strSQL, myConn)
            cmd.Parameters.AddWithValue("?", mySub)
            rdr = cmd.ExecuteReader()
            ' Same lookup as in L_Форма_16_Свод: the first row only, and an empty name if the code
            ' is unknown.
            While rdr.Read()
                strNAME_SUB = rdr.Item(0)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()  'отобразится прогресс-бар

            myWS.select
            ' Here the sheet is unprotected after selecting it; it must still happen before the
            ' header writes.
            myWS.UNPROTECT()

            ' Заполнение шапки
            myWS.cells(9, 2).value = strNAME_SUB 'Наименование субъекта
            myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text 'Отчетная дата


            ' The next query matches the one in L_Форма_16_Свод except that the sums are neither
            ' divided by 1000 nor rounded, so a sum of 1234567 reaches the sheet as 1234567.
            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbNewLine & strNAME_SUB


            ' таблица
            'выборка из подчиненных таблиц с Query-суммспре, в колонках выборки - Сумма (как в отчете)
            strSQL = "SELECT Запрос2.[Sum-ОбъёмУстан], " & _
                            "Запрос2.[Sum-ОбъёмВыполнение], Запрос2.[Sum-ОбъёмВыполнениеЛица] " & _
                            " FROM (SELECT Sum(Данные_16ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], " & _
                            "Sum(Данные_16ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], " & _
                            "Sum(Данные_16ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица], Сп_ВидыМероприятий_16.КодСтроки " & _
                            " FROM Сп_ВидыМероприятий_16 LEFT JOIN (SELECT Данные_16ГЛР.ОбъёмУстан, " & _
                            "Данные_16ГЛР.ОбъёмВыполнение, Данные_16ГЛР.ОбъёмВыполнениеЛица, Данные_16ГЛР.КодВидыМероприятий " & _
                            " FROM Данные_16ГЛР " & _
                            " WHERE (((Данные_16ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')))  AS Данные_16ГЛР_1 ON Сп_ВидыМероприятий_16.КодВидыМероприятий = Данные_16ГЛР_1.КодВидыМероприятий " & _
                            " GROUP BY Сп_ВидыМероприятий_16.КодСтроки, Сп_ВидыМероприятий_16.Наименование, " & _
                            "Сп_ВидыМероприятий_16.Выход  HAVING(((Сп_ВидыМероприятий_16.Выход) <> 0)) " & _
                            " UNION select 0,0,0, '20405' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20000' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20305' from Сп_ВидыМероприятий_16 " & _
                            " UNION select 0,0,0, '20205' from Сп_ВидыМероприятий_16 " & _
                 " ORDER BY Сп_ВидыМероприятий_16.КодСтроки)  AS Запрос2 " & _
                 " ORDER BY Запрос2.КодСтроки;"
            'заполнение шаблона
            CFRXLOut(myWS, strSQL, 19, 4)


            myWS.PROTECT()
            Dim tecDate As Object, fname As String
            fname = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
            ' The file name differs from the rounded report only by the "00_неокругл_" tag, so
            ' both reports for one subject and period can sit in the same day folder.
            tecDate = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & fname & "\16_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_неокругл_" & Left(Кавычки(strNAME_SUB), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            'проверка длинны пути
            If Len(tecDate) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
                GoTo K
            End If
            If Dir$(tecDate) <> "" Then
                Kill(tecDate)
            End If

            ' Save, close and cleanup follow the same order and the same 255-character rule as in
            ' L_Форма_16_Свод.
            myWB.SaveAs(Filename:=tecDate)
K:
            myWB.close(False)

            myWS = Nothing
            myWB = Nothing
            objXL1.quit()
            objXL1 = Nothing
            KillEXCEL_V(True)


            '********************************
            'завершение соединения с БД Access

            myConn.Close()



            L_Выполнение_ПБ.Close()  'закрывается прогресс-бар

        Catch ex As Exception
            ' The error path mirrors the first method: connection, progress bar, message, then
            ' KillEXCEL_V.
            myConn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub 'L_Форма_16_Свод_неокр()

End Module
