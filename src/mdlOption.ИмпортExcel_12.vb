' Imports form-12 data from the Excel workbooks in the Загрузка folder under the application
' directory into the Access database, writing a protocol file as it goes. Each workbook is opened
' through one late-bound Excel instance, its first sheet name is checked, and the sheet is passed
' to ПроверкаExcel_12; any message from these checks is logged and the workbook is skipped. For an
' accepted workbook, the rows of the Данные_12ГЛР_ppp_lesfond staging table joined with the
' dictionaries are counted. Then, in one transaction, the old rows are deleted, the joined rows
' are inserted and the staging table is emptied. The shared myWB and myWS hold the open workbook
' and sheet between these steps, and the Finally block reports the outcome and opens the protocol.
Imports System.IO
Imports System.Data.OleDb

Partial Module mdlOption


    '''''ИМПОРТ данных из файлов Excel (*.xls)
    Public Sub ИмпортExcel_12(ByVal codeSub As String, ByVal codeLesn As String)

        Dim Error_ As Boolean = False
        ' Holds the message for the current file; an empty string means the file passed both
        ' checks and goes on to the database step.
        Dim errMsg As String = "" ' Возвращаемое сообщение об ошибке

        ' The text of the forestry combo decides below which select is used: "(Все)" picks the
        ' subject-level query without a forestry code.
        Dim myLesnich As String = frmMain.cmbox_Лесничество.Text 'Добавили 18.08.2011
        Dim mySubRF As String = frmMain.cmbox_СубъектРФ.Text

        Dim ImportFile As String

        Dim NameTargetMDB As String = ""

        'Добавили 09.03.2011
        Dim whereCod As String = "FROM {0} WHERE КодСубъектаРФ='" & codeSub & "'" + IIf(codeLesn = "*", "", " AND КодЛесничества ='" & codeLesn & "'")

        Dim cmd As New OleDb.OleDbCommand
        ' A new transaction is started for each accepted file, so a failure rolls back only that
        ' file's changes.
        Dim trans As OleDb.OleDbTransaction

        Dim cpyInsert As Integer 'количество импортированных записей
        Dim col As Integer = 0
        Dim colAll As Integer = 0
        ' Counts the files whose transaction was committed; the Finally block picks its message by
        ' whether this is still zero.
        Dim colMDB As Integer = 0
        Dim strImport As String = ""
        Dim MultiQuery As String
        Dim a As Integer = 0
        Dim b As Integer = 0

        Dim dctE As New Dictionary(Of String, String)
        'SQL INSERT_12
        dctE.Add("1", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM ((Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;")
        dctE.Add("12", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;")

        Dim dctD As New Dictionary(Of String, String)
        'SQL INSERT_суб_12
        dctD.Add("1", "SELECT SS.КодСубъектаРФ, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;")
        dctD.Add("12", "SELECT SS.КодСубъектаРФ, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;")

        'Условие выбора строки
        Dim dctN As New Dictionary(Of String, String)
        dctN.Add("1", "WHERE (((Данные_1ГЛР.КодЦН)<>'50' and (Данные_1ГЛР.КодЦН)<>'51' and (Данные_1ГЛР.КодЦН)<>'52' and (Данные_1ГЛР.КодЦН)<>'53' and (Данные_1ГЛР.КодЦН)<>'54' and (Данные_1ГЛР.КодЦН)<>'44' and (Данные_1ГЛР.КодЦН)<>'42')")
        dctN.Add("12", "WHERE (((Данные_12ГЛР.КодСЛ)<>'05' and (Данные_12ГЛР.КодСЛ)<'50')")
        'Условие выбора строки
        Dim dctN1 As New Dictionary(Of String, String)
        dctN1.Add("1", "WHERE (((Данные_1ГЛР_суб.КодЦН)<>'50' and (Данные_1ГЛР_суб.КодЦН)<>'51' and (Данные_1ГЛР_суб.КодЦН)<>'52' and (Данные_1ГЛР_суб.КодЦН)<>'53' and (Данные_1ГЛР_суб.КодЦН)<>'54' and (Данные_1ГЛР_суб.КодЦН)<>'44' and (Данные_1ГЛР_суб.КодЦН)<>'42')")
        dctN1.Add("12", "WHERE (((Данные_12ГЛР_суб.КодСЛ)<>'05' and (Данные_12ГЛР_суб.КодСЛ)<'50')")


        Try
            ' Takes only names ending in .xls or .xlsx, case-insensitively, so ДАННЫЕ.XLSX
            ' matches. A missing Загрузка folder makes EnumerateFiles throw, which lands in the
            ' outer Catch.
            Dim listFiles As List(Of String)
            Dim boxxls As Object
            Dim _Name As String

            '01.01.2010 -----Начало
            listFiles = Directory.EnumerateFiles(Application.StartupPath & "\Загрузка").Select(Function(file) file).Where(Function(file) file.ToString.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse file.ToString.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)).ToList

            ' Finally still runs after this exit. It shows the "not loaded" message and opens the
            ' protocol, which is rewritten here with the reason.
            If listFiles.Count = 0 Then
                errMsg = "В папке Загрузка нет файла для импорта."
                WriterTXT(fileProtocol, errMsg, False)
                Exit Sub
            End If

            'Протокол импорта
            WriterTXT(fileProtocol, "", False)

            '... читаем XLS-файлы в каталоге "Загрузка"
            boxxls = CreateObject("Excel.Application")
            ' The single Excel instance created above serves every file in turn and is quit only
            ' after the loop.
            For Each ImportFile In listFiles

                myWB = boxxls.Workbooks.Open(filename:=ImportFile)    'открываем файл

                ' Only the first sheet is checked. With номерГЛР_безООПТ equal to "12", its name
                ' must be exactly "форма 12 ГЛР", or the file is rejected.
                _Name = boxxls.ActiveWorkbook.Sheets(1).name.ToString
                myWS = boxxls.ActiveWorkbook.Sheets(1)
                'Проверка выбранного листа
                If _Name <> String.Format("форма {0} ГЛР", номерГЛР_безООПТ) Then
                    errMsg = "В файле нет нужного листа для импорта."
                Else
                    ' The sheet is looked up again by the same name, so this is the first sheet
                    ' that passed the check above.
                    myWS = boxxls.ActiveWorkbook.Sheets(String.Format("форма {0} ГЛР", номерГЛР_безООПТ))
                    myWS.select()


                    myWS.cells(12, 1).select()
                    ' The check result is turned into a string; an empty result accepts the file.
                    errMsg = CStr(ПроверкаExcel_12(myWS, myLesnich, mySubRF))


                End If

                '... протоколируем ошибки
                If errMsg.Length > 0 Then
                    'Протокол импорта
                    WriterTXT(fileProtocol, "".PadLeft(90, "-"c), True)
                    ' The rejection entry is a dashed separator, then date, action and file lines,
                    ' then the message. The workbook is closed without saving so the next file
                    ' starts clean.
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "c), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "c), "Импорт информации из " & номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет)), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "c), ImportFile), True)
                    WriterTXT(fileProtocol, errMsg, True)
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Else


                    ' A fresh DataSet for each file; it is used only to count the rows the insert
                    ' will copy.
                    Dim DsT As Data.DataSet
                    DsT = New Data.DataSet
                    ' The query follows the combo text, while the delete and insert branch below
                    ' follows the codeLesn argument.
                    If myLesnich <> "(Все)" Then
                        ' Forestry-level select: subject code, forestry code, КодСЛ and nine area
                        ' columns. Staging rows whose subject, forestry or КодСЛ name has no match
                        ' in the dictionaries drop out of the inner joins.
                        MultiQuery = "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"
                    Else
                        ' Subject-level select: it leaves out the forestry dictionary and its
                        ' code, giving eleven columns.
                        MultiQuery = "SELECT SS.КодСубъектаРФ, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM (Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"
                    End If

                    'Таблица SQL
                    Dim table As String = "Данные"
                    ' This first connection only reads the joined rows into DsT; nothing is
                    ' written through it.
                    Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                        conn.Open()
                        Using adp As New OleDb.OleDbDataAdapter(MultiQuery, conn)
                            Dim tbl As New DataTable(table)
                            adp.Fill(tbl)            'заполнение DataTable из БД Access

                            '... если в коллекции существует таблица "table", то удаление элемента
                            If DsT.Tables.Contains(table) Then ds.Tables.Remove(table)
                            '... добавление в коллекцию таблицы "table"
                            DsT.Tables.Add(tbl)
                        End Using
                        conn.Close()
                    End Using

                    'Протокол импорта
                    WriterTXT(fileProtocol, "".PadLeft(90, "-"c), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "c), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "c), "Импорт информации из " & номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет)), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "c), ImportFile), True)


                    ' The workbook is closed before the database writes start, so Excel no longer
                    ' holds it during the transaction.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing

                    'SQL
                    Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                        conn.Open()
                        ' The delete, the insert and the clearing of the staging table all run in
                        ' this one transaction and are committed or rolled back together.
                        trans = conn.BeginTransaction

                        Try
                            Using cmdTrans As New OleDb.OleDbCommand With {.Connection = conn, .Transaction = trans}

                                cpyInsert = 0 'Обнулим
                                ' The logged count is the number of rows the select returned
                                ' before the insert. If 40 staging rows survive the joins, the
                                ' protocol says 40.
                                colAll = DsT.Tables(table).Rows.Count

                                If codeLesn <> "*" Then
                                    ' Only rows whose КодСЛ text is not '05' and sorts below '50'
                                    ' are deleted. '07' and '49' go, while '05' and '50' stay, so
                                    ' codes outside that range survive a re-import.
                                    cmdTrans.CommandText = "delete * FROM Данные_12ГЛР  WHERE (((Данные_12ГЛР.КодСЛ)<>'05' and (Данные_12ГЛР.КодСЛ)<'50') AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " AND КодЛесничества = ?") & ");"
                                    cmdTrans.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                    ' OleDb binds ? placeholders by position, so the subject
                                    ' parameter must be added before the forestry one.
                                    cmdTrans.Parameters.AddWithValue("КодЛесничества", codeLesn)
                                    cmdTrans.ExecuteNonQuery() 'удаляем строки.
                                    ' The parameters are cleared because the INSERT text has no
                                    ' placeholders.
                                    cmdTrans.Parameters.Clear()

                                    ' INSERT INTO ... SELECT has no column list, so the select's
                                    ' column order must match the target table's columns position
                                    ' by position.
                                    cmdTrans.CommandText = String.Format("INSERT INTO Данные_12ГЛР " & MultiQuery)
                                    cmdTrans.ExecuteNonQuery() 'добавляем строки

                                Else

                                    ' The IIf always yields "" here because this branch runs only
                                    ' for "*". So rows are matched on КодСЛ and the subject
                                    ' code.
                                    cmdTrans.CommandText = "delete * FROM Данные_12ГЛР_суб WHERE (((Данные_12ГЛР_суб.КодСЛ)<>'05' and (Данные_12ГЛР_суб.КодСЛ)<'50') AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " And КодЛесничества ='" & codeLesn & "'") & ");"
                                    cmdTrans.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                    cmdTrans.ExecuteNonQuery() 'удаляем строки.
                                    cmdTrans.Parameters.Clear()
                                    ' At subject level the rows go to the separate
                                    ' Данные_12ГЛР_суб table, using the eleven-column select.
                                    cmdTrans.CommandText = String.Format("INSERT INTO Данные_12ГЛР_суб " & MultiQuery)
                                    cmdTrans.ExecuteNonQuery() 'добавляем строки
                                End If

                                ' The staging table is emptied only inside the transaction, so it
                                ' keeps its rows if the delete or insert fails.
                                cmdTrans.CommandText = "delete * FROM Данные_12ГЛР_ppp_lesfond;"
                                cmdTrans.ExecuteNonQuery() 'удаляем строки.

                            End Using

                        Catch ex As Exception
                            'отменяем транзакцию
                            trans.Rollback()
                            ' After rollback the error is logged and shown, and Exit Sub stops the
                            ' loop, so the remaining files are not processed. The Finally block
                            ' still runs.
                            errMsg = "Ошибки во время импорта: " & ex.Message
                            'вывод сообщения об ошибке в протокол
                            WriterTXT(fileProtocol, errMsg, True)
                            MsgBox("Ошибка Импорта базы " & номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
                            KillEXCEL_V(True)
                            Exit Sub
                        End Try

                        ' The count is written to the protocol before Commit, so it appears even
                        ' though the commit comes after it.
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2} записей ", "ИМПОРТИРОВАНО:", "  ", colAll), True)
                        'применяем(подтверждаем) транзакцию
                        trans.Commit()

                        conn.Close()
                    End Using

                    ' Incremented only after a commit, so rejected or rolled-back files never
                    ' count as loaded.
                    colMDB += 1
                    '--------------------------------------------------------------------------
                End If

            Next
            ' Reached only when every file was handled without an exception; other paths rely on
            ' KillEXCEL_V instead.
            boxxls.Quit()
            boxxls = Nothing
            KillEXCEL_V(True)
        Catch ex As Exception
            ' Catches failures outside the transaction block, such as a missing folder, a workbook
            ' that won't open or a failed read query.
            KillEXCEL_V(True)
            MsgBox("Ошибка Импорта базы " & номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
        Finally
            ' Runs on every exit, including the early exit for an empty folder and the exit after
            ' a rollback.
            If colMDB = 0 Then
                MsgBox("Не загружены файлы. Сформирован протокол загрузки. ", MsgBoxStyle.Information, "Импорт")
            Else
                MsgBox("Импорт завершен. Сформирован протокол загрузки.", MsgBoxStyle.Information, "Импорт")
            End If

            ' Process.Start opens the protocol with the program associated with its file type.
            If System.IO.File.Exists(fileProtocol) Then
                System.Diagnostics.Process.Start(fileProtocol)
            End If

        End Try

    End Sub

End Module
