' Builds Excel reports of form 12-ГЛР from the database, either one workbook per forestry of a
' region (myLesn = "*") or one workbook for a single forestry. Each workbook is opened from the
' template in the Шаблоны folder under the current directory. Its header cells get the region
' name, the forestry name and the period chosen on the main form. The numeric rows start at row 18
' and are written by CFRXLOut, then tidied by УбратьНули and Кресты before saving under
' Выходные_документы. One OleDb connection and one Excel instance serve the whole run, and the
' reader, workbook and sheet are held in variables declared outside this method.
Imports System.IO
Partial Module L_Отчёты
    Public Sub L_Форма_12_ФГИС_лесн(ByVal mySub As String, ByVal myLesn As String)
        'Форма 12-ГЛР таблицы ФГИС с разбивкой по лесничествам
        ' mySub - переменная с кодом региона
        ' myLesn - переменная с кодом лесничества ('*' - все лесничества субъекта)
        Dim CN As New System.Data.OleDb.OleDbConnection
        ' The connection string is made by inserting strBD into the strConnBD format.
        CN.ConnectionString = String.Format(strConnBD, strBD)
        CN.Open()

        Try
            Dim mySQLstr, myLesnName, mySlName, mySNName As String
            Dim myLine As Integer = 18   'Строка Excel, с которой начинается заполнение ячеек
            Dim myList As Integer = 1    'Номер заполняемого листа
            Dim myPrj, myNewPrj As String
            Dim cmd As New System.Data.OleDb.OleDbCommand
            mySQLstr = ""
            myLesnName = ""
            mySlName = ""

            'Определение имени файла шаблона Excel
            myPrj = "12-ГЛР_шаблон.xlsx" 'нужное имя как у шаблона
            mySNName = System.IO.Directory.GetCurrentDirectory                   'мой ПУТЬ
            myNewPrj = mySNName & "\Шаблоны\" & myPrj
            ' Dir returns an empty string when no file matches, so an empty result means the
            ' template is missing. The connection is closed by hand because the Try has no
            ' Finally.
            Dim Dlina2 As String = Dir(myNewPrj)        'проверяем существует ли файл шаблона
            If Dlina2 = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & myPrj)
                CN.Close()
                Exit Sub
            End If
            'Проверака наличия папки Выходные_документы в директории
            L_СозданиеПапки()

            'Начало проверки
            If mySub = "" Or myLesn = "" Then
                ' This check runs only after the template check and the output-folder call, so an
                ' empty code still leaves those side effects.
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                CN.Close()
                Exit Sub
            End If

            'SQL запрос для заполнения таблицы 
            Dim strSQL As String
            ' The UNION returns real rows from Данные_12ГЛР for every forestry. It adds
            ' zero-filled rows for each line type of Сп_СпособЛВ_12 and each forestry of region
            ' {0} that lacks a data row for that type, found by the LEFT JOIN with CODE.КодСЛ Is
            ' Null. For example, with 10 line types and data for only 3, the other 7 come back as
            ' zeros, so every forestry yields a full set of lines.
            strSQL = "SELECT " &
                                "GLR1.КодСубъектаРФ, " &
                                "GLR1.КодЛесничества, " &
                                "Словарь_Лесничеств.НаименованиеЛесничества, " &
                                "GLR1.КодСЛ, SP1.НаименованиеПечать as Наименование, " &
                                "SP1.КодСтроки, " &
                                "GLR1.ЛЗВГари, " &
                                "GLR1.ЛЗВПогибшие, " &
                                "GLR1.ЛЗВВырубки, " &
                                "GLR1.ЛЗВПрогалины, " &
                                "GLR1.ЛЗВЛесовосстановлениеИтого,  " &
                                "GLR1.НЗБолота, " &
                                "GLR1.НЗПески,  " &
                                "GLR1.НЗПрочие, " &
                                "GLR1.НЗИтого " &
                        "FROM (Словарь_Лесничеств INNER JOIN Данные_12ГЛР AS GLR1 ON (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) AND (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SP1 ON GLR1.КодСЛ = SP1.КодСЛ " &
                        " UNION " &
                        "SELECT PART1.* FROM " &
                        "(SELECT " &
                                "SP.КодСубъектаРФ AS КодСубъектаРФ, " &
                                "SL.КодЛесничества, " &
                                "SL.НаименованиеЛесничества, " &
                                "SP.КодСЛ, " &
                                "SP.НаименованиеПечать  as Наименование, " &
                                "SP.КодСтроки, " &
                                "SP.ЛЗВГари, " &
                                "SP.ЛЗВПогибшие, " &
                                "SP.ЛЗВВырубки, " &
                                "SP.ЛЗВПрогалины, " &
                                "SP.ЛЗВЛесовосстановлениеИтого, " &
                                "SP.НЗБолота, " &
                                "SP.НЗПески, " &
                                "SP.НЗПрочие, " &
                                "SP.НЗИтого " &
                        "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.НаименованиеПечать, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as НЗБолота, 0 as НЗПески, 0 as НЗПрочие,0 as НЗИтого, Сп_СпособЛВ_12.КодСтроки " &
                        " FROM Сп_СпособЛВ_12) " &
                        " AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ) " &
                        " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодСЛ FROM Данные_12ГЛР AS CODE) " &
                        " AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодСЛ = CODE.КодСЛ) WHERE (((CODE.КодСЛ) Is Null)) " &
                        "order by GLR1.КодЛесничества, SP1.КодСтроки"

            ' Wraps the UNION as D1 and keeps only the nine numeric columns in form order. It
            ' filters by forestry {1} and region {0}. Ordering by КодСтроки makes the rows land on
            ' the sheet in line order from row 18.
            strSQL = "SELECT  D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.НЗБолота, D1.НЗПески, D1.НЗПрочие, D1.НЗИтого " &
                "FROM (" & strSQL & ") AS D1" &
                " WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"


            'Задаём переменные для связи с Excel
            Dim exApp = CreateObject("Excel.Application")

            'Формируем отчёт по лесничествам региона
            If myLesn = "*" Then
                ' Only the first row is read (Exit Do). If the region code is not found, mySlName
                ' stays "".
                mySQLstr = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                       "FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                cmd = New System.Data.OleDb.OleDbCommand(mySQLstr, CN)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    mySlName = rdr(0)
                    Exit Do
                Loop
                rdr.Close()

                '/// Вывод формы с прогресс баром ///'
                L_Выполнение_ПБ.Show()

                ' Only forestries that have rows in Данные_12ГЛР for the region are listed. A
                ' forestry with no data gets no workbook in this mode.
                mySQLstr = "SELECT distinct Данные_12ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " &
                       " FROM Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_12ГЛР.КодСубъектаРФ)=?));"

                Dim pc As Integer = 0 '/// Для прогресс бару ///'

                '///  Для выполнения прогресбара ///'
                cmd = New System.Data.OleDb.OleDbCommand(mySQLstr, CN)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                ' A first pass counts the forestries. A data reader cannot be rewound, so the same
                ' query is executed again below for the real loop.
                Do While rdr.Read
                    pc = pc + 1
                Loop '/// Конец формирования прогрессбара  ///'
                rdr.Close()

                '/// Начало выполнения а ячейки ///'
                cmd = New System.Data.OleDb.OleDbCommand(mySQLstr, CN)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    'Формируем наименование файла рабочей книги, обнуляем переменные
                    Dim wbExcel = exApp.Workbooks.Open(filename:=myNewPrj)
                    myWB = wbExcel
                    ' The "*" passed in is overwritten here by each forestry code, which is then
                    ' used in the data query.
                    myLesn = rdr(0)
                    myLesnName = rdr(1)
                    ' ActiveWorkbook is the workbook just opened, so the sheet comes from the
                    ' fresh copy.
                    myWS = exApp.ActiveWorkbook.Sheets("12-ГЛР")
                    myWS.select
                    'Заполняем таблицу Excel
                    myWS.cells(11, 6).value = mySlName
                    myWS.cells(13, 6).value = myLesnName
                    ' The period text from the main form goes into the header and also into the
                    ' file name.
                    myWS.cells(8, 6).value = frmMain.cmbox_ПериодОтчета.Text

                    ' The codes are pasted into the SQL text by String.Format, not passed as
                    ' parameters, so single quotes are doubled. For example, A'B becomes A''B. {0}
                    ' is filled in both the synthesized-row subquery and the outer WHERE.
                    mySQLstr = String.Format(strSQL, mySub.Replace("'", "''"), Replace(myLesn, "'", "''"))

                    '/// Вывод данных на Лист Excel/// '
                    CFRXLOut(myWS, mySQLstr, 18, 2)
                    УбратьНули(myWS, 18, 45, 2, 10)
                    Кресты(myWS, 42, 42, 2, 4)
                    Кресты(myWS, 42, 42, 7, 9)
                    Кресты(myWS, 44, 44, 2, 5)
                    Кресты(myWS, 44, 44, 7, 9)

                    'Сохраняем рабочую книгу в документах и закрываем
                    Dim myNewPrjN = (Year(Date.Now) & "_" & Month(Date.Now) & "_" & DateAndTime.Day(Date.Now))
                    ' The folder name is year_month_day without zero padding, so day 5 gives "_5".
                    ' The file name combines the forestry name passed through Кавычки with the
                    ' period text.
                    Dim myNewFile = Directory.GetCurrentDirectory & "\Выходные_документы\" & myNewPrjN & "\" & "ФГИС_" & "12-ГЛР_" & Кавычки(myLesnName) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"
                    'Проверка длины пути полученного файла
                    If Dir(myNewFile) <> "" Then Kill(myNewFile)
                    ' If the full path exceeds 255 characters, saving is skipped with a message.
                    ' The workbook is still closed and the loop goes on to the next forestry.
                    If Len(myNewFile) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(myNewFile) <> "" Then Kill(myNewFile)
                        myWB.SaveAs(Filename:=myNewFile)
                    End If
                    ' False discards unsaved changes. The book has already been saved, or saving
                    ' was skipped for a long path.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Loop '/// Конец заполнения ячеек ///'

                ' The progress form is closed once every forestry has been processed.
                L_Выполнение_ПБ.Close()
            Else
                'Формируем отчёт по лесничеству
                Dim wbExcel = exApp.Workbooks.Open(filename:=myNewPrj)
                myWB = wbExcel
                myWS = exApp.ActiveWorkbook.Sheets("12-ГЛР")
                myWS.select
                ' The region and forestry names are looked up together. If the pair does not
                ' match, both names stay "" and the header cells are left blank.
                mySQLstr = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " &
                    " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " &
                    " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                cmd = New System.Data.OleDb.OleDbCommand(mySQLstr, CN)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                cmd.Parameters.AddWithValue("@КодЛесничества", myLesn)
                rdr = cmd.ExecuteReader()
                Do While rdr.Read
                    mySlName = rdr(0)
                    myLesnName = rdr(1)
                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()
                rdr.Close()
                ' The progress label shows which forestry is being filled. The form was shown just
                ' above, after the reader loop.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbNewLine & myLesnName
                myWS.cells(11, 6).value = mySlName
                myWS.cells(13, 6).value = myLesnName
                myWS.cells(8, 6).value = frmMain.cmbox_ПериодОтчета.Text

                ' Quotes are doubled in the same way as in the per-forestry loop, because the
                ' codes become part of the SQL text.
                mySQLstr = String.Format(strSQL, mySub.Replace("'", "''"), myLesn.Replace("'", "''"))

                CFRXLOut(myWS, mySQLstr, 18, 2)

                УбратьНули(myWS, 18, 45, 2, 10)
                Кресты(myWS, 42, 42, 2, 4)
                Кресты(myWS, 42, 42, 7, 9)
                Кресты(myWS, 44, 44, 2, 5)
                Кресты(myWS, 44, 44, 7, 9)

                Dim myNewPrjN = (Year(Date.Now) & "_" & Month(Date.Now) & "_" & DateAndTime.Day(Date.Now))
                ' Unlike the loop, this path trims the forestry name and does not check the
                ' 255-character limit before SaveAs.
                Dim myNewFile As String = Directory.GetCurrentDirectory & "\Выходные_документы\" & myNewPrjN & "\" & "ФГИС_" & "12-ГЛР_" & Trim(Кавычки(myLesnName)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"
                If Dir(myNewFile) <> "" Then Kill(myNewFile)
                myWB.SaveAs(Filename:=myNewFile)
                ' Close is called without a SaveChanges argument right after SaveAs.
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If
            ' Excel is quit and its reference cleared before KillEXCEL_V is called with True.
            exApp.quit()
            exApp = Nothing
            KillEXCEL_V(True)
            CN.Close()
        Catch ex As Exception
            ' On any exception, the connection and progress form are closed and the message is
            ' shown. KillEXCEL_V(True) is then called, just as on the normal path.
            CN.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub
End Module
