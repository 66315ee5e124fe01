' Builds the 15-ГЛР summary report for one subject of the Russian Federation as an Excel workbook.
' Each routine takes the same steps in order: open an Excel template through COM, look up the
' subject's name with a parameterised query, and write it and the chosen reporting period into the
' unprotected sheet. It then passes an aggregate SQL query to CFRXLOut, re-protects the sheet,
' saves a copy into today's output folder, and shuts Excel down. Both routines share the
' module-level myWB, myWS and rdr, so one report must finish before the next starts. The two
' routines differ only in the template, the cell positions, the rounding and the output name.
Imports System.Data
Imports System.Data.OleDb
Imports _0_ГЛР_DORRERA_24.L_program
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Module L_Отчёты
    ''' <summary>
    ''' Writes the unrounded variant. mySub is untyped, so it is converted with CStr before quotes
    ''' are escaped.
    ''' </summary>
    Public Sub L_Форма_15_Свод_неокр(ByVal mySub)
        Dim conn As New OleDbConnection
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()
        Try
            Dim strSQL As String = ""
            Dim StrokaVec As Integer = 14
            Dim j As Integer = 1
            Dim strFile As String
            Dim cmd As New OleDbCommand
            Dim НаименованиеСубъектаРФ As String = ""
            Dim НаименованиеОтчитывающегося As String = ""
            Dim ДатаВведенияВДействие As String = ""
            Dim strPath As String = IO.Directory.GetCurrentDirectory
            Dim strFileShablona As String = "15-ГЛР_шаблон_суб_неокругл.xls"
            strFile = strPath & "\Шаблоны\" & strFileShablona

            ' Dir returns an empty string when the template is missing. This exit, and the one
            ' below, close the connection themselves because they leave before Excel is started.
            If Dir(strFile) = "" Then MsgBox("В текущей директории не найден файл шаблона " & strFileShablona) : conn.Close() : Exit Sub

            L_СозданиеПапки()
            ' The output folder is created before the subject check, so it can exist even when no
            ' report is written.
            If mySub = "" Then MsgBox("Не указан субъект  для формирования отчёта!!!") : conn.Close() : Exit Sub

            ' Apostrophes are doubled because the subject code is later placed inside a quoted
            ' literal in the aggregate query. The name lookup below uses a parameter instead.
            Dim safeSub As String = Replace(CStr(mySub), "'", "''")

            Dim objXL = CreateObject("Excel.Application")


            ' The workbook and sheet go into module-level variables, and the rest of the routine
            ' and the cleanup work through them.
            myWB = objXL.Workbooks.Open(filename:=strFile)
            myWS = objXL.ActiveWorkbook.Sheets("15-ГЛР_суб") 'назначение рабочего листа

            '----------------------------------------------------------------------------------------------------
            'заполняем наименование субъекта РФ
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                   & "FROM Словарь_СубъектовРФ " _
                   & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cmd = New OleDbCommand(strSQL, conn)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader
            ' Only the first matching row is read. If the code is not in the dictionary, the name
            ' stays empty and the report is still produced with a blank name cell.
            Do While rdr.Read
                НаименованиеСубъектаРФ = rdr.Item(0)
                Exit Do
            Loop
            rdr.Close()

            'Перед вставкой текста в тестовый файл перехватываем управлени
            L_Выполнение_ПБ.Show()
            myWS.select()
            ' The template sheet is protected, so it must be unprotected before any cell is
            ' written and protected again after filling.
            myWS.UNPROTECT()
            ' In this template the subject name goes to row 10, column 2, while the rounded
            ' template uses row 9.
            myWS.cells(10, 2).value = НаименованиеСубъектаРФ 'название субъекта вствляем в отчёт
            myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text 'заполнение кода отчётного периода

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & НаименованиеСубъектаРФ
            '-----------------------------------------------------------------------------------------------------

            '------------------------------------------------------------------------------------------------------
            '1 вставляем запрос где есть одна строка по виду работ

            strSQL = "SELECT Sum(Данные_15ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], Sum(Данные_15ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], Sum(Данные_15ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица] " _
                   & " FROM Сп_ВидыМероприятий_15 LEFT JOIN (SELECT Данные_15ГЛР.ОбъёмУстан, Данные_15ГЛР.ОбъёмВыполнение, Данные_15ГЛР.КодВидыМероприятий, Данные_15ГЛР.ОбъёмВыполнениеЛица " _
                   & " FROM Данные_15ГЛР " _
                   & " WHERE (((Данные_15ГЛР.КодСубъектаРФ)='" & safeSub & "'))) as Данные_15ГЛР_1 ON Сп_ВидыМероприятий_15.КодВидыМероприятий = Данные_15ГЛР_1.КодВидыМероприятий " & _
                   " GROUP BY Сп_ВидыМероприятий_15.КодВидыМероприятий, Сп_ВидыМероприятий_15.Наименование, Сп_ВидыМероприятий_15.Выход " & _
                   " HAVING(((Сп_ВидыМероприятий_15.Выход) <> 0)) " & _
                   " ORDER BY Сп_ВидыМероприятий_15.КодВидыМероприятий;"
            ' The query LEFT JOINs every activity type whose Выход is nonzero to this subject's
            ' data. Each such type therefore yields one row, ordered by code, even with no data,
            ' and in that case its sums are Null. The result is handed to CFRXLOut together with
            ' 18 and 4.
            CFRXLOut(myWS, strSQL, 18, 4)
            '-------------------------------------------------------------------------------------------------------
            myWS.PROTECT()


            ' Month and day are not zero-padded, so a single-digit month appears as one digit in
            ' the folder name.
            Dim strFileDatePath As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            ' The subject name is passed through Кавычки and cut to 30 characters. The
            ' ООПТ_МО_Или_Нет prefix and its underscore are added only when that value is
            ' non-empty.
            Dim newExcelFile As Object = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & strFileDatePath + "\15_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_неокругл_" & Left(Кавычки(НаименованиеСубъектаРФ), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            ' Paths longer than 255 characters are not saved. The workbook is still closed without
            ' saving below, so the filled data is lost.
            If Len(newExcelFile) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' Any earlier file with the same name is deleted first, so SaveAs does not run
                ' into an existing file.
                If Dir(newExcelFile) <> "" Then Kill(newExcelFile)
                myWB.SaveAs(Filename:=newExcelFile)
            End If

            ' Closing with False discards the changes in the template itself. Only the SaveAs copy
            ' keeps them.
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing
            objXL.quit()
            objXL = Nothing ' разрушили объект
            ' After quitting through COM, KillEXCEL_V(True) is called as a further cleanup step
            ' for Excel.
            KillEXCEL_V(True)

            conn.Close()
            L_Выполнение_ПБ.Close()

        Catch ex As Exception
            ' On any error, the connection and progress form are closed, the message is shown and
            ' KillEXCEL_V is called. No file is saved.
            conn.Close()

            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)

            L_program.KillEXCEL_V(True)

        End Try

    End Sub
    ''' <summary>
    ''' Writes the variant for signature, from the template named by Shablon_GLR_sub. It follows the
    ''' same steps as the unrounded routine.
    ''' </summary>
    Public Sub L_Форма_15_Свод(ByVal mySub As String)
        Dim conn As New OleDbConnection
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()
        Try
            Dim strSQL As String = ""
            Dim StrokaVec As Integer = 14
            Dim j As Integer = 1
            Dim strFile As String
            Dim cmd As New OleDbCommand
            Dim НаименованиеСубъектаРФ As String = ""
            Dim НаименованиеОтчитывающегося As String = ""
            Dim ДатаВведенияВДействие As String = ""
            Dim strPath As String = IO.Directory.GetCurrentDirectory
            strFile = strPath + "\Шаблоны\" & Shablon_GLR_sub

            If Dir(strFile) = "" Then MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub) : conn.Close() : Exit Sub

            L_СозданиеПапки()
            If mySub = "" Then MsgBox("Не указан субъект  для формирования отчёта!!!") : conn.Close() : Exit Sub

            ' Here mySub is already typed as String, so no conversion is needed before escaping.
            Dim safeSub As String = Replace(mySub, "'", "''")

            Dim objXL = CreateObject("Excel.Application")


            myWB = objXL.Workbooks.Open(filename:=strFile)
            myWS = objXL.ActiveWorkbook.Sheets("15-ГЛР_суб") 'назначение рабочего листа

            '----------------------------------------------------------------------------------------------------
            'заполняем наименование субъекта РФ
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                   & "FROM Словарь_СубъектовРФ " _
                   & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cmd = New OleDbCommand(strSQL, conn)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader
            Do While rdr.Read
                НаименованиеСубъектаРФ = rdr.Item(0)
                Exit Do
            Loop
            rdr.Close()

            'Перед вставкой текста в тестовый файл перехватываем управлени
            L_Выполнение_ПБ.Show()
            myWS.select()
            myWS.UNPROTECT()
            ' This template takes the subject name in row 9.
            myWS.cells(9, 2).value = НаименованиеСубъектаРФ 'название субъекта вствляем в отчёт
            myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text 'заполнение кода отчётного периода

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & НаименованиеСубъектаРФ
            '-----------------------------------------------------------------------------------------------------

            '------------------------------------------------------------------------------------------------------
            '1 вставляем запрос где есть одна строка по виду работ

            strSQL = "SELECT round(Sum(Данные_15ГЛР_1.ОбъёмУстан)/1000, 5) AS [Sum-ОбъёмУстан], round(Sum(Данные_15ГЛР_1.ОбъёмВыполнение)/1000, 5) AS [Sum-ОбъёмВыполнение], round(Sum(Данные_15ГЛР_1.ОбъёмВыполнениеЛица)/1000, 5) AS [Sum-ОбъёмВыполнениеЛица] " _
                   & " FROM Сп_ВидыМероприятий_15 LEFT JOIN (SELECT Данные_15ГЛР.ОбъёмУстан, Данные_15ГЛР.ОбъёмВыполнение, Данные_15ГЛР.КодВидыМероприятий, Данные_15ГЛР.ОбъёмВыполнениеЛица " _
                   & " FROM Данные_15ГЛР " _
                   & " WHERE (((Данные_15ГЛР.КодСубъектаРФ)='" & safeSub & "'))) as Данные_15ГЛР_1 ON Сп_ВидыМероприятий_15.КодВидыМероприятий = Данные_15ГЛР_1.КодВидыМероприятий " & _
                   " GROUP BY Сп_ВидыМероприятий_15.КодВидыМероприятий, Сп_ВидыМероприятий_15.Наименование, Сп_ВидыМероприятий_15.Выход " & _
                   " HAVING(((Сп_ВидыМероприятий_15.Выход) <> 0)) " & _
                   " ORDER BY Сп_ВидыМероприятий_15.КодВидыМероприятий;"
            ' Each sum is divided by 1000 and rounded to 5 decimals, so a total of 12345 becomes
            ' 12.345. Output starts with the numbers 16 and 4 instead of 18 and 4.
            CFRXLOut(myWS, strSQL, 16, 4)
            '-------------------------------------------------------------------------------------------------------
            myWS.PROTECT()

            Dim newExcelFile As Object

            Dim strFileDatePath As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)

            ' The name differs from the unrounded file only in "00_на подпись_", so both variants
            ' can sit in the same dated folder.
            newExcelFile = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & strFileDatePath + "\15_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_на подпись_" & Left(Кавычки(НаименованиеСубъектаРФ), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            If Len(newExcelFile) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                If Dir(newExcelFile) <> "" Then Kill(newExcelFile)
                myWB.SaveAs(Filename:=newExcelFile)
            End If
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing
            objXL.quit()
            objXL = Nothing ' разрушили объект
            KillEXCEL_V(True)

            conn.Close()
            L_Выполнение_ПБ.Close()

        Catch ex As Exception
            ' Error handling matches the unrounded routine: close, report and kill Excel, with
            ' nothing saved.
            conn.Close()

            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)

            L_program.KillEXCEL_V(True)

        End Try

    End Sub
End Module
