' Builds the regional Form 12-GLR Excel report from a template, with one block per forestry of the
' chosen subject. It first reads the subject's name and counts its forestries and report lines to
' size the sheet. It then walks the forestries in order, writes each block's heading and data
' rows, and marks fixed cells in the block. The workbook is saved to a dated output folder and
' Excel is shut down. The connection opened at the start is closed by hand on every exit path,
' including the early returns and the Catch block.
#Region "Imports"

Imports System.Math
Imports System.Data.OleDb

Imports System.IO
Imports System.Data

#End Region


Partial Module L_Отчёты


    Sub L_Форма_12_суб_лесн(ByVal mySub As String)

        Dim cnCurs As New System.Data.OleDb.OleDbConnection
        cnCurs.ConnectionString = String.Format(strConnBD, strBD)
        cnCurs.Open()

        Try

            Dim sSQL As String = ""
            Dim sSQLCount As String

            Dim iNumStr As Integer = 17 'Номер строки на рабочем листе
            Dim iNumShab As Integer = 1 'Номер строки в разделе "Шаблон"
            Dim sFileNameShab As String
            Dim cmdCurs As New OleDbCommand


            'Дальше - обычные переменные
            Dim НС As String = "" 'Наименование субъекта
            Dim НЛ As String = "" 'Наименование лесничества
            Dim КЛ As String = ""


            Dim sSE As String = System.IO.Directory.GetCurrentDirectory()

            'Определились с файлом-шаблоном
            sFileNameShab = sSE + "\Шаблоны\" + Shablon_GLR_lesn


            'Проверим, а есть ли он там
            If Dir(sFileNameShab) = "" Then
                ' The check and early exit come before the subject check, so a missing template is
                ' reported even when no subject was given.
                MsgBox("В текущей директории не найден файл шаблона " + Shablon_GLR_lesn)
                cnCurs.Close()
                Exit Sub
            End If

            Call L_СозданиеПапки()

            If mySub = "" Then
                MsgBox("Не указан субъект для формирования отчёта!!!")
                cnCurs.Close()
                Exit Sub
            End If

            ' Single quotes are doubled because the code is spliced into SQL string literals here
            ' and in the later queries.
            Dim sSub As String = Replace(mySub, "'", "''")

            sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                   " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & sSub & "');"

            cmdCurs = New OleDbCommand(sSQL, cnCurs)
            rdr = cmdCurs.ExecuteReader()
            ' Only the first row is used; if the code is unknown, НС stays empty and the heading
            ' cell gets an empty name.
            While (rdr.Read())
                НС = rdr(0)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()

            sSQL = "SELECT  Словарь_Лесничеств.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM  Словарь_Лесничеств  " & _
                " WHERE (((Словарь_Лесничеств.КодСубъектаРФ)='" & sSub & "'));"

            Dim iNumLesn As Integer = 0


            cmdCurs = New OleDbCommand(sSQL, cnCurs)
            rdr = cmdCurs.ExecuteReader()
            ' The reader is walked only to count forestries; the same query is run again later to
            ' fill the sheet.
            While (rdr.Read())
                iNumLesn += 1
            End While
            rdr.Close()


            ' The first half of the UNION takes the stored rows. The second half makes a
            ' zero-filled row for every method line and every forestry of subject {0} that has no
            ' stored row. Together they give each forestry a full set of lines.
            Dim SQLUnion As String = _
                        "Select GLR1.КодСубъектаРФ, GLR1.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества, GLR1.КодСЛ, SP1.НаименованиеПечать As Наименование, SP1.КодСтроки, SP1.Сумма, SP1.Сумма2, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого, " & _
                            " GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗПрочие, GLR1.НЗИтого " & _
                        "FROM (Словарь_Лесничеств INNER JOIN Данные_12ГЛР As GLR1 On (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) And (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества)) INNER JOIN Сп_СпособЛВ_12 As SP1 On GLR1.КодСЛ = SP1.КодСЛ " & _
                        " UNION " & _
                        "Select PART1.* " & _
                            "FROM " & _
                                "(Select SP.КодСубъектаРФ As КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодСЛ, SP.НаименованиеПечать  As Наименование, SP.КодСтроки, SP.Сумма, SP.Сумма2, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, " & _
                                "SP.НЗБолота, SP.НЗПески, SP.НЗПрочие, SP.НЗИтого " & _
                                "FROM " & _
                                    "(Select '{0}' AS КодСубъектаРФ, Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.НаименованиеПечать, Сп_СпособЛВ_12.Сумма, Сп_СпособЛВ_12.Сумма2, " & _
                                    " 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, " & _
                                     " 0 as НЗБолота, 0 as НЗПески, 0 as НЗПрочие,0 as НЗИтого, Сп_СпособЛВ_12.КодСтроки " & _
                                    " FROM Сп_СпособЛВ_12) " & _
                                " AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ) " & _
                            " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодСЛ FROM Данные_12ГЛР AS CODE) " & _
                            " AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодСЛ = CODE.КодСЛ) " & _
                        "WHERE (((CODE.КодСЛ) Is Null)) order by GLR1.КодЛесничества, SP1.КодСтроки"

            'Считаем строки в группе
            sSQLCount = "SELECT Count(D1.КодСтроки) AS [Кол] FROM (" & SQLUnion & ") AS D1 WHERE (((D1.КодСубъектаРФ)='{0}'));"

            ' The {0} placeholders inside the embedded union are filled by the same String.Format
            ' call as the outer filter, so one subject code drives both.
            SQLUnion = "SELECT D1.КодСтроки, D1.Наименование, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.НЗБолота, D1.НЗПески, D1.НЗПрочие, D1.НЗИтого FROM (" & SQLUnion & _
                   ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"

            cmdCurs = New OleDbCommand(String.Format(sSQLCount, sSub), cnCurs)
            Dim iNumSV As Integer = cmdCurs.ExecuteScalar() ' К-во строк в лесничестве
            ' Each forestry adds one heading row on top of its data lines, so the total row count
            ' is lines plus forestries; the minus one matches the template's spare capacity.
            iNumSV = iNumSV + iNumLesn - 1 'Коррекция на для инверсного отсчёта строки

            'Соединение с Excel
            Dim oExcel = CreateObject("Excel.Application")

            'Книга
            myWB = oExcel.Workbooks.Open(filename:=sFileNameShab)

            'Лист
            myWS = oExcel.ActiveWorkbook.Sheets("Форма 12-ГЛР")
            myWS.select()
            'Чистим имеющийся диапазон
            myWS.Range("A17:K44").ClearContents()

            'Вставляем строки 
            If iNumSV - 28 > 0 Then
                Dim i As Integer
                ' Example: 2 forestries with 28 lines in all gives iNumSV = 28 + 2 - 1 = 29. The
                ' loop runs for i = 0 and 1 and inserts 2 rows at row 20, which pushes the
                ' template's footer down.
                For i = 0 To iNumSV - 28 'The end of shablon
                    myWS.cells(20, 1).EntireRow.Insert(CopyOrigin:=1)
                Next i
            End If


            ' C10 holds the subject name and D8 the report period taken from the main form.
            myWS.cells(10, 3).value = НС
            myWS.cells(8, 4).value = _0_ГЛР_DORRERA_24.frmMain.cmbox_ПериодОтчета.Text

            cmdCurs = New OleDbCommand(sSQL, cnCurs)
            rdr = cmdCurs.ExecuteReader()
            ' КЛ and НЛ are kept for the current forestry but are not used further in this method.
            While (rdr.Read())
                КЛ = rdr(0) : НЛ = rdr(1)
                myWS.cells(iNumStr, 1).value = rdr(1)
                myWS.cells(iNumStr, 1).Font.Bold = True
                ' -4131 is Excel's left-alignment constant, so the heading stands out from the
                ' data lines.
                myWS.cells(iNumStr, 1).HorizontalAlignment = -4131

                ' Data starts on the row after the heading; for the first forestry, the heading is
                ' on row 17 and data starts on row 18.
                iNumStr += 1 ' в форме используется подсчёт через инверсию

                '___Запись в файл отчёта (по выборке)________________________________________
                sSQL = String.Format(SQLUnion, КодСубъекта, rdr(0))
                CFRXLOut(myWS, sSQL, iNumStr, 1)

                'Кресты
                Кресты(myWS, iNumStr + 24, iNumStr + 24, 3, 5)
                Кресты(myWS, iNumStr + 24, iNumStr + 24, 8, 10)

                Кресты(myWS, iNumStr + 26, iNumStr + 26, 3, 6)
                Кресты(myWS, iNumStr + 26, iNumStr + 26, 8, 10)

                ' Each block takes 28 rows after its heading, so the next heading lands 29 rows
                ' below the last one (17, 46, 75, …).
                iNumStr += 28
            End While


            'Сохраняем полученный файл в папке результатов
            Dim sD As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)

            Dim sFileResult
            sFileResult = System.IO.Directory.GetCurrentDirectory() + "\Выходные_документы\" + sD + "\12-ГЛР__" + Кавычки(НС) + "_лесн_" + _0_ГЛР_DORRERA_24.frmMain.cmbox_ПериодОтчета.Text + ".xls"

            If Dir(sFileResult) <> "" Then Kill(sFileResult)
            ' Paths longer than 255 characters are refused. In that case the report is not saved,
            ' but Excel is still closed below.
            If Len(sFileResult) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                If Dir(sFileResult) <> "" Then Kill(sFileResult)
                myWB.SaveAs(Filename:=sFileResult)
            End If
            ' Closing without saving leaves the template on disk as it was, whether or not SaveAs
            ' ran.
            myWB.close(False)

            'Обнуляем переменные
            myWS = Nothing : myWB = Nothing

            L_Выполнение_ПБ.Close()

            oExcel.quit()
            oExcel = Nothing

            ' Called after quit so that any leftover Excel process from this run is cleaned up.
            Call KillEXCEL_V(True)

            cnCurs.Close()

        Catch ex As Exception
            ' On any error the connection and progress form are closed, the message is shown and
            ' Excel is killed. The workbook is not closed here, so work done so far is lost.
            cnCurs.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub

End Module
