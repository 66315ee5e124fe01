' Builds the 1-ГЛР forestry report as Excel workbooks from the "01-ГЛР_шаблон.xlsx" template,
' filled from an Access/OleDb database over one open connection. With a forestry code of "*", it
' writes one workbook for each forestry unit that has data for the subject; otherwise it writes
' one workbook for the given unit. For each workbook it writes the header cells and fills the data
' rows from one SQL query, starting at row 20, column 2. It then runs the Нули and Кресты checks
' and saves under a dated output folder. Excel is quit and KillEXCEL_V is called at the end and on
' any exception.
Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты

    Sub L_Форма_1_ФГИС_лесн(mySub As String, myLesn As String)
        Dim myConnectionA As New OleDb.OleDbConnection ' создаем подключение 


        ' The connection string is built by inserting strBD into the strConnBD format, so the
        ' database file comes from that shared setting.
        myConnectionA.ConnectionString = String.Format(strConnBD, strBD)
        myConnectionA.Open() ' открываем подключение 

        ' Every exit path must close myConnectionA itself, because Close is not in a Finally
        ' block; this covers both early Exit Sub branches, the normal end and the Catch.
        Try


            Dim sqlCODE As String = ""

            Dim myRow As Integer = 14
            Dim myCol As Integer = 1
            Dim strFilenameXLS As String

            Dim myCMnd As New OleDb.OleDbCommand ' команда к БД

            Dim myLes As String = ""
            Dim myMer As String = ""

            Dim FileName1 As String = "01-ГЛР_шаблон.xlsx"
            Dim myPath As String = System.IO.Directory.GetCurrentDirectory() ' путь, где будут создаваться папки и файлы

            strFilenameXLS = myPath & "\Шаблоны\" & FileName1

            ' Dir returns an empty string when no such file exists, so the template check happens
            ' before Excel or any query is started.
            If Dir(strFilenameXLS, FileAttribute.Normal) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & FileName1)
                myConnectionA.Close()
                Exit Sub
            End If

            L_СозданиеПапки()


            '---------------------------------------------

            If mySub = "" Or myLesn = "" Then
                ' Neither early exit has created Excel yet, so only the connection needs closing
                ' here.
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                myConnectionA.Close()
                Exit Sub
            End If

            '---------------------------------------------

            Dim strSQL As String
            ' The first half of the UNION returns real data rows whose target-purpose code has a
            ' non-null КодСтрокиФГИС. The second half builds a zero-filled row for every such code
            ' and for every forestry unit of subject '{0}' in the dictionary. The LEFT JOIN with
            ' "CODE.КодЦН Is Null" keeps only the zero rows that have no real data row. As a
            ' result, each reportable code appears once per unit, with zeros where no data exists.
            strSQL = "SELECT GLR1.КодСубъектаРФ, GLR1.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества, GLR1.КодЦН, SP1.НаименованиеПечать as Наименование, SP1.КодСтрокиФГИС as КодСтроки, GLR1.ОбщаяПлощадьЛесов, GLR1.ЛЗПокрытые, GLR1.ЛЗПокрытыеЛесКультуры, GLR1.ЛЗННесомкнувшиеся, GLR1.ЛЗНПитомники, GLR1.ЛЗНРедины, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого, GLR1.ЛЗВсего, GLR1.НЗПашни, GLR1.НЗСенокосы, GLR1.НЗПастбища, GLR1.НЗВоды, GLR1.НЗСады, GLR1.НЗДороги, GLR1.НЗУсадьбы, GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗЛедники, GLR1.НЗПрочие, GLR1.НЗВсего FROM (Словарь_Лесничеств INNER JOIN Данные_1ГЛР AS GLR1 ON (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) AND (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SP1 ON GLR1.КодЦН = SP1.КодЦН WHERE ((Not (SP1.КодСтрокиФГИС) Is Null))  UNION SELECT PART1.* FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЦН, SP.НаименованиеПечать  as Наименование, SP.КодСтрокиФГИС as КодСтроки, SP.ОбщаяПлощадьЛесов, SP.ЛЗПокрытые, SP.ЛЗПокрытыеЛесКультуры, SP.ЛЗННесомкнувшиеся, SP.ЛЗНПитомники, SP.ЛЗНРедины, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.ЛЗВсего, SP.НЗПашни, SP.НЗСенокосы, SP.НЗПастбища, SP.НЗВоды, SP.НЗСады, SP.НЗДороги, SP.НЗУсадьбы, SP.НЗБолота, SP.НЗПески, SP.НЗЛедники, SP.НЗПрочие, SP.НЗВсего FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЦелевоеНазначение_1.КодЦН, Сп_ЦелевоеНазначение_1.НаименованиеПечать, 0 as ОбщаяПлощадьЛесов, 0 as ЛЗПокрытые, 0 as ЛЗПокрытыеЛесКультуры, 0 as ЛЗННесомкнувшиеся, 0 as ЛЗНПитомники, 0 as ЛЗНРедины, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as ЛЗВсего,0 as НЗПашни, 0 as НЗСенокосы, 0 as НЗПастбища, 0 as НЗВоды, 0 as НЗСады, 0 as НЗДороги, 0 as НЗУсадьбы, 0 as НЗБолота, 0 as НЗПески, 0 as НЗЛедники, 0 as НЗПрочие,0 as НЗВсего, Сп_ЦелевоеНазначение_1.КодСтрокиФГИС  FROM Сп_ЦелевоеНазначение_1)  AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ WHERE ((Not (SP.КодСтрокиФГИС) Is Null)))  AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодЦН FROM Данные_1ГЛР AS CODE)  AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодЦН = CODE.КодЦН) WHERE (((CODE.КодЦН) Is Null)) "
            ' The union is wrapped to keep only the numeric columns for unit {1} of subject {0},
            ' ordered by КодСтроки. That ordering is the sequence in which rows land on the sheet
            ' from row 20 downward.
            strSQL = "SELECT D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (" & strSQL & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"


            ' Excel is late-bound through COM, so the calls on myEXCEL, myWB and myWS are resolved
            ' at run time. rdr, myWB and myWS are not local; they are module-level variables.
            Dim myEXCEL As Object = CreateObject("Excel.Application")

            If myLesn = "*" Then


                '---------------------------------------------
                sqlCODE = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                myCMnd = New OleDb.OleDbCommand(sqlCODE, myConnectionA)
                myCMnd.Parameters.AddWithValue("?", mySub)
                rdr = myCMnd.ExecuteReader()
                ' Only the first row is used. If the subject code is absent, myLes stays "" and
                ' the subject name cell is left blank.
                Do While rdr.Read()

                    myLes = rdr(0)

                    Exit Do
                Loop

                rdr.Close()

                L_Выполнение_ПБ.Show()

                ' подсчёт числа записей

                sqlCODE = "SELECT distinct Данные_1ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & " FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_1ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & " WHERE (((Данные_1ГЛР.КодСубъектаРФ)=?));"
                Dim cnt_Лесничеств As Integer = 0
                myCMnd = New OleDb.OleDbCommand(sqlCODE, myConnectionA)
                myCMnd.Parameters.AddWithValue("?", mySub)
                rdr = myCMnd.ExecuteReader()
                Do While rdr.Read()
                    cnt_Лесничеств += 1
                Loop
                rdr.Close()



                ' The same unit query is run again to drive the loop. Reassigning sqlCODE inside
                ' the loop does not affect this command, because the command already holds its
                ' text.
                myCMnd = New OleDb.OleDbCommand(sqlCODE, myConnectionA)
                myCMnd.Parameters.AddWithValue("?", mySub)
                rdr = myCMnd.ExecuteReader()
                Do While rdr.Read()
                    ' The template is reopened on every pass, so each unit starts from a clean
                    ' sheet rather than the previous unit's values.
                    myWB = myEXCEL.Workbooks.Open(filename:=strFilenameXLS)
                    ' myLesn is overwritten with the current unit code, so after this loop it no
                    ' longer holds "*".
                    myLesn = rdr(0)
                    myMer = rdr(1)


                    myWS = myEXCEL.ActiveWorkbook.Sheets("1-ГЛР")
                    myWS.select()
                    myWS.cells(11, 5).value = myLes
                    myWS.cells(13, 5).value = myMer
                    myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text

                    ' The subject code has its single quotes doubled before being inserted as {0};
                    ' the unit code from the reader is inserted as {1}.
                    sqlCODE = String.Format(strSQL, mySub.Replace("'", "''"), rdr(0))

                    CFRXLOut(myWS, sqlCODE, 20, 2)
                    ' контроль нулями
                    Call L_program.Нули(myWS, 20, 49, 2, 25)
                    '  проверки крестами
                    Call L_program.Кресты(myWS, 46, 49, 4, 25)


                    ' The month and day are not zero-padded, so a single-digit month or day gives
                    ' a single digit in the folder name.
                    Dim myDATE As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)

                    Dim myFilename As Object
                    ' The file name combines the unit name, passed through Кавычки, and the report
                    ' period text from the main form. Two units with the same resulting name would
                    ' overwrite each other within one run.
                    myFilename = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & myDATE & "\01-ГЛР_ФГИС_" & L_program.Кавычки(myMer) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"


                    If Dir(myFilename, FileAttribute.Normal) <> "" Then
                        Kill(myFilename)
                    End If


                    ' проверить длину строки
                    If Len(myFilename) > 255 Then
                        ' When the full path is longer than 255 characters, the workbook is not
                        ' saved. It is still closed without saving below, and the loop moves on to
                        ' the next unit.
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else

                        If Dir(myFilename, FileAttribute.Normal) <> "" Then
                            Kill(myFilename)
                        End If

                        myWB.SaveAs(Filename:=myFilename)

                    End If

                    ' Passing False discards changes, so the already-saved or unsaveable workbook
                    ' closes without asking to save.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Loop
                rdr.Close()

                L_Выполнение_ПБ.Close()
            Else

                ' In the single-unit branch the template is opened before the names are looked up,
                ' and it is filled even if the lookup finds no row.
                myWB = myEXCEL.Workbooks.Open(filename:=strFilenameXLS)

                myWS = myEXCEL.ActiveWorkbook.Sheets("1-ГЛР")
                myWS.select()


                ' выбор правильного субъекта и лесничества
                sqlCODE = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                myCMnd = New OleDb.OleDbCommand(sqlCODE, myConnectionA)
                myCMnd.Parameters.AddWithValue("?", mySub)
                myCMnd.Parameters.AddWithValue("?", myLesn)
                rdr = myCMnd.ExecuteReader()
                ' Only the first matching row is read. If the subject or unit pair does not exist,
                ' myLes and myMer stay "", and the file name then has an empty unit part.
                Do While rdr.Read()

                    myLes = rdr(0)
                    myMer = rdr(1)


                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()

                rdr.Close()
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbNewLine & myMer

                '--------------------------------------------------

                myWS.cells(11, 5).value = myLes
                myWS.cells(13, 5).value = myMer
                myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text

                ' Both codes have their single quotes doubled because they are inserted straight
                ' into the query text.
                sqlCODE = String.Format(strSQL, mySub.Replace("'", "''"), myLesn.Replace("'", "''"))

                CFRXLOut(myWS, sqlCODE, 20, 2)
                ' контроль нулями
                Call L_program.Нули(myWS, 20, 49, 2, 25)
                '  проверки крестами
                Call L_program.Кресты(myWS, 46, 49, 4, 25)

                Dim myDATE As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)


                Dim myFilename As String
                ' Unlike the "*" branch, the unit name is trimmed here, so leading or trailing
                ' spaces do not reach the file name.
                myFilename = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & myDATE & "\01-ГЛР_ФГИС_" & Trim(L_program.Кавычки(myMer)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"


                If Dir(myFilename, FileAttribute.Normal) <> "" Then
                    Kill(myFilename)
                End If


                ' No path-length check is made in this branch, so a path that is too long surfaces
                ' as an exception handled by the Catch.
                myWB.SaveAs(Filename:=myFilename)

                myWB.close()

                myWS = Nothing
                myWB = Nothing

                L_Выполнение_ПБ.Close()
            End If
            ' Excel is quit through COM first, and then KillEXCEL_V is called for the same cleanup
            ' the Catch uses.
            myEXCEL.quit()
            myEXCEL = Nothing

            ' закрываем EXCEL
            Call KillEXCEL_V(True)


            myConnectionA.Close()
        Catch ex As Exception
            ' On any failure, the connection and progress form are closed and the message is
            ' shown. Excel is not quit through COM here; the Excel cleanup is left to KillEXCEL_V.
            myConnectionA.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            ' закрываем EXCEL
            Call KillEXCEL_V(True)

        End Try
    End Sub


End Module
