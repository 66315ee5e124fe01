Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты

#Region "ОТЧЁТ ПО ФОРМЕ 12-ГЛР ДЛЯ ПОДРАЗДЕЛЕНИЙ"
    '==========================================================================================================================================================================
    '==========================================================================================================================================================================
    Public Sub L_Форма_12_суб(ByVal mySub As String)
        'открываем соединение с базой данных
        Dim conn As New OleDbConnection
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try
            Dim sSQL As String = ""
            Dim tFile As String
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim cmdText As String = ""

            Dim CURDIR As String = Directory.GetCurrentDirectory
            tFile = CURDIR + "\Шаблоны\" + Shablon_GLR_sub

            'проверка наличия файла шаблона
            If Dir(tFile) = "" Then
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
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            ' Rows of Данные_12ГЛР_суб, plus a row of zeros for every line of Сп_СпособЛВ_12 that
            ' the subject has no row for; {0} is the subject code.
            Dim sSQLD As String = ("SELECT D1.КодСубъектаРФ, D1.КодСЛ, SP.НаименованиеПечать as Наименование, SP.КодСтроки, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.НЗБолота, D1.НЗПески, D1.НЗПрочие, D1.НЗИтого " _
           & "FROM Сп_СпособЛВ_12 AS SP INNER JOIN Данные_12ГЛР_суб AS D1 ON SP.КодСЛ = D1.КодСЛ " _
           & " UNION " _
           & "SELECT PART1.* " _
           & "FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SP.КодСЛ, SP.НаименованиеПечать as Наименование, SP.КодСтроки, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.НЗБолота, SP.НЗПески, SP.НЗПрочие, SP.НЗИтого " _
            & "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.НаименованиеПечать, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as НЗБолота, 0 as НЗПески, 0 as НЗПрочие, 0 as НЗИтого, Сп_СпособЛВ_12.КодСтроки " _
                 & " FROM Сп_СпособЛВ_12) " _
            & " AS SP) " _
            & " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодСЛ FROM Данные_12ГЛР_суб AS CODE) " _
            & " AS CODE ON (PART1.КодСЛ = CODE.КодСЛ) AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ)" _
            & " WHERE (((CODE.КодСЛ) Is Null))")

            sSQLD = ("SELECT D1.КодСтроки, D1.Наименование, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.НЗБолота, D1.НЗПески, D1.НЗПрочие, D1.НЗИтого" _
                  & " FROM (" & sSQLD & ") AS D1" _
                  & " WHERE (((D1.КодСубъектаРФ)='{0}'))" _
                  & " ORDER BY D1.КодСтроки;")

            Dim ExcelObj = CreateObject("Excel.Application")
            With ExcelObj
                'открываем excel файл шаблона и присваиваем переменной ссылку на рабочую книгу
                myWB = .Workbooks.Open(filename:=tFile)
                'присваиваем переменной ссылку на рабочий лист
                myWS = ExcelObj.ActiveWorkbook.Sheets("Форма 12-ГЛР")
                'делаем лист активным
                myWS.select
            End With

            sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                 & " FROM Словарь_СубъектовРФ  " _
                 & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?));"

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
            myWS.cells(10, 3).value = cmdText
            myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text
            sSQL = String.Format(sSQLD, mySub.Replace("'", "''"))

            '=== внесение из SQL в Excel ==========================================================================================================================================================
            L_program.CFRXLOut(myWS, sSQL, 17, 1)

            'заполняем крестом в Excel там где не должно быть записей
            L_program.Кресты(myWS, 41, 41, 3, 5)
            L_program.Кресты(myWS, 41, 41, 8, 10)
            L_program.Кресты(myWS, 43, 43, 3, 6)
            L_program.Кресты(myWS, 43, 43, 8, 10)

            '=== Сохранение файла в папку 'Выходные_документы' ===================================================================================================================================
            MyYear = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            MyPath = Directory.GetCurrentDirectory + "\Выходные_документы\" & MyYear & "\12-ГЛР_" & "_" & Trim(Кавычки(cmdText)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            If Dir(MyPath) <> "" Then Kill(MyPath)

            If Len(MyPath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                myWB.SaveAs(Filename:=MyPath)
            End If
            'закрываем excel книгу без сохранения
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing

            L_Выполнение_ПБ.Close()
            ExcelObj.quit()
            ExcelObj = Nothing
            KillEXCEL_V(True)
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub

#End Region

#Region "ОТЧЁТ ПО ФОРМЕ 1-ГЛР ДЛЯ ПОДРАЗДЕЛЕНИЙ"
    '==========================================================================================================================================================================
    '==========================================================================================================================================================================
    Public Sub L_Форма_1_суб(ByVal mySub As String)
        'открываем соединение с базой данных
        Dim conn As New OleDbConnection
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try
            Dim sSQL As String = ""
            Dim tFile As String
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim cmdText As String = ""

            Dim CURDIR As String = Directory.GetCurrentDirectory
            tFile = CURDIR + "\Шаблоны\" + Shablon_GLR_sub

            'проверка наличия файла шаблона
            If Dir(tFile) = "" Then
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
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            ' Rows of Данные_1ГЛР_суб, plus a row of zeros for every line of Сп_ЦелевоеНазначение_1
            ' that the subject has no row for; {0} is the subject code.
            Dim sSQLD As String = ("SELECT D1.КодСубъектаРФ, D1.КодЦН, SP.НаименованиеПечать as Наименование, SP.КодСтроки, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, " _
           & "D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего " _
           & "FROM Сп_ЦелевоеНазначение_1 AS SP INNER JOIN Данные_1ГЛР_суб AS D1 ON SP.КодЦН = D1.КодЦН " _
           & " UNION " _
           & "SELECT PART1.* " _
           & "FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SP.КодЦН, SP.НаименованиеПечать as Наименование, SP.КодСтроки, SP.ОбщаяПлощадьЛесов, SP.ЛЗПокрытые, SP.ЛЗПокрытыеЛесКультуры, SP.ЛЗННесомкнувшиеся, SP.ЛЗНПитомники, SP.ЛЗНРедины, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.ЛЗВсего, " _
           & "SP.НЗПашни, SP.НЗСенокосы, SP.НЗПастбища, SP.НЗВоды, SP.НЗСады, SP.НЗДороги, SP.НЗУсадьбы, SP.НЗБолота, SP.НЗПески, SP.НЗЛедники, SP.НЗПрочие, SP.НЗВсего " _
            & "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЦелевоеНазначение_1.КодЦН, Сп_ЦелевоеНазначение_1.НаименованиеПечать, 0 as ОбщаяПлощадьЛесов, 0 as ЛЗПокрытые, 0 as ЛЗПокрытыеЛесКультуры, 0 as ЛЗННесомкнувшиеся, 0 as ЛЗНПитомники, 0 as ЛЗНРедины, " _
            & "0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as ЛЗВсего, 0 as НЗПашни, 0 as НЗСенокосы, 0 as НЗПастбища, 0 as НЗВоды, 0 as НЗСады, 0 as НЗДороги, 0 as НЗУсадьбы, " _
            & "0 as НЗБолота, 0 as НЗПески, 0 as НЗЛедники, 0 as НЗПрочие, 0 as НЗВсего, Сп_ЦелевоеНазначение_1.КодСтроки " _
                 & " FROM Сп_ЦелевоеНазначение_1) " _
            & " AS SP) " _
            & " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЦН FROM Данные_1ГЛР_суб AS CODE) " _
            & " AS CODE ON (PART1.КодЦН = CODE.КодЦН) AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ)" _
            & " WHERE (((CODE.КодЦН) Is Null))")

            sSQLD = ("SELECT D1.Наименование, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, " _
                  & "D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего" _
                  & " FROM (" & sSQLD & ") AS D1" _
                  & " WHERE (((D1.КодСубъектаРФ)='{0}'))" _
                  & " ORDER BY D1.КодСтроки;")

            Dim ExcelObj = CreateObject("Excel.Application")
            With ExcelObj
                'открываем excel файл шаблона и присваиваем переменной ссылку на рабочую книгу
                myWB = .Workbooks.Open(filename:=tFile)
                'присваиваем переменной ссылку на рабочий лист
                myWS = ExcelObj.ActiveWorkbook.Sheets("Форма 1-ГЛР")
                'делаем лист активным
                myWS.select
            End With

            sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                 & " FROM Словарь_СубъектовРФ  " _
                 & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?));"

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
            myWS.cells(10, 6).value = cmdText
            myWS.cells(8, 10).value = frmMain.cmbox_ПериодОтчета.Text
            sSQL = String.Format(sSQLD, mySub.Replace("'", "''"))

            '=== внесение из SQL в Excel ==========================================================================================================================================================
            L_program.CFRXLOut(myWS, sSQL, 19, 1)

            'заполняем крестом в Excel там где не должно быть записей
            L_program.Кресты(myWS, 47, 50, 4, 25)

            '=== Сохранение файла в папку 'Выходные_документы' ===================================================================================================================================
            MyYear = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            MyPath = Directory.GetCurrentDirectory + "\Выходные_документы\" & MyYear & "\1-ГЛР_" & "_" & Trim(Кавычки(cmdText)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            If Dir(MyPath) <> "" Then Kill(MyPath)

            If Len(MyPath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                myWB.SaveAs(Filename:=MyPath)
            End If
            'закрываем excel книгу без сохранения
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing

            L_Выполнение_ПБ.Close()
            ExcelObj.quit()
            ExcelObj = Nothing
            KillEXCEL_V(True)
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub

#End Region
    '==========================================================================================================================================================================

End Module
