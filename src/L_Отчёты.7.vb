' Builds the 4-ГЛР summary workbook for one subject code from an OleDb database, using Excel
' through late-bound COM. It opens the template, looks up the subject's name, and counts its data
' rows to insert enough sheet rows. Then, for each distinct forestry code, it writes a bold totals
' row followed by that forestry's district rows, and finishes with a bold subject total. The
' workbook is saved under a dated output folder and Excel is shut down. The reader rdr and the
' objects myWB and myWS are module-level variables shared with the called helpers.
Imports System.Data.OleDb
Imports System.IO
Imports System.Type
Imports System.Activator
Imports System.Runtime.InteropServices.Marshal

Partial Module L_Отчёты
    '-----------------------------------------------------
    '-----------------------------------------------------
    Public Sub L_Форма_4_Свод(mySub$)
        ' The connection is opened before the Try block, so a failure in Open goes to the caller
        ' and is not handled by the Catch below.
        Dim L_НоваяБД As New OleDbConnection

        L_НоваяБД.ConnectionString = String.Format(strConnBD, strBD)
        L_НоваяБД.Open()

        Try

            Dim mySQL As String = ""
            Dim iStr As Integer = 14
            Dim iCol% = 1
            Dim myFile$                         ' путь к файлу шаблона
            Dim myCMD As New OleDbCommand
            Dim rdr9 As OleDbDataReader
            Dim mySub_1 As String = ""
            Dim iNstr_nomer As String = ""
            Dim iNstr As Integer
            Dim myPath$ = IO.Directory.GetCurrentDirectory
            Dim DataOtchet, NameOtchet As String
            '-------------------------------
            myFile = myPath & "\Шаблоны\" & Shablon_GLR_sub ' строка пути к файлу
            ' Dir returns an empty string when no file matches, so an empty result means the
            ' template is missing.
            If Dir(myFile) = "" Then            ' проверка задания пути
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                L_НоваяБД.Close()
                Exit Sub
            End If
            '-------------------------------СОЗДАНИЕ ПАПОК ДЛЯ ДОКУМЕНТОВ
            Call L_СозданиеПапки()
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                L_НоваяБД.Close()
                Exit Sub
            End If
            ' Doubling single quotes lets the code sit inside the quoted SQL literals below
            ' without ending them early.
            Dim mySub_SQL As String = Replace(mySub, "'", "''")
            '-----------------------------------------------------------------
            Dim myExcel As Object 'Объявление переменных.
            myExcel = CreateObject("Excel.Application") 'Открыть EXCEL.
            myWB = myExcel.Workbooks.Open(filename:=myFile) 'Открыть книгу.

            myWS = myExcel.ActiveWorkbook.Sheets("4-ГЛР_суб")
            mySQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
              " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" + mySub_SQL + "');"
            myCMD = New OleDbCommand(mySQL, L_НоваяБД)
            ' Only the first matching row is used; if the code has no dictionary entry, mySub_1
            ' stays empty and blank names go to the sheet.
            rdr = myCMD.ExecuteReader()
            While rdr.Read
                mySub_1 = rdr(0)                        ' сохранение наименования субъекта
                Exit While
            End While
            rdr.Close()

            '------------------------------------
            L_Выполнение_ПБ.Show()                      ' запуск прогрессбара
            myWS.select                                 ' переход на первый лист
            myWS.cells(10, 9).value = mySub_1
            myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text
            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & mySub_1
            mySQL = "SELECT Данные_4ГЛР.КодСубъектаРФ, Данные_4ГЛР.КодЛесничества, Данные_4ГЛР.НаименованиеУчЛесничества " &
             " FROM Данные_4ГЛР " &
             " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + mySub_SQL + "')) order by Данные_4ГЛР.КодЛесничества;"
            ' This count covers every row of the subject, both the ' ИТОГО' forestry totals and
            ' the district rows, so it equals the number of sheet rows written later.
            iNstr = 0                                               ' контроль наличия строк в запросе
            myCMD = New OleDbCommand(mySQL, L_НоваяБД)
            rdr = myCMD.ExecuteReader()
            While rdr.Read                                          ' чтение строк
                iNstr += 1                                          ' подсчёт строк в запросе
            End While                                               '
            rdr.Close()                                             ' закрытие чтения полей
            '-------------------------------------------------------------
            If iNstr > 1 Then
                ' The loop runs iNstr-1 times because the template already holds one data row. For
                ' example, 5 rows give 4 inserts at row 19, so rows 18 to 22 are ready. With 0 or
                ' 1 rows nothing is inserted.
                For Me_n_str As Integer = 0 To iNstr - 2
                    myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                Next Me_n_str
            End If
            myWS.cells(18, 1).value = mySub_1
            myWS.cells(18, 1).Font.Bold = True
            ' Filling starts at row 18, the same row that holds the subject name in column 1, so
            ' later output must begin at column 2 or to the right.
            iStr = 18       ' начало заполнения отчётной таблицы
            mySQL = "SELECT distinct Данные_4ГЛР.КодСубъектаРФ, Данные_4ГЛР.КодЛесничества " &
             " FROM Данные_4ГЛР " &
             " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + mySub_SQL + "')) order by Данные_4ГЛР.КодЛесничества;"
            myCMD = New OleDbCommand(mySQL, L_НоваяБД)
            rdr = myCMD.ExecuteReader()
            While rdr.Read                                          ' чтение строк       просмотр строк и запись в лист Отчётов
                '-----------------------------------------------------
                '                       добавление итогов по лесничествам
                mySQL = "SELECT  Словарь_Лесничеств.НаименованиеЛесничества, '' as НаименованиеУчЛесничества, Данные_4ГЛР.РеквизитМатНомер, " &
                       "Данные_4ГЛР.РеквизитМатДата, Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, round(Данные_4ГЛР.Площадь/1000, 4) as площадь, " &
                       "Данные_4ГЛР.КолКвартал, Данные_4ГЛР.КолВыдел, round(Данные_4ГЛР.ПлощадьКроме /1000, 4) as площКроме " &
                       " FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                       " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + mySub_SQL + "') AND ((Данные_4ГЛР.КодЛесничества)='" & rdr(1) & "') and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"
                ' Forestry totals start in column 2, directly after the subject column.
                Call CFRXLOut(myWS, mySQL, iStr, 2)
                Call СтрокаЖирно(myWS, iStr, 1, 11)
                iStr += 1

                '-----------------------------------------------------
                '                       добавление данных по участковым лесничествам

                mySQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, 'x' as РеквизитМатНомер, 'x' as РеквизитМатДата, 'x' as РеквизитКоНомер, " &
                    "'x' as РеквизитКоДата, round(Данные_4ГЛР.Площадь/1000, 4) as площадь, Данные_4ГЛР.КолКвартал, Данные_4ГЛР.КолВыдел, 'x' as ПлощадьКроме " &
                    " FROM Данные_4ГЛР " &
                    " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + mySub_SQL + "') AND ((Данные_4ГЛР.КодЛесничества)='" & rdr(1) & "') and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                ' District rows start in column 3, so their first field, the district name, lands
                ' under the forestry name column. Literal 'x' values fill the requisite and
                ' ПлощадьКроме columns, which are shown only on total rows.
                Call CFRXLOut(myWS, mySQL, iStr, 3)     ' вывод информации о запросе в выходную таблицу
                ' The same district query is run again only to count its rows, so that iStr moves
                ' past what was just written. For example, at iStr 19 with 3 districts, the next
                ' forestry totals row is 22.
                myCMD = New OleDbCommand(mySQL, L_НоваяБД)
                rdr9 = myCMD.ExecuteReader()
                iNstr = 0                               ' определение количества строк в запросе
                While rdr9.Read                         '
                    iNstr += 1                          '
                End While                               '
                rdr9.Close()                            ' закрытие курсора
                iStr += iNstr                           ' приращение строки в выходной таблице
                '
            End While                           ' закрытие основного запроса на строки в выходной таблице
            rdr.Close()                         ' закрытие курсора основного запроса
            '-----------------------------------------------------
            '                       добавление итогов по субъекту
            mySQL = "SELECT 'Всего по субъекту' as Субъект, '' as НаименованиеЛесничества, '' as НаименованиеУчЛесничества, 'x' as РеквизитМатНомер, " &
                   "'x' as  РеквизитМатДата, 'x' as  РеквизитКоНомер, " &
                   "'x' as  РеквизитКоДата, " &
                   "round(sum(Данные_4ГЛР.Площадь)/1000, 4) as площадь, sum(Данные_4ГЛР.КолКвартал) as квартал , " &
                   "sum(Данные_4ГЛР.КолВыдел)  as выдел, round(sum(Данные_4ГЛР.ПлощадьКроме) /1000, 4) as площКроме " &
                   " FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                   " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + mySub_SQL + "') AND  (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"
            Call CFRXLOut(myWS, mySQL, iStr, 1)      ' вывод информации о запросе в выходную таблицу
            Call СтрокаЖирно(myWS, iStr, 1, 11)
            '-----------------------------------------------------
            '-----------------------------------------------------
            '-----------------------------------------------------
            ' Сохранение Отчёта
            DataOtchet = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            ' Year, month and day are joined without zero padding. The period text from the main
            ' form becomes part of the file name.
            NameOtchet = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & DataOtchet & _
                "\4_ГЛР_" & mySub & "_00_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            ' When the path is longer than 255 characters, only a message is shown, and the
            ' workbook is still closed and Excel shut down below.
            If Len(NameOtchet) > 255 Then   ' контроль длины пути отчёта
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' An existing report with the same name is deleted first, so SaveAs does not meet
                ' an existing file.
                If Dir(NameOtchet) <> "" Then ' проверка на наличие файла
                    Kill(NameOtchet) ' удаление файла, если он есть, для сохранения   сформированного отчета
                End If
                myWB.SaveAs(Filename:=NameOtchet) 'Созранение книги
            End If

            ' Passing False discards any unsaved changes, so the template itself is never
            ' overwritten, even when SaveAs was skipped.
            myWB.close(False) ' закрытие файла без сохранения
            myWS = Nothing
            myWB = Nothing
            ' Excel is quit and the references are cleared before KillEXCEL_V runs as the last
            ' Excel step.
            myExcel.quit
            myExcel = Nothing
            Call KillEXCEL_V(True) ' закрытие книги
            L_НоваяБД.Close()      ' закрытие БД
            L_Выполнение_ПБ.Close()
        Catch ex As Exception
            L_НоваяБД.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            Call KillEXCEL_V(True)
        End Try
    End Sub

End Module
