' Builds the 1-GLR Excel report for one subject, broken down by forestry, by reading an OleDb
' database and filling a copy of a workbook template. The subject code drives three stages: it
' looks up the subject name, lists the subject's forestries, then counts and fetches per-forestry
' rows from a union query that pads missing target-purpose rows with zeros. The template sheet is
' grown to fit the counted rows before any data is written. Each forestry is then written as a
' bold header followed by its rows. The workbook is saved under a dated output folder, and Excel
' is shut down on both the success and the error path.
Imports System.Data.OleDb

Partial Module L_Отчёты

    Public Sub L_Форма_1_суб_лесн(ByVal mySub As String)

        ' The connection is opened before the Try. Because there is no Finally block, every exit
        ' inside the Try, including the early Exit Sub checks, closes it explicitly.
        Dim cnBD1 As New OleDbConnection
        cnBD1.ConnectionString = String.Format(mdlПараметры.strConnBD, mdlПараметры.strBD)
        cnBD1.Open()
        Try

            Dim strsql1 As String = ""
            ' in_Row is the next sheet row to write. 19 is the first row of the template's data
            ' area, where the cleared range A19:Y50 also begins.
            Dim in_Row As Integer = 19
            Dim in_Count As Integer = 1
            Dim myWB As String
            Dim Sql_Text As String
            Dim cmd As OleDbCommand = New OleDbCommand

            Dim strНаименованиеСубъекта As String = ""
            Dim strНаименованиеЛесничества As String = ""
            Dim strКодЛесничества As String = ""

            Dim strDirectory As String = System.IO.Directory.GetCurrentDirectory
            myWB = strDirectory & "\Шаблоны\" & mdlПараметры.Shablon_GLR_lesn

            ' Dir finds no match when the template is missing, so the method stops before any
            ' query or Excel work.
            If Dir(myWB) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " + mdlПараметры.Shablon_GLR_lesn)
                cnBD1.Close()
                Exit Sub
            End If

            Call L_СозданиеПапки()

            If mySub = "" Then
                MsgBox("Не указан субъект для формирования отчёта!!!")
                cnBD1.Close()
                Exit Sub
            Else
            End If

            '  Сохраняем в переменную название субъекта
            strsql1 = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " _
                      & "FROM Словарь_СубъектовРФ " _
                      & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cmd = New OleDbCommand(strsql1, cnBD1)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            ' rdr is not declared in this method, so it is state shared outside it. Each reader is
            ' closed before the next ExecuteReader on the same connection. Only the first row is
            ' read; if the code is not found, the name stays empty and the header cell is written
            ' blank.
            rdr = cmd.ExecuteReader
            While rdr.Read
                strНаименованиеСубъекта = CType(rdr.Item(0), String)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()

            strsql1 = "SELECT  Словарь_Лесничеств.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " _
                 & " FROM  Словарь_Лесничеств  " _
                 & " WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?));"

            Dim local_in_count As Integer = 0
            '   Количество лесничеств
            cmd = New OleDbCommand(strsql1, cnBD1)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader
            ' The same forestry query runs twice: here only to count rows, and later to write each
            ' forestry. This count is the number of forestry header lines the sheet needs.
            While rdr.Read
                local_in_count = local_in_count + 1
            End While
            rdr.Close()

            '   В этом запросе конкретные данные заменяем на '' и собираем выборки пересекающихся строк ОДЗ где надо и не надо
            Dim strsql3 As String = "SELECT GLR1.КодСубъектаРФ, GLR1.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества, GLR1.КодЦН, SP1.НаименованиеПечать as Наименование, " _
                       & "SP1.КодСтроки, GLR1.ОбщаяПлощадьЛесов, GLR1.ЛЗПокрытые, GLR1.ЛЗПокрытыеЛесКультуры, GLR1.ЛЗННесомкнувшиеся, GLR1.ЛЗНПитомники, " _
                       & "GLR1.ЛЗНРедины, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого, " _
                       & "GLR1.ЛЗВсего, GLR1.НЗПашни, GLR1.НЗСенокосы, GLR1.НЗПастбища, GLR1.НЗВоды, GLR1.НЗСады, GLR1.НЗДороги, " _
                       & "GLR1.НЗУсадьбы, GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗЛедники, GLR1.НЗПрочие, GLR1.НЗВсего " _
                       & "FROM (Словарь_Лесничеств INNER JOIN Данные_1ГЛР AS GLR1 ON (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) " _
                       & "AND (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SP1 ON GLR1.КодЦН = SP1.КодЦН  " _
                       & "UNION SELECT PART1.* " _
                       & "FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЦН, " _
                       & "SP.НаименованиеПечать  as Наименование, SP.КодСтроки, SP.ОбщаяПлощадьЛесов, SP.ЛЗПокрытые, SP.ЛЗПокрытыеЛесКультуры, " _
                       & "SP.ЛЗННесомкнувшиеся, SP.ЛЗНПитомники, SP.ЛЗНРедины, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, " _
                       & "SP.ЛЗВЛесовосстановлениеИтого, SP.ЛЗВсего, SP.НЗПашни, SP.НЗСенокосы, SP.НЗПастбища, SP.НЗВоды, SP.НЗСады, " _
                       & "SP.НЗДороги, SP.НЗУсадьбы, SP.НЗБолота, SP.НЗПески, SP.НЗЛедники, " _
                       & "SP.НЗПрочие, SP.НЗВсего FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЦелевоеНазначение_1.КодЦН, " _
                       & "Сп_ЦелевоеНазначение_1.НаименованиеПечать, 0 as ОбщаяПлощадьЛесов, " _
                       & "0 as ЛЗПокрытые, 0 as ЛЗПокрытыеЛесКультуры, " _
                       & "0 as ЛЗННесомкнувшиеся, 0 as ЛЗНПитомники, 0 as ЛЗНРедины, " _
                       & "0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, " _
                       & "0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, " _
                       & "0 as ЛЗВсего,0 as НЗПашни, 0 as НЗСенокосы, 0 as НЗПастбища, " _
                       & "0 as НЗВоды, 0 as НЗСады, 0 as НЗДороги, 0 as НЗУсадьбы, " _
                       & "0 as НЗБолота, 0 as НЗПески, 0 as НЗЛедники, 0 as НЗПрочие," _
                       & "0 as НЗВсего, Сп_ЦелевоеНазначение_1.КодСтроки  FROM Сп_ЦелевоеНазначение_1) " _
                       & " AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ) " _
                       & " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодЦН " _
                       & "FROM Данные_1ГЛР AS CODE) " _
                       & " AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) " _
                       & "AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодЦН = CODE.КодЦН) " _
                       & "WHERE (((CODE.КодЦН) Is Null)) order by GLR1.КодЛесничества, SP1.КодСтроки"

            '  В этом запросе конкретные данные заменяем на '' записывая результат в строку Sql_Text делаем выборку по субъекту
            Sql_Text = "SELECT Count(D1.КодСтроки) AS [Кол] FROM (" _
                       & strsql3 _
                       & ") AS D1 " _
                       & "WHERE (((D1.КодСубъектаРФ)='{0}'));"

            '   Этот запрос имен заменяющих коды на текст а также результат объединения запросов
            strsql3 = "SELECT D1.Наименование, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, " _
                      & "D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, " _
                      & "D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, " _
                      & "D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, " _
                      & "D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (" _
                      & strsql3 _
                      & ") AS D1 " _
                      & "WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) " _
                      & "ORDER BY D1.КодСтроки;"

            '   В cmd сохраняем реальное количество строк.
            cmd = New OleDbCommand(String.Format(Sql_Text, Replace(mySub, "'", "''")), cnBD1)
            ' The union's first part takes real 1-GLR rows joined to their forestry and
            ' target-purpose line. The second part pairs every target-purpose line with every
            ' forestry of the subject given in '{0}', with all areas zero, and keeps only the
            ' pairs that have no data row. Each forestry therefore gets one row per target-purpose
            ' line, either real or zero. Sql_Text counts these rows for the subject, with quotes
            ' in mySub doubled so they stay inside the literal. The scalar result is converted to
            ' Integer implicitly.
            Dim strCom As Integer = cmd.ExecuteScalar
            '   Добавляем строки заголовков лесничеств

            strCom = strCom + local_in_count - 1

            Dim ObjExcel1 As Object = CreateObject("Excel.Application")

            mdlПараметры.myWB = ObjExcel1.Workbooks.Open(filename:=myWB)
            mdlПараметры.myWS = ObjExcel1.ActiveWorkbook.Sheets("Форма 1-ГЛР")
            mdlПараметры.myWS.select()
            '   На всякий случай очищаем область данных.
            mdlПараметры.myWS.Range("A19:Y50").ClearContents()
            ' Если количество строк данных не умещается в шаблон строк, вставляем строки.
            If strCom - 32 > 0 Then
                ' strCom then holds the data rows plus one header per forestry, minus one. The
                ' template area A19:Y50 has 32 rows, so the loop inserts strCom - 31 rows at row
                ' 20, inside that area. Example: 100 data rows over 3 forestries give 102, and the
                ' loop from 0 to 70 inserts 71 rows.
                For i = 0 To strCom - 32
                    'Вставляем строку взамен удаленной в диапазоне внутри- общего. Шаблон не отображается.
                    mdlПараметры.myWS.cells(20, 1).EntireRow.Insert(CopyOrigin:=1)
                Next
            End If
            ' The subject name goes to F10 and the period chosen on the main form goes to J8. The
            ' same period text is reused in the output file name.
            mdlПараметры.myWS.cells(10, 6).value = strНаименованиеСубъекта
            mdlПараметры.myWS.cells(8, 10).value = frmMain.cmbox_ПериодОтчета.Text

            cmd = New OleDbCommand(strsql1, cnBD1)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader
            While rdr.Read
                strКодЛесничества = rdr(0)
                strНаименованиеЛесничества = rdr(1)
                mdlПараметры.myWS.cells(in_Row, 1).Value = rdr(1)
                mdlПараметры.myWS.cells(in_Row, 1).Font.Bold = True
                in_Row = in_Row + 1
                ' {0} is filled from mdlПараметры.КодСубъекта rather than mySub, and {1} from the
                ' forestry code. Both are pasted straight into the SQL text, including the '{0}'
                ' that labels the zero rows, so that subject code has to agree with mySub for the
                ' rows to match the count above.
                strsql1 = String.Format(strsql3, mdlПараметры.КодСубъекта, rdr(0))
                ' CFRXLOut receives the sheet, the query, the starting row and column 1. Кресты is
                ' then called for rows in_Row+28 to in_Row+31 over columns 4 to 25.
                Call CFRXLOut(mdlПараметры.myWS, strsql1, in_Row, 1)
                Call Кресты(mdlПараметры.myWS, in_Row + 28, in_Row + 31, 4, 25)
                ' The row pointer moves a fixed 32 rows per forestry, whatever the query returned,
                ' so each forestry block is laid out as 32 rows after its header. Example: the
                ' first header is at row 19, its data starts at 20, and the next header lands at
                ' 52.
                in_Row = in_Row + 32
            End While
            ' The folder name is year_month_day with no zero padding, so single-digit months and
            ' days appear as one digit.
            Dim dateLocal As String = Year(Now()) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            Dim myFName As Object = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & dateLocal & "\1-ГЛР__" & Кавычки(strНаименованиеСубъекта) & "_лесн_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            ' Any earlier report with the same name is deleted so that SaveAs writes a fresh file.
            ' The check inside the Else repeats this.
            If Dir(myFName) <> "" Then Kill(myFName)
            ' For paths over 255 characters nothing is saved. The workbook is still closed and
            ' Excel quit below, so only the message remains.
            If Len(myFName) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                If Dir(myFName) <> "" Then Kill(myFName)
                mdlПараметры.myWB.SaveAs(Filename:=myFName)
            End If
            ' Closing with False discards unsaved changes, so the template file itself is never
            ' written back.
            mdlПараметры.myWB.close(False)
            mdlПараметры.myWS = Nothing
            mdlПараметры.myWB = Nothing
            L_Выполнение_ПБ.Close()
            ObjExcel1.quit()
            ObjExcel1 = Nothing
            KillEXCEL_V(True)
            cnBD1.Close()
        Catch e As Exception
            cnBD1.Close()
            MsgBox(e.Message)
            ' Errors from any step, SQL or Excel automation alike, end here as a message box and
            ' are not rethrown.
            KillEXCEL_V(True)
        End Try
    End Sub

End Module
