' Builds the 12-ГЛР forestry report as Excel workbooks from the OleDb database. It makes one
' workbook for a single лесничество, or one workbook for each лесничество that has data when
' myLesn is "*". Each workbook starts as a fresh copy of the template, opened through Excel
' automation. It is filled with header cells and the query result, marked with Кресты, and saved
' under a folder named after today's date. The connection is closed before each early exit, and
' the error handler also closes the progress form and calls KillEXCEL_V.
Imports System.Data
Imports System.Math
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO.FileSystem
Partial Module L_Отчёты
    Public Sub L_Форма_12_лесн(mySub As String, myLesn As String)

        Dim conn As New System.Data.OleDb.OleDbConnection()
        ' The connection string comes from formatting strConnBD with strBD. Open runs before the
        ' Try, so a failed open is not caught by this method's handler.
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try

            Dim sSQLT As String = ""
            ' This is the template row where query output starts. It is passed to CFRXLOut
            ' together with column 3.
            Const iStr_shablon As Integer = 17
            Dim iNT As Integer = 1


            Dim cmd As New System.Data.OleDb.OleDbCommand

            Dim NameLesn As String = ""
            Dim KT As String = ""


            Dim filename1 As String
            Dim PathAll = System.IO.Directory.GetCurrentDirectory()

            filename1 = PathAll & "\Шаблоны\" & Shablon_GLR_lesn

            ' There is no Finally block, so every early exit must close the connection itself.
            If Dir$(filename1) = "" Then MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn) : conn.Close() : Exit Sub

            L_program.L_СозданиеПапки()


            ' This check runs only after the template check and L_СозданиеПапки have already
            ' happened.
            If mySub = "" Or myLesn = "" Then MsgBox("Не указан субъект или лесничество для формирования отчёта!!!") : conn.Close() : Exit Sub

            ' The first half of the UNION returns the real Данные_12ГЛР rows. The second half adds
            ' a zero row for each Сп_СпособЛВ_12 code, for each лесничество of subject {0} that
            ' has no data row with that КодСЛ. Example: a subject has three codes and one
            ' лесничество has data for only one of them. That лесничество then gets three rows:
            ' one with real values and two with zeros.
            Dim SQLT1 As String = "SELECT GLR1.КодСубъектаРФ, GLR1.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества, GLR1.КодСЛ, SP1.НаименованиеПечать as Наименование, SP1.КодСтроки, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого,  GLR1.НЗБолота, GLR1.НЗПески,  GLR1.НЗПрочие, GLR1.НЗИтого FROM (Словарь_Лесничеств INNER JOIN Данные_12ГЛР AS GLR1 ON (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) AND (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SP1 ON GLR1.КодСЛ = SP1.КодСЛ  UNION SELECT PART1.* FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодСЛ, SP.НаименованиеПечать  as Наименование, SP.КодСтроки, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.НЗБолота, SP.НЗПески, SP.НЗПрочие, SP.НЗИтого FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.НаименованиеПечать, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as НЗБолота, 0 as НЗПески, 0 as НЗПрочие,0 as НЗИтого, Сп_СпособЛВ_12.КодСтроки  FROM Сп_СпособЛВ_12)  AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ)  AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодСЛ FROM Данные_12ГЛР AS CODE)  AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодСЛ = CODE.КодСЛ) WHERE (((CODE.КодСЛ) Is Null)) order by GLR1.КодЛесничества, SP1.КодСтроки"
            ' The wrapper keeps the nine value columns for one subject and лесничество, ordered by
            ' КодСтроки. String.Format later fills {0} and {1}, and {0} also appears inside the
            ' zero-row subquery.
            SQLT1 = "SELECT  D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.НЗБолота, D1.НЗПески, D1.НЗПрочие, D1.НЗИтого FROM (" & SQLT1 & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"

            Dim tApp = CreateObject("Excel.Application")


            If myLesn = "*" Then
                sSQLT = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                cmd = New System.Data.OleDb.OleDbCommand(sSQLT, conn)
                cmd.Parameters.AddWithValue("@sub", mySub)
                ' Only the first row is read. If none matches, NameLesn stays empty.
                rdr = cmd.ExecuteReader()
                While rdr.Read
                    NameLesn = rdr(0)
                    Exit While
                End While
                rdr.Close()

                L_Выполнение_ПБ.Show()
                ' Only лесничества that have rows in Данные_12ГЛР are listed, so a лесничество
                ' without data gets no file in this mode.
                sSQLT = "SELECT distinct Данные_12ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества  FROM Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_12ГЛР.КодСубъектаРФ)=?));"

                Dim iLes As Integer = 0
                cmd = New System.Data.OleDb.OleDbCommand(sSQLT, conn)
                cmd.Parameters.AddWithValue("@sub", mySub)
                rdr = cmd.ExecuteReader()
                While rdr.Read
                    iLes = iLes + 1
                End While
                rdr.Close()

                ' The query is executed again because the previous reader was read to the end and
                ' closed.
                cmd = New System.Data.OleDb.OleDbCommand(sSQLT, conn)
                cmd.Parameters.AddWithValue("@sub", mySub)
                rdr = cmd.ExecuteReader()

                While rdr.Read

                    ' The template is reopened on each pass, so values from the previous
                    ' лесничество do not carry over.
                    myWB = tApp.Workbooks.Open(filename:=filename1)
                    myLesn = rdr(0)
                    KT = rdr(1)
                    myWS = tApp.ActiveWorkbook.Sheets("Форма 12-ГЛР")
                    myWS.select
                    ' Cell (10,3) receives the subject name, (12,3) the лесничество name and (8,4)
                    ' the selected reporting period.
                    myWS.cells(10, 3).value = NameLesn
                    myWS.cells(12, 3).value = KT
                    myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text

                    ' Single quotes are doubled so the codes stay valid inside the quoted SQL
                    ' literals. For example, A'B becomes A''B.
                    sSQLT = String.Format(SQLT1, mySub.Replace("'", "''"), Replace(CStr(rdr(0)), "'", "''"))

                    L_program.CFRXLOut(myWS, sSQLT, iStr_shablon, 3)
                    ' Both branches apply the same Кресты calls: row 41 over columns 3–5 and 8–10,
                    ' and row 43 over columns 3–6 and 8–10.
                    L_program.Кресты(myWS, 41, 41, 3, 5)
                    L_program.Кресты(myWS, 41, 41, 8, 10)
                    L_program.Кресты(myWS, 43, 43, 3, 6)
                    L_program.Кресты(myWS, 43, 43, 8, 10)

                    Dim myDate As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    ' The path is the current directory, then Выходные_документы, then a folder
                    ' named year_month_day without zero padding, then 12-ГЛР_, the Кавычки result
                    ' of the лесничество name, the period and .xls.
                    Dim FNameSave As Object = Directory.GetCurrentDirectory() & "\" & "Выходные_документы" & "\" &
                    myDate & "\" & "12-ГЛР_" & Кавычки(KT) & "_" & _
                    frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    If Dir$(FNameSave) <> "" Then Kill(FNameSave)
                    ' A path over 255 characters is not saved, but the workbook is still closed
                    ' and the loop continues.
                    If Len(FNameSave) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(FNameSave) <> "" Then Kill(FNameSave)
                        myWB.SaveAs(Filename:=FNameSave)
                    End If
                    ' Closing with False discards changes, so Excel does not prompt when the save
                    ' was skipped.
                    myWB.close(False)
                    myWS = Nothing : myWB = Nothing
                End While
                L_Выполнение_ПБ.Close()
            Else

                myWB = tApp.Workbooks.Open(filename:=filename1)
                myWS = tApp.ActiveWorkbook.Sheets("Форма 12-ГЛР")
                myWS.select

                sSQLT = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества  FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ  WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"

                cmd = New System.Data.OleDb.OleDbCommand(sSQLT, conn)
                ' OleDb matches ? placeholders by position, so @sub must be added before @lesn.
                cmd.Parameters.AddWithValue("@sub", mySub)
                cmd.Parameters.AddWithValue("@lesn", myLesn)
                rdr = cmd.ExecuteReader()

                While rdr.Read
                    ' If no row matches, both header values stay empty and the report is still
                    ' produced.
                    NameLesn = rdr(0)
                    KT = rdr(1)
                    Exit While
                End While

                L_Выполнение_ПБ.Show()
                rdr.Close()

                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbCrLf & KT
                myWS.cells(10, 3).value = NameLesn
                myWS.cells(12, 3).value = KT
                myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text

                sSQLT = String.Format(SQLT1, mySub.Replace("'", "''"), myLesn.Replace("'", "''"))

                L_program.CFRXLOut(myWS, sSQLT, iStr_shablon, 3)
                L_program.Кресты(myWS, 41, 41, 3, 5)
                L_program.Кресты(myWS, 41, 41, 8, 10)
                L_program.Кресты(myWS, 43, 43, 3, 6)
                L_program.Кресты(myWS, 43, 43, 8, 10)

                Dim myDate As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                ' Unlike the "*" branch, this branch trims the Кавычки result before building the
                ' file name.
                Dim FNameSave As String = Directory.GetCurrentDirectory() & "\" & "Выходные_документы" & "\" &
                myDate & "\" & "12-ГЛР_" & Trim(Кавычки(KT)) & "_" & _
                frmMain.cmbox_ПериодОтчета.Text & ".xls"

                If Dir$(FNameSave) <> "" Then Kill(FNameSave)

                myWB.SaveAs(Filename:=FNameSave)
                myWB.close
                myWS = Nothing : myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If

            ' Excel is quit first, then KillEXCEL_V(True) is called.
            tApp.quit()
            tApp = Nothing
            L_program.KillEXCEL_V(True)


            conn.Close()
            ' The folder shown is rebuilt from Now, so it is the folder used for saving only while
            ' the day has not changed.
            MsgBox("Файлы сохранены в папку " & Directory.GetCurrentDirectory() & "\" & _
                   "Выходные_документы" & "\" & _
                    Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))

        Catch ex As Exception
            ' The handler closes the connection and the progress form, then calls
            ' KillEXCEL_V(True). Exceptions from both branches end up here.
            conn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            L_program.KillEXCEL_V(True)
        End Try

    End Sub
     
End Module
