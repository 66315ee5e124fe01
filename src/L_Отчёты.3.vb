' Builds the consolidated 14 ГЛР Excel report for one subject code: it checks for the template
' workbook, opens it in Excel, fills sheets "Часть 1" and "Часть 2" from SQL queries and saves a
' copy under a dated output folder. Данные_14ГЛР feeds "Часть 1" as a subject total plus one
' 10-row block per forestry, and Данные_14ГЛР_Плюс feeds "Часть 2" as sub-forestry rows with a
' total row after each forestry. Cells are written through CFRXLOut and bolded through
' СтрокаЖирно, while the workbook and sheet are held in the shared myWB and myWS. Rows are
' inserted before the blocks are written, because every block position assumes those rows already
' exist.
Imports System.Data.OleDb

Partial Module L_Отчёты
    Public Sub L_Форма_14_Свод(ByVal mySub As String)

        Dim cnADO = New OleDb.OleDbConnection
        ' The connection string is the strConnBD template with strBD substituted, and the
        ' connection is opened before any check so that every early exit below has to close it.
        cnADO.ConnectionString = String.Format(strConnBD, strBD)
        cnADO.Open()

        Try
            Dim sSQL As String = ""
            Dim int_СтрокаПоиск As Integer = 14
            Dim iK As Integer = 1
            Dim iRow_Лесничество As Integer = 0
            Dim iCount_ЦеныМелкие As Integer = 0
            Dim cmd As New OleDbCommand
            Dim rdr As OleDbDataReader
            Dim strНаимСубъекта As String = ""
            Dim strНаимЛесничество As String = ""
            Dim mStr_ПалкаДокумента As String = ""
            Dim strКодЛесничества As String = ""
            'проверка наличия файла шаблона
            Dim sFileName = IO.Directory.GetCurrentDirectory & "\Шаблоны\" & "" & Shablon_GLR_sub
            ' Dir$ returns an empty string when the file is absent, which aborts the report before
            ' Excel is started.
            If Dir$(sFileName) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                cnADO.Close()
                Exit Sub
            End If
            'создание папки для выходных файлов
            L_СозданиеПапки()
            '==============================================================
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                cnADO.Close()
                Exit Sub
            End If
            ' Doubling single quotes keeps a quote inside the subject code within the SQL string
            ' literals that mySub is concatenated or formatted into below.
            mySub = Replace(mySub, "'", "''")

            ' Excel is late-bound, so every call on myExcel, myWB and myWS is resolved at run
            ' time.
            Dim myExcel = CreateObject("Excel.Application")
            myWB = myExcel.Workbooks.Open(filename:=sFileName)

            'для формирования шаблона отчёта 14 ГЛР 

            sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)='" & mySub & "'));"
            cmd = New OleDbCommand(sSQL, cnADO)
            rdr = cmd.ExecuteReader  'выполняем запрос
            ' If several rows match, the last one wins; if none match, the name stays empty and an
            ' empty string is written into the sheet header.
            Do While rdr.Read()
                strНаимСубъекта = rdr(0)
            Loop
            rdr.Close()


            ' This query only counts distinct forestry names that have data for the subject; the
            ' count decides whether part 1 is filled and how many rows to insert.
            sSQL = "SELECT DISTINCT Словарь_Лесничеств.НаименованиеЛесничества  FROM Данные_14ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_14ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_14ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE ( ((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & "'));"
            cmd = New OleDbCommand(sSQL, cnADO)
            rdr = cmd.ExecuteReader  'выполняем запрос
            iRow_Лесничество = 0
            Do While rdr.Read()
                iRow_Лесничество += 1
            Loop
            rdr.Close()


            ' ActiveWorkbook is the template just opened, so the sheets are looked up by their
            ' fixed names in it.
            myWS = myExcel.ActiveWorkbook.Sheets("Часть 1")
            myWS.select()
            myWS.cells(11, 3).value = strНаимСубъекта
            myWS.cells(8, 3).value = frmMain.cmbox_ПериодОтчета.Text

            ' With no forestry data, part 1 keeps only the header cells written above.
            If iRow_Лесничество <> 0 Then

                sSQL = "SELECT  Sum(Данные_14ГЛР.Площадь)/1000 AS [Sum-Площадь]  FROM Данные_14ГЛР  WHERE (((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & "') );"
                ' The subject total of area divided by 1000 goes to row 20, column 6, and the
                ' subject name becomes the row label.
                CFRXLOut(myWS, sSQL, 20, 6)
                myWS.cells(20, 1).value = strНаимСубъекта
                СтрокаЖирно(myWS, 20, 1, 6)


                sSQL = "SELECT Запрос1.Площадь_1  FROM Сп_ОбъектЛС_14 LEFT JOIN ( SELECT Sum(Данные_14ГЛР.Площадь)/1000 AS Площадь_1, Данные_14ГЛР.КодОбъектаЛС  FROM Данные_14ГЛР   WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') )  GROUP BY Данные_14ГЛР.КодОбъектаЛС ) as Запрос1 ON Сп_ОбъектЛС_14.КодОбъектаЛС = Запрос1.КодОбъектаЛС  ORDER BY Сп_ОбъектЛС_14.КодСорт;"
                ' One value per object from Сп_ОбъектЛС_14 is written from row 21 down in column
                ' 6, in КодСорт order; the LEFT JOIN leaves a row for objects without data.
                CFRXLOut(myWS, String.Format(sSQL, mySub), 21, 6)
                cmd = New OleDbCommand(String.Format(sSQL, mySub, strКодЛесничества), cnADO)
                rdr = cmd.ExecuteReader  'выполняем запрос
                rdr.Close()
                'вставка дополнительных строк
                If iRow_Лесничество > 0 Then
                    ' The loop runs from 0 to n*10-3, so it inserts n*10-2 rows at row 31; for
                    ' example, 2 forestries give 18 inserted rows, and the rows from 20 to 30 stay
                    ' in place.
                    For i = 0 To iRow_Лесничество * 10 - 3
                        myWS.cells(31, 1).EntireRow.Insert(CopyOrigin:=1)
                    Next
                End If

                sSQL = "SELECT DISTINCT Данные_14ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества  FROM Данные_14ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_14ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_14ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE ( ((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & "')) order by  Данные_14ГЛР.КодЛесничества;"
                cmd = New OleDbCommand(sSQL, cnADO)
                rdr = cmd.ExecuteReader  'выполняем запрос
                ' Forestry blocks start at row 30 and advance by 10 rows each, in forestry code
                ' order, so with 2 forestries they start at rows 30 and 40.
                int_СтрокаПоиск = 30
                Do While rdr.Read()

                    sSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, '' AS В1, '' AS В2, '' AS В3, '' AS В4, Sum([Площадь])/1000 AS В5  FROM Данные_14ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_14ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_14ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And ((Данные_14ГЛР.КодЛесничества) = '{1}'))  GROUP BY Словарь_Лесничеств.НаименованиеЛесничества;"

                    ' rdr(0) is the forestry code of the outer reader, which stays open while
                    ' CFRXLOut writes this forestry's bold summary row.
                    CFRXLOut(myWS, String.Format(sSQL, mySub, rdr(0)), int_СтрокаПоиск, 1)
                    СтрокаЖирно(myWS, int_СтрокаПоиск, 1, 6)

                    sSQL = "SELECT Сп_ОбъектЛС_14.Наименование, 'x' AS В1, 'x' AS В2, 'x' AS В3, 'x' AS В4, Sum(Запрос1.Площадь_1)/1000 AS [Sum-Площадь_1]  FROM Сп_ОбъектЛС_14 LEFT JOIN (SELECT Sum(Данные_14ГЛР.Площадь) AS Площадь_1, Данные_14ГЛР.КодОбъектаЛС  FROM Данные_14ГЛР    WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And ((Данные_14ГЛР.КодЛесничества) = '{1}'))  GROUP BY Данные_14ГЛР.КодОбъектаЛС )  AS Запрос1 ON Сп_ОбъектЛС_14.КодОбъектаЛС = Запрос1.КодОбъектаЛС  GROUP BY Сп_ОбъектЛС_14.Наименование, Сп_ОбъектЛС_14.КодСорт  ORDER BY Сп_ОбъектЛС_14.КодСорт;"
                    ' The per-object rows fill the rows directly below the forestry summary row,
                    ' one row per Сп_ОбъектЛС_14 entry.
                    CFRXLOut(myWS, String.Format(sSQL, mySub, rdr(0)), int_СтрокаПоиск + 1, 1)

                    int_СтрокаПоиск += 10

                Loop
                rdr.Close()
                myWS.cells(8, 1).select()
                myWS = Nothing
            End If
            ' The counter becomes the number of distinct forestry codes in Данные_14ГЛР_Плюс.
            sSQL = "SELECT distinct Данные_14ГЛР_Плюс.КодЛесничества FROM Данные_14ГЛР_Плюс where (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & mySub & "'));"
            cmd = New OleDbCommand(sSQL, cnADO)
            rdr = cmd.ExecuteReader  'выполняем запрос
            iRow_Лесничество = 0
            Do While rdr.Read()
                iRow_Лесничество += 1
            Loop

            rdr.Close()


            sSQL = "SELECT distinct Данные_14ГЛР_Плюс.КодЛесничества, Данные_14ГЛР_Плюс.НаименованиеУчЛесничества FROM Данные_14ГЛР_Плюс where (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & mySub & "'));"
            cmd = New OleDbCommand(sSQL, cnADO)
            rdr = cmd.ExecuteReader  'выполняем запрос


            ' The count of distinct code/sub-forestry pairs is added to the same counter, giving
            ' the total number of rows part 2 needs: one per pair plus one total per forestry.
            Do While rdr.Read()
                iRow_Лесничество += 1
            Loop

            rdr.Close()

            myWS = myExcel.ActiveWorkbook.Sheets("Часть 2")
            myWS.select()
            myWS.cells(11, 4).value = strНаимСубъекта
            myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text
            If iRow_Лесничество <> 0 Then

                sSQL = "SELECT Sum(Данные_14ГЛР_Плюс.Количество) AS [Sum-Количество]   FROM Данные_14ГЛР_Плюс  WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') );"
                ' The subject total quantity is written to row 21, column 9 before the insertion,
                ' so the inserted rows push it down below the forestry rows.
                CFRXLOut(myWS, String.Format(sSQL, mySub), 21, 9)
                If iRow_Лесничество > 1 Then
                    ' Inserts count-1 rows at row 21; for example, 2 codes with 3 pairs give a
                    ' count of 5 and 4 inserted rows, which moves the total row to row 25.
                    For i = 0 To iRow_Лесничество - 2
                        myWS.cells(21, 1).EntireRow.Insert(CopyOrigin:=0)
                    Next
                End If

                int_СтрокаПоиск = 20

                sSQL = "SELECT distinct Данные_14ГЛР_Плюс.КодЛесничества FROM Данные_14ГЛР_Плюс where (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & mySub & "'));"
                cmd = New OleDbCommand(sSQL, cnADO)
                ' The outer reader is held in L_program.rdr because the local rdr is reused inside
                ' the loop for counting, and closing that reader leaves the outer one open.
                L_program.rdr = cmd.ExecuteReader  'выполняем запрос

                Do While L_program.rdr.Read()


                    sSQL = "select Словарь_Лесничеств.НаименованиеЛесничества, Данные_14ГЛР_Плюс.НаименованиеУчЛесничества, 'x' AS В1, 'x' AS В2, 'x' AS В3, 'x' AS В4, 'x' AS В5, 'x' AS В6, Sum(Данные_14ГЛР_Плюс.Количество) AS [Sum-Количество]  FROM Данные_14ГЛР_Плюс INNER JOIN Словарь_Лесничеств ON (Данные_14ГЛР_Плюс.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_14ГЛР_Плюс.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'))  GROUP BY Словарь_Лесничеств.НаименованиеЛесничества, Данные_14ГЛР_Плюс.НаименованиеУчЛесничества  ORDER BY Данные_14ГЛР_Плюс.НаименованиеУчЛесничества; "

                    CFRXLOut(myWS, String.Format(sSQL, mySub, L_program.rdr(0)), int_СтрокаПоиск, 1)

                    ' The same per-sub-forestry query is run again only to count the rows that
                    ' CFRXLOut just wrote, so that the forestry total lands directly below them.
                    cmd = New OleDbCommand(String.Format(sSQL, mySub, L_program.rdr(0)), cnADO)
                    rdr = cmd.ExecuteReader  'выполняем запрос
                    iRow_Лесничество = 0
                    Do While rdr.Read()
                        iRow_Лесничество += 1
                    Loop
                    rdr.Close()
                    int_СтрокаПоиск += iRow_Лесничество
                    ' The forestry total row puts a fixed label in the first column and the summed
                    ' quantity in the last column.
                    sSQL = "SELECT 'Всего по лесничеству' as НаименованиеЛесничества, 'x' AS НаименованиеУчЛесничества, 'x' AS В1, 'x' AS В2, 'x' AS В3, 'x' AS В4, 'x' AS В5, 'x' AS В6,Sum(Данные_14ГЛР_Плюс.Количество) AS [Sum-Количество]  FROM Данные_14ГЛР_Плюс INNER JOIN Словарь_Лесничеств ON (Данные_14ГЛР_Плюс.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_14ГЛР_Плюс.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'))  GROUP BY Словарь_Лесничеств.НаименованиеЛесничества; "

                    CFRXLOut(myWS, String.Format(sSQL, mySub, L_program.rdr(0)), int_СтрокаПоиск, 1)

                    СтрокаЖирно(myWS, int_СтрокаПоиск, 1, 9)
                    myWS.cells(int_СтрокаПоиск, 2).HorizontalAlignment = -4108
                    ' Each forestry uses its pair rows plus one total row, so after the loop the
                    ' row pointer is 20 plus the count, which is the shifted subject total row
                    ' that gets bolded next; in the example that is row 25.
                    int_СтрокаПоиск += 1
                Loop
                L_program.rdr.Close()
                СтрокаЖирно(myWS, int_СтрокаПоиск, 1, 9)

            End If
            myWS.cells(8, 1).select()
            myWS = Nothing

            myWB.sheets(1).select()

            '===========================================================
            '=== Сохранение Выходного документа
            Dim mCur_ДатаВремя2 As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now)
            ' The folder name is built from year, month and day without zero padding, and the file
            ' name joins the subject code and the period text from the main form.
            mStr_ПалкаДокумента = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & mCur_ДатаВремя2 & "\" & "14_ГЛР" & "_" & mySub & "_00_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            ' A path longer than 255 characters is reported and not saved, but the workbook is
            ' still closed and Excel is shut down below.
            If Len(mStr_ПалкаДокумента) > 255 Then   'проверка длины пути файла
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                ' Any existing report with the same name is deleted first, so SaveAs does not stop
                ' on an overwrite prompt.
                If Dir$(mStr_ПалкаДокумента) <> "" Then Kill(mStr_ПалкаДокумента)
                myWB.SaveAs(Filename:=mStr_ПалкаДокумента)
            End If

            ' Closing with False discards changes to the template itself, because the filled copy
            ' has already been saved under the new name.
            myWB.close(False)
            myWB = Nothing
            '==================================================================
            L_Выполнение_ПБ.Close()

            myExcel.quit()
            myExcel = Nothing
            ' After Quit, KillEXCEL_V(True) is called to finish the Excel shutdown, both here and
            ' in the error path.
            KillEXCEL_V(True)
            cnADO.Close()

            L_Выполнение_ПБ.Close()
        Catch ex As Exception

            ' On any error, the connection is closed and the message is shown, and Excel is shut
            ' down through KillEXCEL_V without saving the workbook.
            cnADO.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub


End Module
