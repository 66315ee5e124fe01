' Builds Excel reports of form 16-ГЛР from a template workbook, using data read over OleDb, for
' either one forestry or every forestry of a subject. The single routine checks the template and
' its arguments, starts Excel through COM, and writes header cells into the sheet
' "16-ГЛР_лесничество". It passes the summary query to CFRXLOut to fill the table, then saves each
' workbook into a folder named by today's date. The reader rdr and the Excel objects myWB and myWS
' are module-level state shared with the rest of the module, and each workbook is closed and
' released before the next one is opened.
Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты
#Region "Переменные"

#End Region
#Region "Функции"


#Region "Отчёты"


#End Region
#Region "Отчёты в Excel с помощью шаблонов"


    ''' <summary>
    ''' mySub is the subject code and myLesn is a forestry code, where "*" means every forestry of
    ''' the subject that has rows in Данные_16ГЛР; an empty value for either stops the report with a
    ''' message.
    ''' </summary>
    Public Sub L_Форма_16_лесн(ByVal mySub As String, ByVal myLesn As String)
        Dim myTitle As String
        'Попробуем открыть БД
        Dim conn As OleDbConnection = New OleDbConnection

        ' strConnBD is a format string whose placeholder receives the database path held in strBD.
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()
        Try
            Dim dbSql As String = ""

            Dim MyRows As Integer = 14
            Dim MyColumns As Integer = 1

            Dim myT_color As Integer
            Dim myT_цвет As String
            Dim myT_SUM As String
            Dim i As Integer
            Dim m As Integer

            Dim myPath As String
            Dim myNewPath As String
            Dim myWA As Object
            Dim Cmd As New OleDb.OleDbCommand

            Dim div1 As String = ""
            Dim div2 As String = ""
            Dim myDate As String

            ' The template is looked up relative to the process's current directory, not the
            ' executable's folder, so the same directory must hold Шаблоны and Выходные_документы.
            myPath = System.IO.Directory.GetCurrentDirectory() & "\Шаблоны\" & Shablon_GLR_lesn

            ' Dir returns an empty string when the file is missing, and the connection is closed
            ' by hand here because the routine exits before reaching the normal cleanup.
            If Dir(myPath, vbNormal) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                conn.Close()
                Exit Sub
            End If

            'Создание папки по текущей дате 
            L_СозданиеПапки()

            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            ' Excel is late-bound, so every member call on myWA, myWB and myWS is resolved at run
            ' time and typos surface only as run-time errors.
            myWA = CreateObject("Excel.Application")

            If myLesn = "*" Then

                '1 таблица
                dbSql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ" & _
                             " FROM Словарь_СубъектовРФ " & _
                             " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"

                Cmd = New OleDb.OleDbCommand(dbSql, conn)
                Cmd.Parameters.AddWithValue("?", mySub)
                rdr = Cmd.ExecuteReader()
                ' Only the first row is taken; if the subject code is unknown, div1 stays empty
                ' and the name cell is left blank.
                Do While rdr.Read
                    div1 = rdr.Item(0)
                    Exit Do
                Loop
                rdr.Close()

                L_Выполнение_ПБ.Show()


                ' DISTINCT lists each forestry once, and the join on both the forestry and subject
                ' codes keeps forestries with equal codes in other subjects out of the list.
                dbSql = "SELECT distinct Данные_16ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
                                 " FROM Данные_16ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_16ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_16ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                                 " WHERE (((Данные_16ГЛР.КодСубъектаРФ)=?));"

                i = 0
                Cmd = New OleDb.OleDbCommand(dbSql, conn)
                Cmd.Parameters.AddWithValue("?", mySub)
                rdr = Cmd.ExecuteReader()
                Do While rdr.Read
                    i = i + 1
                Loop
                rdr.Close()

                Cmd = New OleDb.OleDbCommand(dbSql, conn)
                Cmd.Parameters.AddWithValue("?", mySub)
                rdr = Cmd.ExecuteReader()
                ' Each forestry reopens the template from disk, so every saved report starts from
                ' an unfilled copy rather than the previous forestry's values.
                Do While rdr.Read

                    myWB = myWA.Workbooks.Open(filename:=myPath)
                    myWS = myWA.ActiveWorkbook.Sheets("16-ГЛР_лесничество")
                    myWS.select()
                    ' The sheet is unprotected before any cell is written and protected again
                    ' before saving, so the delivered file stays locked.
                    myWS.UNPROTECT()

                    myWS.cells(9, 2).value = div1
                    myWS.cells(11, 2).value = rdr.Item(1)
                    myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text

                    ' The LEFT JOIN keeps every activity kind even without data, and HAVING drops
                    ' kinds whose Выход is zero. The four UNION selects add zero rows for fixed
                    ' row codes so those lines are always present, and UNION also merges exact
                    ' duplicate rows. Codes are put inline with single quotes doubled, so a code
                    ' such as O'K becomes O''K inside the literal.
                    dbSql = "SELECT Запрос2.[Sum-ОбъёмУстан], Запрос2.[Sum-ОбъёмВыполнение], Запрос2.[Sum-ОбъёмВыполнениеЛица] " & _
                             " FROM (SELECT Sum(Данные_16ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], Sum(Данные_16ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], Sum(Данные_16ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица], Сп_ВидыМероприятий_16.КодСтроки " & _
                             " FROM Сп_ВидыМероприятий_16 LEFT JOIN (SELECT Данные_16ГЛР.ОбъёмУстан, Данные_16ГЛР.ОбъёмВыполнение, Данные_16ГЛР.ОбъёмВыполнениеЛица, Данные_16ГЛР.КодВидыМероприятий  " & _
                             " FROM Данные_16ГЛР " & _
                             " WHERE (((Данные_16ГЛР.КодЛесничества)='" & Replace(rdr.Item(0).ToString(), "'", "''") & "') AND ((Данные_16ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')))  AS Данные_16ГЛР_1 ON Сп_ВидыМероприятий_16.КодВидыМероприятий = Данные_16ГЛР_1.КодВидыМероприятий " & _
                             " GROUP BY Сп_ВидыМероприятий_16.КодСтроки, Сп_ВидыМероприятий_16.Наименование, Сп_ВидыМероприятий_16.Выход " & _
                             " HAVING(((Сп_ВидыМероприятий_16.Выход) <> 0)) " & _
                             " UNION select 0,0,0, '20405' from Сп_ВидыМероприятий_16 " & _
                             " UNION select 0,0,0, '20000' from Сп_ВидыМероприятий_16 " & _
                             " UNION select 0,0,0, '20305' from Сп_ВидыМероприятий_16 " & _
                             " UNION select 0,0,0, '20205' from Сп_ВидыМероприятий_16 " & _
                             " ORDER BY Сп_ВидыМероприятий_16.КодСтроки) " & _
                             " AS Запрос2 " & _
                             " ORDER BY Запрос2.КодСтроки;"

                    ' The query text, the sheet and the start position (row 19, column 4) are
                    ' handed to CFRXLOut, so the row order set by ORDER BY КодСтроки must match
                    ' the template's layout.
                    CFRXLOut(myWS, dbSql, 19, 4)

                    ' Month and day are not zero-padded, so the fifth day of the third month gives
                    ' a folder suffix of _3_5.
                    myDate = Year(Now) & "_" & Month(Now) & "_" & (DateAndTime.Day(Now))

                    myWS.PROTECT()

                    ' The file name is 16_ГЛР_, then ООПТ_МО_Или_Нет and an underscore when that
                    ' value is not empty, then the first 30 characters of Кавычки applied to the
                    ' forestry name, an underscore, the period text and .xls.
                    Dim X As Object = (Directory.GetCurrentDirectory() & "\Выходные_документы\" & myDate & "\16_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Left(Кавычки(rdr.Item(1)), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls")
                    ' A path longer than 255 characters is not saved; a message is shown and the
                    ' workbook is still closed, so the loop moves on to the next forestry.
                    If Len(X) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        ' An existing file with the same name is deleted first, so SaveAs does not
                        ' stop on an overwrite prompt.
                        If Dir(X, vbNormal) <> "" Then Kill(X)
                        myWB.SaveAs(Filename:=X)
                    End If
                    ' False closes without saving again; the workbook was already saved above, or
                    ' was deliberately left unsaved.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Loop

                L_Выполнение_ПБ.Close()

            Else
                'по отдельному лесничеству
                myWB = myWA.Workbooks.Open(filename:=myPath)
                myWS = myWA.ActiveWorkbook.Sheets("16-ГЛР_лесничество")
                myWS.select()
                myWS.UNPROTECT()


                dbSql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                 "Словарь_Лесничеств.НаименованиеЛесничества " & _
                                             " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
                                             " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"

                Cmd = New OleDb.OleDbCommand(dbSql, conn)
                Cmd.Parameters.AddWithValue("?", mySub)
                Cmd.Parameters.AddWithValue("?", myLesn)
                rdr = Cmd.ExecuteReader()
                Do While rdr.Read
                    div1 = rdr.Item(0)
                    div2 = rdr.Item(1)
                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()

                rdr.Close()

                myWS.cells(9, 2).value = div1
                myWS.cells(11, 2).value = div2
                myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text
                ' The progress form shows which forestry is being filled.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по  " & vbNewLine & div2


                dbSql = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"

                Cmd = New OleDb.OleDbCommand(dbSql, conn)
                rdr = Cmd.ExecuteReader()

                ' The sheet is fetched again from the active workbook, which is still the template
                ' opened above.
                myWS = myWA.ActiveWorkbook.Sheets("16-ГЛР_лесничество")
                myWS.select()

                ' Besides column 2, the subject and forestry names are also written into column 3
                ' of rows 9 and 11.
                myWS.cells(9, 3).value = div1
                myWS.cells(7, 2).value = frmMain.cmbox_ПериодОтчета.Text
                myWS.cells(11, 3).value = div2

                dbSql = "SELECT Запрос2.[Sum-ОбъёмУстан], Запрос2.[Sum-ОбъёмВыполнение], Запрос2.[Sum-ОбъёмВыполнениеЛица] " & _
                                 " FROM (SELECT Sum(Данные_16ГЛР_1.ОбъёмУстан) AS [Sum-ОбъёмУстан], Sum(Данные_16ГЛР_1.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], Sum(Данные_16ГЛР_1.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица], Сп_ВидыМероприятий_16.КодСтроки " & _
                                 " FROM Сп_ВидыМероприятий_16 LEFT JOIN (SELECT Данные_16ГЛР.ОбъёмУстан, Данные_16ГЛР.ОбъёмВыполнение, Данные_16ГЛР.ОбъёмВыполнениеЛица, Данные_16ГЛР.КодВидыМероприятий  " & _
                                 " FROM Данные_16ГЛР " & _
                                 " WHERE (((Данные_16ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') AND ((Данные_16ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')))  AS Данные_16ГЛР_1 ON Сп_ВидыМероприятий_16.КодВидыМероприятий = Данные_16ГЛР_1.КодВидыМероприятий " & _
                                 " GROUP BY Сп_ВидыМероприятий_16.КодСтроки, Сп_ВидыМероприятий_16.Наименование, Сп_ВидыМероприятий_16.Выход " & _
                                 " HAVING(((Сп_ВидыМероприятий_16.Выход) <> 0)) " & _
                                 " UNION select 0,0,0, '20405' from Сп_ВидыМероприятий_16 " & _
                                 " UNION select 0,0,0, '20000' from Сп_ВидыМероприятий_16 " & _
                                 " UNION select 0,0,0, '20305' from Сп_ВидыМероприятий_16 " & _
                                 " UNION select 0,0,0, '20205' from Сп_ВидыМероприятий_16 " & _
                                 " ORDER BY Сп_ВидыМероприятий_16.КодСтроки) " & _
                                 " AS Запрос2 " & _
                                 " ORDER BY Запрос2.КодСтроки;"

                CFRXLOut(myWS, dbSql, 19, 4)

                myDate = Year(Now) & "_" & Month(Now) & "_" & (DateAndTime.Day(Now))


                Dim X As Object = (Directory.GetCurrentDirectory() & "\Выходные_документы\" & myDate & "\16_ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Left(Кавычки(div2), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls")
                If Dir(X, vbNormal) <> "" Then Kill(X)
                myWS.PROTECT()
                myWB.SaveAs(Filename:=X)
                myWB.close()
                myWS = Nothing
                myWB = Nothing

                L_Выполнение_ПБ.Close()
            End If


            ' Quitting and releasing Excel comes before KillEXCEL_V and the closing of the
            ' connection.
            myWA.quit()
            myWA = Nothing
            KillEXCEL_V(True)
            conn.Close()


            MsgBox("Файлы сохранены в папку " & Directory.GetCurrentDirectory() & "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & (DateAndTime.Day(Now)))
        Catch MyError As Exception
            ' Any exception closes the connection, reports its message and calls KillEXCEL_V, so
            ' no success message is shown.
            conn.Close()

            MsgBox(MyError.Message)
            KillEXCEL_V(True)
            Exit Sub
        End Try

    End Sub


#End Region
#End Region

End Module
