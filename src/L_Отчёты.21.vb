' Builds the 8-ГЛР forestry report as Excel workbooks from an OLE DB database. When the forestry
' code is "*", it writes one workbook for every forestry that has data in the region. Otherwise it
' writes a single workbook for the given forestry. Each workbook is opened from a template, and
' its header cells get the region name, the forestry name and the period text from the main form.
' CFRXLOut then writes the data block and Кресты marks cells. The result is saved into a dated
' folder under Выходные_документы. Both the success path and the Catch quit Excel through
' KillEXCEL_V(True) and close the connection.
Imports System.Data.OleDb

Partial Module L_Отчёты
    '-----------------------------------------------------------------------------
    'Форма_8ГЛР
    Public Sub L_Форма_8_лесн(ByVal mySub As String, ByVal myLesn As String)

        ' The connection is opened before the Try, so a failure to open propagates to the caller
        ' instead of reaching the message box in the Catch.
        Dim cnADO As New OleDbConnection
        cnADO.ConnectionString = String.Format(strConnBD, strBD)
        cnADO.Open()

        Try
            Dim strSQL As String = ""
            Dim n_Строка As Integer = 14
            Dim j_Столбец As Integer = 1
            Dim cmd As New OleDbCommand

            Dim s_Субъ As String = ""
            Dim s_лесн As String = ""
            Dim filename As String
            Dim fi As Object
            Dim myFile As Object

            ' The template is looked up relative to the process working directory, not the
            ' executable folder, so changing the working directory breaks the lookup.
            Dim strDirCurr As String = System.IO.Directory.GetCurrentDirectory()
            filename = strDirCurr & "\Шаблоны\" & Shablon_GLR_lesn

            ' Dir returns an empty string when the file is missing; the exit happens before Excel
            ' is started, so only the connection needs closing.
            If Dir(filename) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                cnADO.Close()
                Exit Sub
            End If

            ' Runs before the argument check, so it happens even when the report is then refused.
            L_СозданиеПапки()

            ' Both arguments must be non-empty; "*" as the forestry code is valid and selects the
            ' all-forestries mode below.
            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                cnADO.Close()
                Exit Sub
            End If

            ' Excel is driven by late binding through COM, so every call on fi, myWB and myWS is
            ' resolved at run time and typos surface only as runtime errors caught below.
            fi = CreateObject("Excel.Application")


            ' The "*" mode produces one workbook per forestry; any other value is treated as a
            ' single forestry code.
            If myLesn = "*" Then
                Dim Обн_Путь As String
                Dim Обн_Файл As Object

                strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " +
                    "FROM Словарь_СубъектовРФ " +
                    " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"

                ' Only the first matching row is used; if the region code is unknown, s_Субъ stays
                ' empty and the header cell is written blank.
                cmd = New OleDbCommand(strSQL, CnAdo)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    s_Субъ = rdr(0)
                    Exit Do
                Loop

                rdr.Close()


                L_Выполнение_ПБ.Show()

                strSQL = "SELECT distinct Данные_8ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " +
                 " FROM Данные_8ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_8ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_8ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " +
                 " WHERE (((Данные_8ГЛР.КодСубъектаРФ)=?));"

                Dim i_Records As Integer = 0
                cmd = New OleDbCommand(strSQL, CnAdo)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    i_Records += 1
                Loop
                rdr.Close()


                ' Each row of this distinct query (forestry code, forestry name) drives one pass
                ' of the loop, and the code in column 0 is used both in the data query and in the
                ' output file name.
                cmd = New OleDbCommand(strSQL, CnAdo)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    ' The template is reopened on every pass, so each forestry starts from an
                    ' unfilled copy rather than from the previous forestry's values.
                    myFile = fi.Workbooks.Open(filename:=filename)
                    myWB = myFile
                    ' The template must contain a sheet with exactly this name, otherwise the
                    ' exception goes to the Catch and the remaining forestries are skipped.
                    myWS = fi.ActiveWorkbook.Sheets("8-ГЛР_лесничество")
                    myWS.select()
                    ' Header layout: region name at row 10, column 13; forestry name at row 12,
                    ' column 13; period text at row 8, column 7.
                    myWS.cells(10, 13).value = s_Субъ
                    myWS.cells(12, 13).value = rdr(1)
                    myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text

                    ' Codes are inlined as literals with single quotes doubled. The LEFT JOIN
                    ' keeps every cutting-type row from Сп_РасчётнаяЛесосека_8 (matched to its
                    ' forest category) even when there is no data, so the output rows keep a fixed
                    ' order by sort code and cutting-type code. Each row carries 30 columns: 15 РЛ
                    ' volumes followed by 15 Ф volumes.
                    strSQL = "SELECT Данные_8ГЛР_1.РЛОбъёмВсего, Данные_8ГЛР_1.РЛОбъёмХвИтого, Данные_8ГЛР_1.РЛОбъёмХвСосна, Данные_8ГЛР_1.РЛОбъёмХвЕль, Данные_8ГЛР_1.РЛОбъёмХвДругие, Данные_8ГЛР_1.РЛОбъёмТвИтого, Данные_8ГЛР_1.РЛОбъёмТвДуб, Данные_8ГЛР_1.РЛОбъёмТвБук, Данные_8ГЛР_1.РЛОбъёмТвЯсень, Данные_8ГЛР_1.РЛОбъёмТвДругие, Данные_8ГЛР_1.РЛОбъёмМяИтого, Данные_8ГЛР_1.РЛОбъёмМяБерёза, Данные_8ГЛР_1.РЛОбъёмМяОсина, Данные_8ГЛР_1.РЛОбъёмМяЛипа, Данные_8ГЛР_1.РЛОбъёмМяДругие, Данные_8ГЛР_1.ФОбъёмВсего, Данные_8ГЛР_1.ФОбъёмХвИтого, Данные_8ГЛР_1.ФОбъёмХвСосна, Данные_8ГЛР_1.ФОбъёмХвЕль, Данные_8ГЛР_1.ФОбъёмХвДругие, Данные_8ГЛР_1.ФОбъёмТвИтого, Данные_8ГЛР_1.ФОбъёмТвДуб, Данные_8ГЛР_1.ФОбъёмТвБук, Данные_8ГЛР_1.ФОбъёмТвЯсень, Данные_8ГЛР_1.ФОбъёмТвДругие, Данные_8ГЛР_1.ФОбъёмМяИтого, Данные_8ГЛР_1.ФОбъёмМяБерёза, Данные_8ГЛР_1.ФОбъёмМяОсина, Данные_8ГЛР_1.ФОбъёмМяЛипа, Данные_8ГЛР_1.ФОбъёмМяДругие " +
                            " FROM Сп_КатегорииЛесов INNER JOIN (Сп_РасчётнаяЛесосека_8 LEFT JOIN (SELECT Данные_8ГЛР.КодЛесничества, Данные_8ГЛР.КодСубъектаРФ, Данные_8ГЛР.КодКЛ, Данные_8ГЛР.КодВидаРубок, Данные_8ГЛР.РЛОбъёмВсего, Данные_8ГЛР.РЛОбъёмХвИтого, Данные_8ГЛР.РЛОбъёмХвСосна, Данные_8ГЛР.РЛОбъёмХвЕль, Данные_8ГЛР.РЛОбъёмХвДругие, Данные_8ГЛР.РЛОбъёмТвИтого, Данные_8ГЛР.РЛОбъёмТвДуб, Данные_8ГЛР.РЛОбъёмТвБук, Данные_8ГЛР.РЛОбъёмТвЯсень, Данные_8ГЛР.РЛОбъёмТвДругие, Данные_8ГЛР.РЛОбъёмМяИтого, Данные_8ГЛР.РЛОбъёмМяБерёза, Данные_8ГЛР.РЛОбъёмМяОсина, Данные_8ГЛР.РЛОбъёмМяЛипа, Данные_8ГЛР.РЛОбъёмМяДругие, Данные_8ГЛР.ФОбъёмВсего, Данные_8ГЛР.ФОбъёмХвИтого, Данные_8ГЛР.ФОбъёмХвСосна, Данные_8ГЛР.ФОбъёмХвЕль, Данные_8ГЛР.ФОбъёмХвДругие, Данные_8ГЛР.ФОбъёмТвИтого, Данные_8ГЛР.ФОбъёмТвДуб, Данные_8ГЛР.ФОбъёмТвБук, Данные_8ГЛР.ФОбъёмТвЯсень, Данные_8ГЛР.ФОбъёмТвДругие, Данные_8ГЛР.ФОбъёмМяИтого, Данные_8ГЛР.ФОбъёмМяБерёза, Данные_8ГЛР.ФОбъёмМяОсина, Данные_8ГЛР.ФОбъёмМяЛипа, Данные_8ГЛР.ФОбъёмМяДругие " +
                            " FROM Данные_8ГЛР " +
                            " WHERE(((Данные_8ГЛР.КодЛесничества) = '" & Replace(rdr(0).ToString(), "'", "''") & "') And ((Данные_8ГЛР.КодСубъектаРФ) = '" & Replace(mySub, "'", "''") & "')) ) " +
                            " AS Данные_8ГЛР_1 ON Сп_РасчётнаяЛесосека_8.КодВидаРубок = Данные_8ГЛР_1.КодВидаРубок) ON Сп_КатегорииЛесов.КодКЛ = Сп_РасчётнаяЛесосека_8.КодКЛ " +
                            " ORDER BY Сп_КатегорииЛесов.КодСортировки, Сп_РасчётнаяЛесосека_8.КодВидаРубок;"

                    ' Passes the query together with the anchor cell, row 20 and column 4, where
                    ' the data block starts in the template.
                    CFRXLOut(myWS, strSQL, 20, 4)

                    Кресты(myWS, 30, 34, 4, 18)

                    Обн_Путь = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
                    Обн_Файл = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & Обн_Путь & "\8_ГЛР_" & mySub & "_" & rdr(0) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' The folder part is year_month_day without zero padding, for example month 3
                    ' gives "_3_". A full path over 255 characters only shows a message; the
                    ' workbook is still closed unsaved and the loop moves on to the next forestry.
                    If Microsoft.VisualBasic.Len(Обн_Файл) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        ' An existing report with the same name is deleted first, so SaveAs does
                        ' not stop on an overwrite prompt.
                        If Dir(Обн_Файл) <> "" Then
                            Kill(Обн_Файл)
                        End If


                        myWB.SaveAs(Filename:=Обн_Файл)
                    End If

                    ' False discards changes on close; the copy already written by SaveAs is
                    ' unaffected, and the template file itself is never overwritten.
                    myWB.Close(False)

                    ' Clearing the shared references lets the next pass bind them to its freshly
                    ' opened workbook.
                    myWS = Nothing
                    myWB = Nothing
                Loop

                ' The progress form is closed only after the reader loop ends, so it stays visible
                ' across all forestries.
                L_Выполнение_ПБ.Close()

            Else
                ' Single-forestry mode: one template copy is filled and saved under the given
                ' forestry code.
                myFile = fi.Workbooks.Open(filename:=filename)
                myWB = myFile
                myWS = fi.ActiveWorkbook.Sheets("8-ГЛР_лесничество")
                myWS.select()


                strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " +
                        " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " +
                        " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"

                ' OleDb binds "?" placeholders by position, not by name, so these two AddWithValue
                ' calls must stay in the same order as the placeholders in the WHERE clause.
                cmd = New OleDbCommand(strSQL, CnAdo)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                cmd.Parameters.AddWithValue("@КодЛесничества", myLesn)
                rdr = cmd.ExecuteReader()
                ' Only the first row is taken; when the pair of codes matches nothing, both names
                ' stay empty but the report is still produced.
                Do While rdr.Read
                    s_Субъ = rdr(0)
                    s_лесн = rdr(1)
                    Exit Do
                Loop

                L_Выполнение_ПБ.Show()
                rdr.Close()
                ' The label shows the forestry name read above, so this line must follow the
                ' lookup query.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbNewLine & s_лесн


                strSQL = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"
                cmd = New OleDbCommand(strSQL, CnAdo)
                rdr = cmd.ExecuteReader()

                myWS = fi.ActiveWorkbook.Sheets("8-ГЛР_лесничество")
                myWS.select()
                myWS.cells(10, 13).value = s_Субъ
                myWS.cells(12, 13).value = s_лесн
                myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text

                ' Same query shape as in the all-forestries branch, with the forestry code taken
                ' from the argument instead of the reader.
                strSQL = "SELECT Данные_8ГЛР_1.РЛОбъёмВсего, Данные_8ГЛР_1.РЛОбъёмХвИтого, Данные_8ГЛР_1.РЛОбъёмХвСосна, Данные_8ГЛР_1.РЛОбъёмХвЕль, Данные_8ГЛР_1.РЛОбъёмХвДругие, Данные_8ГЛР_1.РЛОбъёмТвИтого, Данные_8ГЛР_1.РЛОбъёмТвДуб, Данные_8ГЛР_1.РЛОбъёмТвБук, Данные_8ГЛР_1.РЛОбъёмТвЯсень, Данные_8ГЛР_1.РЛОбъёмТвДругие, Данные_8ГЛР_1.РЛОбъёмМяИтого, Данные_8ГЛР_1.РЛОбъёмМяБерёза, Данные_8ГЛР_1.РЛОбъёмМяОсина, Данные_8ГЛР_1.РЛОбъёмМяЛипа, Данные_8ГЛР_1.РЛОбъёмМяДругие, Данные_8ГЛР_1.ФОбъёмВсего, Данные_8ГЛР_1.ФОбъёмХвИтого, Данные_8ГЛР_1.ФОбъёмХвСосна, Данные_8ГЛР_1.ФОбъёмХвЕль, Данные_8ГЛР_1.ФОбъёмХвДругие, Данные_8ГЛР_1.ФОбъёмТвИтого, Данные_8ГЛР_1.ФОбъёмТвДуб, Данные_8ГЛР_1.ФОбъёмТвБук, Данные_8ГЛР_1.ФОбъёмТвЯсень, Данные_8ГЛР_1.ФОбъёмТвДругие, Данные_8ГЛР_1.ФОбъёмМяИтого, Данные_8ГЛР_1.ФОбъёмМяБерёза, Данные_8ГЛР_1.ФОбъёмМяОсина, Данные_8ГЛР_1.ФОбъёмМяЛипа, Данные_8ГЛР_1.ФОбъёмМяДругие " +
                        " FROM Сп_КатегорииЛесов INNER JOIN (Сп_РасчётнаяЛесосека_8 LEFT JOIN (SELECT Данные_8ГЛР.КодЛесничества, Данные_8ГЛР.КодСубъектаРФ, Данные_8ГЛР.КодКЛ, Данные_8ГЛР.КодВидаРубок, Данные_8ГЛР.РЛОбъёмВсего, Данные_8ГЛР.РЛОбъёмХвИтого, Данные_8ГЛР.РЛОбъёмХвСосна, Данные_8ГЛР.РЛОбъёмХвЕль, Данные_8ГЛР.РЛОбъёмХвДругие, Данные_8ГЛР.РЛОбъёмТвИтого, Данные_8ГЛР.РЛОбъёмТвДуб, Данные_8ГЛР.РЛОбъёмТвБук, Данные_8ГЛР.РЛОбъёмТвЯсень, Данные_8ГЛР.РЛОбъёмТвДругие, Данные_8ГЛР.РЛОбъёмМяИтого, Данные_8ГЛР.РЛОбъёмМяБерёза, Данные_8ГЛР.РЛОбъёмМяОсина, Данные_8ГЛР.РЛОбъёмМяЛипа, Данные_8ГЛР.РЛОбъёмМяДругие, Данные_8ГЛР.ФОбъёмВсего, Данные_8ГЛР.ФОбъёмХвИтого, Данные_8ГЛР.ФОбъёмХвСосна, Данные_8ГЛР.ФОбъёмХвЕль, Данные_8ГЛР.ФОбъёмХвДругие, Данные_8ГЛР.ФОбъёмТвИтого, Данные_8ГЛР.ФОбъёмТвДуб, Данные_8ГЛР.ФОбъёмТвБук, Данные_8ГЛР.ФОбъёмТвЯсень, Данные_8ГЛР.ФОбъёмТвДругие, Данные_8ГЛР.ФОбъёмМяИтого, Данные_8ГЛР.ФОбъёмМяБерёза, Данные_8ГЛР.ФОбъёмМяОсина, Данные_8ГЛР.ФОбъёмМяЛипа, Данные_8ГЛР.ФОбъёмМяДругие " +
                        " FROM Данные_8ГЛР " +
                        " WHERE(((Данные_8ГЛР.КодЛесничества) = '" & Replace(myLesn, "'", "''") & "') And ((Данные_8ГЛР.КодСубъектаРФ) = '" & Replace(mySub, "'", "''") & "')) ) " +
                        " AS Данные_8ГЛР_1 ON Сп_РасчётнаяЛесосека_8.КодВидаРубок = Данные_8ГЛР_1.КодВидаРубок) ON Сп_КатегорииЛесов.КодКЛ = Сп_РасчётнаяЛесосека_8.КодКЛ " +
                        " ORDER BY Сп_КатегорииЛесов.КодСортировки, Сп_РасчётнаяЛесосека_8.КодВидаРубок;"

                ' Writes into the same anchor cell, row 20 and column 4, so both branches fill an
                ' identical template layout.
                CFRXLOut(myWS, strSQL, 20, 4)

                Кресты(myWS, 30, 34, 4, 18)

                Dim Обн_Путь As String = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
                ' The output name follows the same pattern as in the other branch, using the
                ' forestry code passed in.
                Dim Обн_Файл As String = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & Обн_Путь & "\8_ГЛР_" & mySub & "_" & myLesn & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                ' Removes a previous file of the same name so SaveAs can write without prompting.
                If Dir(Обн_Файл) <> "" Then
                    Kill(Обн_Файл)
                End If

                myWB.SaveAs(Filename:=Обн_Файл)

                ' After SaveAs, the workbook has no pending changes, and the references are
                ' cleared before the progress form closes.
                myWB.Close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()

            End If


            ' Quits the Excel instance started above before the process cleanup in KillEXCEL_V
            ' runs.
            fi.quit

            fi = Nothing
            KillEXCEL_V(True)

            cnADO.Close()
            ' The folder shown is rebuilt from the current date rather than reused from Обн_Путь,
            ' which is scoped to the branches.
            MsgBox("Файлы сохранены в папку " & System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now))

        Catch ex As Exception
            ' The error path closes the connection and the progress form and relies on
            ' KillEXCEL_V(True) for Excel, since fi.quit is not called here.
            cnADO.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub

End Module
