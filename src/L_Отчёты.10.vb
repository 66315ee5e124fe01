' Builds the form 13-GLR report for one subject. It checks the template and the subject code, then
' opens the Excel template through late-bound automation. It fills the header with the subject's
' name and the chosen period, and writes one row per forest-culture line from a query starting at
' row 19. Lines with no data for the subject still appear filled with zeros, because the query
' unions them in from the dictionary. The workbook is saved under a dated folder, then Excel is
' quit and leftover Excel processes are killed, both on success and in the Catch block.
Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты

#Region "ОТЧЁТ ПО ФОРМЕ 13-ГЛР ДЛЯ ПОДРАЗДЕЛЕНИЙ"
    '==========================================================================================================================================================================
    '==========================================================================================================================================================================
    Public Sub L_Форма_13_суб(ByVal mySub As String)
        'открываем соединение с базой данных
        Dim conn As New OleDbConnection
        ' The connection is opened before the Try, so a failure to open goes to the caller rather
        ' than to the message box below.
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try
            Dim sSQL As String = ""
            Dim ROWSstr = 19
            Dim COLstr = 1
            Dim tFile As String
            Dim cmd As OleDbCommand = New OleDbCommand()

            Dim cmdText As String = ""
            Dim ПериодОтчета As String = ""

            Dim CURDIR As String = Directory.GetCurrentDirectory
            ' The template is looked up relative to the process's current working directory, which
            ' may differ from the executable's folder.
            tFile = CURDIR + "\Шаблоны\" + Shablon_GLR_sub

            'проверка наличия файла шаблона
            If Dir(tFile) = "" Then
                ' The Try has no Finally, so each early exit must close the connection itself.
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                conn.Close()
                Exit Sub
            End If

            'проверяем наличие папки сохранения рабочих документов и если её нет, то создаём
            L_СозданиеПапки()

            Dim MyYear As String
            Dim MyPath As String

            'проверка наличия выбарнного субъекта

            If mySub = "" Then
                ' Returns before any query runs or Excel starts, so an empty code never reaches
                ' String.Format below.
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            ' The first half returns real data rows for every subject. The second half makes a
            ' zero-filled row for each dictionary culture tagged with subject '{0}'. The LEFT JOIN
            ' with Is Null keeps only cultures that have no data row for that subject, so every
            ' form line appears exactly once.
            Dim sSQLD As String = ("SELECT D1.КодСубъектаРФ, D1.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, D1.ЛесНасажденияПГ, D1.ПогиблоПГ, D1.ВырубленоПГ, D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, D1.ПроведеноЛВМероприятий, D1.ЛесНасаждения, D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано " _
           & "FROM Сп_ЛесКультуры_13 AS SP INNER JOIN Данные_13ГЛР_суб AS D1 ON SP.КодЛесКультуры = D1.КодЛесКультуры " _
           & " UNION " _
           & "SELECT PART1.* " _
           & "FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SP.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки,  SP.ЛесНасажденияВсегоПО, SP.НесомкнувшиесяВсегоПО, SP.ЛесНасажденияПГ, SP.ПогиблоПГ, SP.ВырубленоПГ, SP.ЛесНасажденияПринято, SP.НесомкнувшиесяПринято, SP.ЛесНасажденияПередано, SP.НесомкнувшиесяПередано, SP.ПроведеноЛВМероприятий, SP.ЛесНасаждения, SP.НесомкнувшиесяВсего, SP.НесомкнувшиесяНеуд, SP.Списано " _
            & "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЛесКультуры_13.КодЛесКультуры, Сп_ЛесКультуры_13.НаименованиеПечать, 0 as ЛесНасажденияВсегоПО, 0 as НесомкнувшиесяВсегоПО,  0 as ЛесНасажденияПГ, 0 as ПогиблоПГ,  0 as ВырубленоПГ,  0 as ЛесНасажденияПринято,  0 as НесомкнувшиесяПринято,  0 as ЛесНасажденияПередано,  0 as НесомкнувшиесяПередано, 0 as ПроведеноЛВМероприятий,  0 as ЛесНасаждения, 0 as НесомкнувшиесяВсего,  0 as НесомкнувшиесяНеуд,  0 as Списано, Сп_ЛесКультуры_13.КодСтроки " _
                 & " FROM Сп_ЛесКультуры_13) " _
            & " AS SP) " _
            & " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесКультуры FROM Данные_13ГЛР_суб AS CODE) " _
            & " AS CODE ON (PART1.КодЛесКультуры = CODE.КодЛесКультуры) AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ)" _
            & " WHERE (((CODE.КодЛесКультуры) Is Null))")

            ' Wraps the union, keeps only the chosen subject and sorts by КодСтроки so rows land
            ' on the form in line order. The placeholder {0} occurs twice and both get the same
            ' value.
            sSQLD = ("SELECT D1.КодСтроки, D1.Наименование, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, D1.ЛесНасажденияПГ, D1.ПогиблоПГ, D1.ВырубленоПГ, D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, D1.ПроведеноЛВМероприятий, D1.ЛесНасаждения, D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано" _
                  & " FROM (" & sSQLD & ") AS D1" _
                  & " WHERE (((D1.КодСубъектаРФ)='{0}'))" _
                  & " ORDER BY D1.КодСтроки;")

            ' myWB and myWS are module-level and are set to Nothing after saving so no reference
            ' to the workbook is kept.
            Dim ExcelObj = CreateObject("Excel.Application")
            With ExcelObj
                'открываем excel файл шаблона и присваиваем переменной ссылку на рабочую книгу (чтобы избежать использование ActiveWorkbook)
                myWB = .Workbooks.Open(filename:=tFile)
                'присваиваем переменной ссылку на рабочий лист (чтобы избежать использование ActiveSheet)
                myWS = ExcelObj.ActiveWorkbook.Sheets("Форма 13-ГЛР")
                'делаем лист активным
                myWS.select
            End With

            sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                 & " FROM Словарь_СубъектовРФ  " _
                 & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?));"

            ' The name is read with a parameter, and only the first row is used. If the code is
            ' not in the dictionary, cmdText stays empty and the header and file name get no
            ' subject name.
            cmd = New OleDbCommand(sSQL, conn)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader
            While rdr.Read
                'заполняем наименование субъекта по выбранному коду субъекта
                cmdText = rdr.Item(0)
                Exit While
            End While

            L_Выполнение_ПБ.Show()
            rdr.Close()

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту"
            ' Header cells of the template: row 10 column 4 takes the subject name, and row 8
            ' column 5 takes the report period from the main form.
            myWS.cells(10, 4).value = cmdText
            myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text
            ' Quotes are doubled before formatting, so a code O'B becomes 'O''B' inside the SQL
            ' literal instead of ending it.
            sSQL = String.Format(sSQLD, mySub.Replace("'", "''"))

            '=== внесение из SQL в Excel ==========================================================================================================================================================
            'вызываем функцию внесения из SQL в Excel
            L_program.CFRXLOut(myWS, sSQL, 19, 1)

            'заполняем крестом в Excel там где не должно быть записей
            L_program.Кресты(myWS, 36, 48, 3, 11)
            ' The rows 31–35 crosses are applied in separate spans so the columns between them
            ' keep their values.
            L_program.Кресты(myWS, 31, 35, 3, 3)
            L_program.Кресты(myWS, 31, 35, 5, 5)
            L_program.Кресты(myWS, 31, 35, 7, 8)
            L_program.Кресты(myWS, 31, 35, 10, 10)
            L_program.Кресты(myWS, 31, 35, 13, 13)

            '=== Сохранение файла в папку 'Выходные_документы' ===================================================================================================================================
            MyYear = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            ' The folder is named from year, month and day joined by underscores without zero
            ' padding. The file name uses the subject name passed through Кавычки and trimmed,
            ' plus the period text.
            MyPath = Directory.GetCurrentDirectory + "\Выходные_документы\" & MyYear & "\13-ГЛР_" & "_" & Trim(Кавычки(cmdText)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            If Dir(MyPath) <> "" Then Kill(MyPath)

            ' Longer paths are refused with a message, and the workbook is then closed below
            ' without being saved.
            If Len(MyPath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                If Dir(MyPath) <> "" Then
                    Kill(MyPath)
                End If
                myWB.SaveAs(Filename:=MyPath)
            End If
            'закрываем excel книгу без сохранения
            myWB.close(False)
            'обнуляем переменные рабочей книги и рабочен страницы
            myWS = Nothing
            myWB = Nothing

            L_Выполнение_ПБ.Close()
            ' Quitting and releasing the late-bound object comes before KillEXCEL_V so the forced
            ' cleanup only catches what remains.
            ExcelObj.quit()
            ExcelObj = Nothing
            KillEXCEL_V(True)
            conn.Close()
        Catch ex As Exception
            ' On any error the same cleanup runs, but the workbook is not closed explicitly and is
            ' left to KillEXCEL_V.
            conn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub

#End Region
    '==========================================================================================================================================================================

End Module
