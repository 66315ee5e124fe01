' Imports Excel workbooks from the Загрузка folder under the application's startup path into the
' Access database for one form, whose number comes from номерГЛР_безООПТ. Each workbook's first
' sheet must be named after the form and must pass ПроверкаExcel or ПроверкаExcel_12. Its rows are
' then read from the Данные_{N}ГЛР_ppp_lesfond staging table, with names turned into codes through
' the dictionary tables. One transaction per file deletes the old rows for the subject, or for the
' subject and district, inserts the joined rows and empties the staging table. Every outcome is
' written to the fileProtocol text file, which is opened when the run ends.
Imports _0_ГЛР_DORRERA_24.mdlПараметры
Imports _0_ГЛР_DORRERA_24.mdlExcel
Imports System.Data.OleDb
Imports System.IO
Imports System.Data
Imports System.Linq
Imports System.Xml.XPath
Imports System.Xml


Partial Module mdlOption

    ''' <summary>
    ''' codeSub is the subject code. codeLesn is a district code, or "*" for all districts of the
    ''' subject; "*" sends the delete and insert to the subject-level Данные_{N}ГЛР_суб table
    ''' instead of Данные_{N}ГЛР.
    ''' </summary>
    Public Sub ИмпортExcel_общий(ByVal codeSub As String, ByVal codeLesn As String)
        ' myLeskhoz and mySubRF come from the main form's combo boxes and go to the validators,
        ' and myLeskhoz also picks the SELECT below. errorMessage is shared by all files in the
        ' loop, and an empty value means the file passed.
        Dim isError As Boolean = False, errorMessage As String = "", myLeskhoz As String = frmMain.cmbox_Лесничество.Text, mySubRF As String = frmMain.cmbox_СубъектРФ.Text, strСправочник As String = ""
        Dim strSubLes As String = "FROM {0} WHERE КодСубъектаРФ='" & codeSub & "'" + IIf(codeLesn = "*", "", " AND КодЛесничества ='" & codeLesn & "'")

        Dim cn As OleDbTransaction 'транзакции Access
        Dim cmd As OleDbCommand = New OleDbCommand 'Для Access

        Dim rowIndex As Integer, recAdd As Integer = 0, recCount As Integer = 0, fileAdd As Integer = 0
        Dim myInsertSQL As String = "", myInsertSQL_ As String = "", myInsertSQL__ As String = "", myToday As Integer = 0, myToday_ As Integer = 0
        Dim rez As String

        ' These are district-level SELECTs keyed by form number. The inner joins swap subject and
        ' district names, and purpose names (form 1) or method names (form 12), for codes, so a
        ' staging row whose name has no dictionary match is dropped without notice. The column
        ' order has to follow the target table, because the INSERT INTO below gives no column
        ' list.
        Dim dictSubLesn As New Dictionary(Of String, String) From {
            {"1", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM ((Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"},
            {"12", "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM ((Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D12.НаименованиеЛесничества = SL.НаименованиеЛесничества)) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"}
        }

        ' These are the same queries without the district join and the КодЛесничества column, so
        ' they fit the subject-level _суб tables.
        Dim dictSubRF As New Dictionary(Of String, String) From {
            {"1", "SELECT SS.КодСубъектаРФ, SKL.КодЦН, D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся, D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни, D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, D1.НЗПрочие, D1.НЗВсего FROM (Данные_1ГЛР_ppp_lesfond AS D1 INNER JOIN Словарь_СубъектовРФ AS SS ON D1.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_ЦелевоеНазначение_1 AS SKL ON D1.НаименованиеЦН = SKL.Наименование;"},
           {"12", "SELECT SS.КодСубъектаРФ, SKL.КодСЛ, D12.ЛЗВГари, D12.ЛЗВПогибшие, D12.ЛЗВВырубки, D12.ЛЗВПрогалины, D12.ЛЗВЛесовосстановлениеИтого, D12.НЗБолота, D12.НЗПески, D12.НЗПрочие, D12.НЗИтого FROM (Данные_12ГЛР_ppp_lesfond AS D12 INNER JOIN Словарь_СубъектовРФ AS SS ON D12.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Сп_СпособЛВ_12 AS SKL ON D12.НаименованиеСЛ = SKL.Наименование;"}
        }

        ' These WHERE prefixes are for the delete on the district table. Each one leaves one
        ' parenthesis open, so the subject and district conditions and the closing ");" added
        ' later fall inside it. Rows with the listed codes are kept. For form 12 the comparison is
        ' on text, so КодСЛ '03' is deleted while '05' and '61' stay.
        Dim dictLESN As New Dictionary(Of String, String) From {
            {"1", "WHERE (((Данные_1ГЛР.КодЦН)<>'50' and (Данные_1ГЛР.КодЦН)<>'51' and (Данные_1ГЛР.КодЦН)<>'52' and (Данные_1ГЛР.КодЦН)<>'53' and (Данные_1ГЛР.КодЦН)<>'54' and (Данные_1ГЛР.КодЦН)<>'44' and (Данные_1ГЛР.КодЦН)<>'42')"},
            {"12", "WHERE (((Данные_12ГЛР.КодСЛ)<>'05' and (Данные_12ГЛР.КодСЛ)<'50')"}
        }

        ' These are the same filters against the subject-level _суб tables, with one parenthesis
        ' likewise left open.
        Dim dictSUB As New Dictionary(Of String, String) From {
            {"1", "WHERE (((Данные_1ГЛР_суб.КодЦН)<>'50' and (Данные_1ГЛР_суб.КодЦН)<>'51' and (Данные_1ГЛР_суб.КодЦН)<>'52' and (Данные_1ГЛР_суб.КодЦН)<>'53' and (Данные_1ГЛР_суб.КодЦН)<>'54' and (Данные_1ГЛР_суб.КодЦН)<>'44' and (Данные_1ГЛР_суб.КодЦН)<>'42')"},
            {"12", "WHERE (((Данные_12ГЛР_суб.КодСЛ)<>'05' and (Данные_12ГЛР_суб.КодСЛ)<'50')"}
        }

        ' The outer Try/Finally makes sure the summary message and the protocol are shown on every
        ' path, including each Exit Sub inside.
        Try
            ' Any exception not caught deeper, such as a missing Загрузка folder or Excel failing
            ' to start, goes to the Catch below and stops all remaining files.
            Try
                ' EndsWith ignores case here, so ".xls" and ".xlsx" files are both picked up.
                Dim StrArr As List(Of String) = Directory.EnumerateFiles(Application.StartupPath & "\Загрузка").Select(Function(file) file).Where(Function(file) file.ToString.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse file.ToString.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)).ToList

                ' Finally still runs and opens the protocol, which now holds the no-files
                ' message.
                If StrArr.Count = 0 Then
                    errorMessage = "В папке Загрузка нет файла для импорта."
                    WriterTXT(fileProtocol, errorMessage, False)
                    Exit Sub
                End If

                ' This call passes False, like the no-files message does, while every later
                ' protocol write in this method passes True.
                WriterTXT(fileProtocol, "", False)

                ' Excel is late-bound through COM, so its members below are resolved at run time,
                ' and a single instance serves every file.
                Dim xls = CreateObject("Excel.Application") 'Ссылка на приложение

                For Each filename In StrArr

                    ' myWB and myWS are module-level and are set to Nothing after each file, on
                    ' both the failure and the success path.
                    myWB = xls.Workbooks.Open(filename:=filename)

                    rez = xls.ActiveWorkbook.Sheets(1).name.ToString 'Текущий лист

                    ' Only the first sheet is checked. For form 1 it must be named "форма 1 ГЛР",
                    ' or the file is logged as failed and skipped.
                    If rez <> String.Format("форма {0} ГЛР", номерГЛР_безООПТ) Then
                        errorMessage = "В файле нет нужного листа для импорта."
                    Else
                        myWS = xls.ActiveWorkbook.Sheets(String.Format("форма {0} ГЛР", номерГЛР_безООПТ))
                        myWS.select()
                        myWS.cells(17, 1).select()

                        '=== проверяем на ошибки Excel-файл =====================
                        If номерГЛР_безООПТ = "1" Then
                            ' The validators return an empty string for an acceptable sheet and an
                            ' error message otherwise.
                            errorMessage = ПроверкаExcel(myWS, myLeskhoz, mySubRF)
                        ElseIf номерГЛР_безООПТ = "12" Then
                            errorMessage = ПроверкаExcel_12(myWS, myLeskhoz, mySubRF)
                        End If
                    End If
                    '========================================================

                    If errorMessage.Length > 0 Then
                        ' For a failed file, a block with a dashed line, the date, the action, the
                        ' file name and the message is added to the protocol, and the workbook is
                        ' closed without saving. fileAdd stays unchanged.
                        WriterTXT(fileProtocol, "".PadLeft(90, "-"), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), ("Импорт информации из " & номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет))), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), filename), True)
                        WriterTXT(fileProtocol, errorMessage, True)

                        myWB.close(False)
                        myWS = Nothing
                        myWB = Nothing
                    Else
                        '==== Очитска и Загрузка базы ====================================================
                        Dim dsImport As DataSet = New DataSet
                        ' "(Все)" in the district combo selects the subject-level SELECT. This
                        ' choice must agree with codeLesn, which picks the target table below,
                        ' because the two column sets differ.
                        If myLeskhoz <> "(Все)" Then
                            dictSubLesn.TryGetValue(номерГЛР_безООПТ, myInsertSQL__)
                        Else
                            dictSubRF.TryGetValue(номерГЛР_безООПТ, myInsertSQL__)
                        End If
                        Dim nameTable As String = "Данные"
                        Using connectionAccess As OleDbConnection = New OleDbConnection(String.Format(strConnBD, strBD))
                            connectionAccess.Open()
                            ' The same SELECT used by the INSERT runs here on its own, and its row
                            ' count becomes recCount, which the protocol reports as imported.
                            Using adapterAccess As OleDbDataAdapter = New OleDbDataAdapter(myInsertSQL__, connectionAccess)
                                Dim myTable = New DataTable(nameTable)
                                adapterAccess.Fill(myTable)
                                If dsImport.Tables.Contains(nameTable) Then
                                    ds.Tables.Remove(nameTable)
                                End If
                                dsImport.Tables.Add(myTable)
                            End Using
                            connectionAccess.Close()
                        End Using

                        ' The header is written before the database work, so a failure message
                        ' from the transaction appears under this file's header.
                        WriterTXT(fileProtocol, "".PadLeft(90, "-"), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), ("Импорт информации из " & номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет))), True)
                        WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), filename), True)
                        myWB.close(False)
                        myWS = Nothing
                        myWB = Nothing

                        ' Every delete and insert for one file shares one transaction, committed
                        ' only after the staging table is emptied, so a failure leaves both the
                        ' target and the staging table unchanged.
                        Using connectionJet = New OleDbConnection(String.Format(strConnBD, strBD))
                            connectionJet.Open()
                            cn = connectionJet.BeginTransaction 'Запускаем транзакцию  
                            Try
                                Using cmdJet = New OleDbCommand With {.Connection = connectionJet, .Transaction = cn}
                                    rowIndex = 0 : recCount = dsImport.Tables(nameTable).Rows.Count
                                    If codeLesn <> "*" Then
                                        dictLESN.TryGetValue(номерГЛР_безООПТ, myInsertSQL_)
                                        ' In this branch codeLesn is never "*", so the subject and
                                        ' district conditions are always appended, followed by the
                                        ' closing ");". OleDb binds "?" by position.
                                        cmdJet.CommandText = String.Format("delete * FROM Данные_{0}ГЛР {1}" & IIf(codeLesn = "*", "", " AND КодСубъектаРФ = ? AND КодЛесничества = ?") & ");", номерГЛР_безООПТ, myInsertSQL_)
                                        cmdJet.Parameters.AddWithValue("?", codeSub)
                                        cmdJet.Parameters.AddWithValue("?", codeLesn)
                                        cmdJet.ExecuteNonQuery() 'удаляем выделенное лесничество
                                        cmdJet.Parameters.Clear()
                                        ' INSERT INTO … SELECT copies every row the join produces
                                        ' from the staging table. Nothing here limits these rows
                                        ' to codeSub or codeLesn; the delete before it only clears
                                        ' that area. For example, with form 1 the delete removes
                                        ' the district's rows except КодЦН 42, 44 and 50–54, and
                                        ' then all staging rows are added.
                                        cmdJet.CommandText = String.Format("INSERT INTO Данные_{0}ГЛР " & myInsertSQL__, номерГЛР_безООПТ) 'загружаем
                                        cmdJet.ExecuteNonQuery()
                                    Else
                                        dictSUB.TryGetValue(номерГЛР_безООПТ, myInsertSQL_)
                                        ' Here codeLesn is "*", so the IIf adds nothing. The WHERE
                                        ' has a subject condition, so only this subject's rows
                                        ' outside the kept codes are removed.
                                        cmdJet.CommandText = String.Format("delete * FROM Данные_{0}ГЛР_суб {1} AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " And КодЛесничества ='" & codeLesn & "'") & ");", номерГЛР_безООПТ, myInsertSQL_)
                                        cmdJet.Parameters.AddWithValue("?", codeSub)
                                        cmdJet.ExecuteNonQuery()
                                        cmdJet.Parameters.Clear()
                                        cmdJet.CommandText = String.Format("INSERT INTO Данные_{0}ГЛР_суб " & myInsertSQL__, номерГЛР_безООПТ) 'загружаем
                                        cmdJet.ExecuteNonQuery()
                                    End If
                                    ' The staging table is emptied in full inside the same
                                    ' transaction, so a rollback keeps its rows.
                                    cmdJet.CommandText = String.Format("delete * FROM Данные_{0}ГЛР_ppp_lesfond;", номерГЛР_безООПТ)
                                    cmdJet.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                ' After a rollback the method leaves at once and the remaining
                                ' files are skipped. The Using blocks dispose the command and the
                                ' connection, and Finally still reports and opens the protocol.
                                cn.Rollback()
                                errorMessage = "Ошибки во время импорта: " & ex.Message
                                WriterTXT(fileProtocol, errorMessage, True)
                                MsgBox("Ошибка Импорта базы " & номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
                                KillEXCEL_V(True) 'гасим Excel
                                Exit Sub
                            End Try
                            ' recCount is logged before Commit. It is the SELECT's row count taken
                            ' before the transaction, not the number of rows the INSERT affected.
                            WriterTXT(fileProtocol, String.Format("{0}{1}{2} записей ", "ИМПОРТИРОВАНО:", "  ", recCount), True)
                            cn.Commit() 'применение транзакции
                            connectionJet.Close() '!!!закрываем соединение!!!
                        End Using
                        ' fileAdd counts files that reached Commit, and Finally uses it to choose
                        ' the closing message.
                        fileAdd = fileAdd + 1
                    End If
                Next
                ' Excel is quit only after the loop. KillEXCEL_V is called on this path, on the
                ' transaction failure path and in the Catch below.
                xls.Quit()
                xls = Nothing
                KillEXCEL_V(True)
            Catch ex As Exception
                ' This handler shows the error in a message box but writes nothing to the
                ' protocol.
                KillEXCEL_V(True)
                MsgBox("Ошибка Импорта базы " & номерГЛР & "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
            End Try
        Finally
            ' Zero means no file was committed: the folder was empty, every file failed its
            ' checks, or an error stopped the run.
            If fileAdd = 0 Then
                MsgBox("Не загружены файлы. Сформирован протокол загрузки. ", MsgBoxStyle.Information, "Импорт")
            Else
                MsgBox("Импорт завершен. Сформирован протокол загрузки.", MsgBoxStyle.Information, "Импорт")
            End If
            ' The existence check covers runs that stopped before anything was written to the
            ' protocol.
            If System.IO.File.Exists(fileProtocol) Then

                ' Process.Start is given the file path itself, so the protocol opens in whichever
                ' program the system links to that file type.
                System.Diagnostics.Process.Start(fileProtocol)
            End If
        End Try
    End Sub

End Module
