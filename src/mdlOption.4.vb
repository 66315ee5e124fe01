' Imports forest-fund workbooks from the Загрузка folder into the Access database, one file at a
' time, and writes a text protocol of the run. Each workbook is opened through a single late-bound
' Excel instance, held in the shared mdlПараметры.myWB and myWS fields, and checked by sheet name
' and by ПроверкаExcel. A rejected file is logged with its reason and closed. An accepted file is
' logged and closed, then one transaction replaces the target rows with the rows of the
' Данные_1ГЛР_ppp_lesfond table joined to the dictionaries, and empties that table. The Finally
' block reports how many files were committed and opens the protocol.
Imports System.IO
Imports System.Data.OleDb

Partial Module mdlOption
    ''' <summary>
    ''' Imports every .xls and .xlsx file from the Загрузка folder under the startup path. A codeLesn of "*"
    ''' replaces rows for the whole region in Данные_1ГЛР_суб; any other value replaces one
    ''' forestry's rows in Данные_1ГЛР. Each file is checked first, then logged, then loaded in its
    ''' own transaction.
    ''' </summary>
    Public Sub ИмпортExcel(ByVal codeSub As String, ByVal codeLesn As String)
        Dim strProv As Boolean = False
        Dim strProvEx As String = ""
        ' Both combo texts are read once at the start; strLes picks the SELECT variant below,
        ' while codeLesn picks the target table.
        Dim strLes As String = frmMain.cmbox_Лесничество.Text
        Dim strSub As String = frmMain.cmbox_СубъектРФ.Text
        Dim myOleADCommand As New OleDbCommand
        Dim НаименованиеПоля As String = ""
        Dim ds As Integer
        Dim cn As OleDbTransaction
        Dim myOleAccessAdapter As OleDbDataAdapter
        Dim СostrSQL As String = "FROM {0} WHERE КодСубъектаРФ='" & codeSub & "'" + IIf(codeLesn = "*", "", " AND КодЛесничества ='" & codeLesn & "'")
        Dim dt As DataTable
        Dim myDataSet As DataSet
        Dim CountImport As Integer = 0
        Dim flExistsFile As Integer = 0
        Dim i_Import As Integer = 0
        Dim im_insertRows = 0
        Dim insertRows = 0
        Dim sTableName As String = ""
        Dim Дистанция As String
        'Временная таблица Лес фонд
        Dim sqlText3_1_ppp_lesfond As String = ""

        Dim sumData_ppp_lesfond As Dictionary(Of String, String) =
        New Dictionary(Of String, String) From {
                                        {"1", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM ((Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"},
                                        {"12", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"}}
        Dim sumDataAll_ppp_lesfond As Dictionary(Of String, String) =
        New Dictionary(Of String, String) From {
                                        {"1", "SELECT SS.КодСубъектаРФ, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"},
                                        {"12", "SELECT SS.КодСубъектаРФ, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"}}
        Dim sumDataWHERE_ppp_lesfond As Dictionary(Of String, String) =
        New Dictionary(Of String, String) From {
                                        {"1", "WHERE (((Данные_1ГЛР.КодЦН)<>'50' and (Данные_1ГЛР.КодЦН)<>'51' and (Данные_1ГЛР.КодЦН)<>'52' and (Данные_1ГЛР.КодЦН)<>'53' and (Данные_1ГЛР.КодЦН)<>'54' and (Данные_1ГЛР.КодЦН)<>'44' and (Данные_1ГЛР.КодЦН)<>'42')"},
                                        {"12", "WHERE (((Данные_12ГЛР.КодСЛ)<>'05' and (Данные_12ГЛР.КодСЛ)<'50')"}}
        Dim sumDataWHERE As Dictionary(Of String, String) =
        New Dictionary(Of String, String) From {
                                        {"1", "WHERE (((Данные_1ГЛР_суб.КодЦН)<>'50' and (Данные_1ГЛР_суб.КодЦН)<>'51' and (Данные_1ГЛР_суб.КодЦН)<>'52' and (Данные_1ГЛР_суб.КодЦН)<>'53' and (Данные_1ГЛР_суб.КодЦН)<>'54' and (Данные_1ГЛР_суб.КодЦН)<>'44' and (Данные_1ГЛР_суб.КодЦН)<>'42')"},
                                        {"12", "WHERE (((Данные_12ГЛР_суб.КодСЛ)<>'05' and (Данные_12ГЛР_суб.КодСЛ)<'50')"}}


        ' Every exit from this Try runs the Finally block below, including both Exit Sub
        ' statements, so the closing message and the protocol always appear.
        Try
            ' EndsWith ignores case here, so ".xls" and ".xlsx" files are both picked up.
            Dim listFiles = From file In Directory.EnumerateFiles(Application.StartupPath + "\Загрузка")
                            Select file
                            Where file.ToString().EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse file.ToString().EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)
            ' The query is turned into a list so the file count can be tested before Excel is
            ' started.
            Dim СписокФайлов As List(Of String) = listFiles.ToList()
            If СписокФайлов.Count = 0 Then
                strProvEx = "В папке Загрузка нет файла для импорта."
                ' Exit Sub inside Try still runs Finally, so the user sees the "no files loaded"
                ' message and the protocol, which is rewritten here with the reason.
                WriterTXT(fileProtocol, strProvEx, False)
                Exit Sub
            End If
            ' This starts a new protocol for the run, with the third argument False as in the
            ' empty-folder case. All later entries pass True and are added after it.
            WriterTXT(fileProtocol, "", False)
            ' One Excel instance serves every file; only workbooks are opened and closed inside
            ' the loop, and the instance is quit after the loop.
            Dim myExcel As Object = CreateObject("Excel.Application")

            For Each myFile As String In СписокФайлов
                ' The workbook goes into module-level fields rather than locals, and both branches
                ' below set them back to Nothing after closing it.
                mdlПараметры.myWB = myExcel.Workbooks.Open(filename:=myFile)
                Дистанция = myExcel.ActiveWorkbook.Sheets(1).name.ToString
                ' Only the first sheet's name is compared. With номерГЛР_безООПТ = "1", the sheet
                ' must be named "форма 1 ГЛР" for the file to reach ПроверкаExcel.
                If Дистанция <> String.Format("форма {0} ГЛР", номерГЛР_безООПТ) Then
                    strProvEx = "В файле нет нужного листа для импорта."
                Else
                    mdlПараметры.myWS = myExcel.ActiveWorkbook.Sheets(String.Format("форма {0} ГЛР", номерГЛР_безООПТ))
                    mdlПараметры.myWS.select()
                    ' The sheet and cell A17 (row 17, column 1) are selected before validation
                    ' runs on that sheet.
                    mdlПараметры.myWS.cells(17, 1).select()
                    ' An empty result means the file passed; any text is the rejection reason
                    ' written to the protocol.
                    strProvEx = ПроверкаExcel(mdlПараметры.myWS, strLes, strSub)
                End If
                ' A rejected file gets the same header block as an imported one plus the reason.
                ' Its workbook is closed with False, so nothing is saved, and i_Import is not
                ' raised.
                If strProvEx.Length > 0 Then
                    WriterTXT(mdlПараметры.fileProtocol, "".PadLeft(90, "-"c), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "c), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "c), "Импорт информации из " & mdlПараметры.номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & mdlПараметры.ООПТ_МО_Или_Нет)), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "c), myFile), True)
                    WriterTXT(mdlПараметры.fileProtocol, strProvEx, True)
                    mdlПараметры.myWB.close(False)
                    mdlПараметры.myWS = Nothing
                    mdlПараметры.myWB = Nothing
                Else
                    myDataSet = New DataSet
                    ' With "(Все)", the query drops the Словарь_Лесничеств join and the
                    ' КодЛесничества column. The same text later follows INSERT INTO, so the two
                    ' variants must match the column layouts of Данные_1ГЛР and Данные_1ГЛР_суб.
                    ' "(Все)" should go with codeLesn "*", because the two choices are made
                    ' separately.
                    If strLes <> "(Все)" Then
                        sqlText3_1_ppp_lesfond = "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM ((Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"
                    Else
                        sqlText3_1_ppp_lesfond = "SELECT SS.КодСубъектаРФ, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"
                    End If

                    sTableName = "Данные"
                    ' This first connection only fills a DataTable with the joined rows so they
                    ' can be counted. The insert itself runs as INSERT ... SELECT inside the
                    ' database.
                    Using myOleAccessConn As New OleDbConnection(String.Format(mdlПараметры.strConnBD, mdlПараметры.strBD))
                        myOleAccessConn.Open()
                        myOleAccessAdapter = New OleDbDataAdapter(sqlText3_1_ppp_lesfond, myOleAccessConn)
                        Using myOleAccessAdapter
                            dt = New DataTable(sTableName)
                            myOleAccessAdapter.Fill(dt)
                            'Удаляем таблицу (если есть)
                            If myDataSet.Tables.Contains(sTableName) Then
                                mdlПараметры.ds.Tables.Remove(sTableName)
                            End If
                            myDataSet.Tables.Add(dt)
                        End Using
                        myOleAccessConn.Close()
                    End Using
                    ' The file header is logged before the transaction, so a failed import still
                    ' shows which file it was.
                    WriterTXT(mdlПараметры.fileProtocol, "".PadLeft(90, "-"c), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "c), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "c), "Импорт информации из " & mdlПараметры.номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & mdlПараметры.ООПТ_МО_Или_Нет)), True)
                    WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "c), myFile), True)
                    ' The workbook is closed before any database write, so a database error leaves
                    ' no workbook open in the shared fields.
                    mdlПараметры.myWB.close(False)
                    mdlПараметры.myWS = Nothing
                    mdlПараметры.myWB = Nothing
                    Using myOleAccessConn As New OleDbConnection(String.Format(mdlПараметры.strConnBD, mdlПараметры.strBD))
                        myOleAccessConn.Open()
                        ' Each file gets its own transaction. A failure rolls back only this
                        ' file's delete, insert and clearing; files committed earlier stay
                        ' committed.
                        cn = myOleAccessConn.BeginTransaction()
                        Try
                            Using importCommand As New OleDbCommand
                                importCommand.Connection = myOleAccessConn
                                importCommand.Transaction = cn
                                '*-------------------------------------------------------------*
                                '*             очищаем таблицу за выбранный период             *
                                '*-------------------------------------------------------------*
                                ds = 0
                                ' The count logged as ИМПОРТИРОВАНО is this row count from the
                                ' earlier read, not the value returned by ExecuteNonQuery.
                                insertRows = myDataSet.Tables(sTableName).Rows.Count
                                '*--------------------------------------------------------------*
                                '*                Импорт из временных в основные таблицы        *
                                '*--------------------------------------------------------------*
                                If codeLesn <> "*" Then
                                    '*---- delete FROM Данные_1ГЛР -----*
                                    importCommand.CommandText = "delete * " & "FROM Данные_1ГЛР WHERE (((Данные_1ГЛР.КодЦН)<>'50' and (Данные_1ГЛР.КодЦН)<>'51' and (Данные_1ГЛР.КодЦН)<>'52' and (Данные_1ГЛР.КодЦН)<>'53' and (Данные_1ГЛР.КодЦН)<>'54' and (Данные_1ГЛР.КодЦН)<>'44' and (Данные_1ГЛР.КодЦН)<>'42') AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " AND КодЛесничества = ?") & ");"
                                    importCommand.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                    importCommand.Parameters.AddWithValue("КодЛесничества", codeLesn)
                                    importCommand.ExecuteNonQuery()
                                    ' The INSERT has no placeholders, so the delete's parameters
                                    ' must not be carried over to it.
                                    importCommand.Parameters.Clear()
                                    ' The INSERT has no column list, so the SELECT's columns are
                                    ' matched to the table's columns by position.
                                    importCommand.CommandText = String.Format("INSERT INTO Данные_1ГЛР " & sqlText3_1_ppp_lesfond)
                                    importCommand.ExecuteNonQuery()
                                Else
                                    '*---- delete FROM Данные_1ГЛР_суб -----*
                                    importCommand.CommandText = "delete * " & "FROM Данные_1ГЛР_суб WHERE (((Данные_1ГЛР_суб.КодЦН)<>'50' and (Данные_1ГЛР_суб.КодЦН)<>'51' and (Данные_1ГЛР_суб.КодЦН)<>'52' and (Данные_1ГЛР_суб.КодЦН)<>'53' and (Данные_1ГЛР_суб.КодЦН)<>'54' and (Данные_1ГЛР_суб.КодЦН)<>'44' and (Данные_1ГЛР_суб.КодЦН)<>'42') AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " And КодЛесничества ='" & codeLesn & "'") & ");"
                                    importCommand.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                    importCommand.ExecuteNonQuery()
                                    importCommand.Parameters.Clear()
                                    importCommand.CommandText = String.Format("INSERT INTO Данные_1ГЛР_суб " & sqlText3_1_ppp_lesfond)
                                    importCommand.ExecuteNonQuery()
                                End If
                                ' The staging table is emptied inside the same transaction. On
                                ' rollback, its rows are still there and the file can be imported
                                ' again.
                                importCommand.CommandText = "delete * " & "FROM Данные_1ГЛР_ppp_lesfond;"
                                importCommand.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            'Transaction needs to be rolled back in case of error.
                            cn.Rollback()
                            strProvEx = "Ошибки во время импорта: " & ex.Message
                            WriterTXT(mdlПараметры.fileProtocol, strProvEx, True)
                            MsgBox("Ошибка Импорта базы " & mdlПараметры.номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, vbExclamation, "Oшибка")
                            ' KillEXCEL_V runs here because this exit skips the myExcel.quit call
                            ' after the loop.
                            KillEXCEL_V(True)
                            Exit Sub
                        End Try
                        ' The row count is written to the protocol just before Commit. It records
                        ' rows read from the staging table, not rows confirmed as inserted.
                        WriterTXT(mdlПараметры.fileProtocol, String.Format("{0}{1}{2} записей ", "ИМПОРТИРОВАНО:", "  ", insertRows), True)
                        cn.Commit()
                        myOleAccessConn.Close()
                    End Using
                    ' i_Import counts only committed files and decides which closing message the
                    ' Finally block shows.
                    i_Import = i_Import + 1
                End If
            Next myFile
            ' Excel is quit and its reference dropped before KillEXCEL_V, which is called on this
            ' path as well as on both error paths.
            myExcel.quit()
            myExcel = Nothing

            KillEXCEL_V(True)
        Catch ex As Exception
            ' Errors outside the per-file transaction, such as a missing Загрузка folder or a
            ' failure to open a workbook, end up here. Files already committed remain in the
            ' database.
            KillEXCEL_V(True)
            MsgBox("Ошибка Импорта базы " & mdlПараметры.номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, vbExclamation, "Oшибка")
        Finally
            ' Zero means no file was committed, either because all were rejected or because the
            ' first import failed. The protocol explains which.
            If i_Import = 0 Then
                MsgBox("Не загружены файлы. " + "Сформирован протокол загрузки. ", vbInformation, Title:="Импорт")
            Else
                MsgBox("Импорт завершен. " + "Сформирован протокол загрузки.", vbInformation, Title:="Импорт")
            End If
            ' The protocol is opened with the program Windows associates with its file type, and
            ' only if it was actually written.
            If File.Exists(mdlПараметры.fileProtocol) Then Process.Start(mdlПараметры.fileProtocol)

        End Try
    End Sub


End Module
