' Drives a form-13 import: workbooks (.xls or .xlsx) in the Загрузка folder under the program's
' startup folder are opened one by one through Excel automation and checked, and for each accepted
' file the rows waiting in the staging table Данные_13ГЛР_ppp_lesfond are moved into the target
' table. A file is accepted only if its first sheet bears the expected form name and
' ПроверкаExcel_13 returns no error text. Each move deletes the subject's current rows (bar
' protected culture codes), inserts the joined staging rows and empties the staging table inside
' one transaction. Every file, accepted or not, is written to the protocol file, which is opened
' when the run ends.
Imports _0_ГЛР_DORRERA_24.mdlПараметры
Imports System.IO
Imports System.Linq
Imports System.Data.OleDb
Imports JRO

Partial Module mdlOption

    Public Sub ИмпортExcel_13(ByVal codeSub As String, ByVal codeLesn As String)

        Dim rables As Boolean = False
        Dim ErrorsArray As String = ""
        Dim Лесничество As String = frmMain.cmbox_Лесничество.Text
        Dim СубъектРФ As String = frmMain.cmbox_СубъектРФ.Text
        Dim codeSubjLesn As String = ""
        Dim selectWhere As String = "FROM {0} WHERE КодСубъектаРФ='" & codeSub & "'" + IIf(codeLesn = "*", "", " AND КодЛесничества ='" & codeLesn & "'")

        Dim cmd As OleDbCommand = New OleDbCommand
        Dim trn As OleDbTransaction
        Dim i As Integer
        Dim st_count As Integer = 0
        Dim cnt As Integer = 0
        Dim fileCount As Integer = 0
        Dim infoNameLoad As String = ""
        Dim sqlSelect As String
        Dim sheetCount As Integer = 0
        Dim colCel As Integer = 0

        Try

            ' The only WriterTXT call without the third argument True; every later call passes it.
            WriterTXT(fileProtocol, "")

            ' EndsWith ignores case here, so ".xls" and ".xlsx" files are both picked up.
            Dim fileList As List(Of String) = Directory.EnumerateFiles(Application.StartupPath & "\Загрузка").Select(Function(file) file).Where(Function(file) file.ToString().EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse file.ToString().EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)).ToList
            ' An empty folder ends the method here, but the Finally block still runs and reports
            ' that no files were loaded.
            If fileList.Count = 0 Then
                ErrorsArray = "В папке Загрузка нет файла для импорта."
                WriterTXT(fileProtocol, ErrorsArray, True)
                Return
            End If

            Dim myExcel As Object
            myExcel = CreateObject("Excel.Application") '        создаем объект Excel

            For Each file In fileList

                myWB = myExcel.Workbooks.Open(filename:=file)
                ' Only the first sheet's name is tested, so a workbook whose correct sheet is not
                ' first is rejected even if that sheet exists.
                infoNameLoad = myExcel.ActiveWorkbook.Sheets(1).name.ToString
                myWS = myExcel.ActiveWorkbook.Sheets(1)


                If infoNameLoad = String.Format("форма {0} ГЛР", номерГЛР_безООПТ) Then
                    myWS = myExcel.ActiveWorkbook.Sheets(String.Format("форма {0} ГЛР", номерГЛР_безООПТ))
                    myWS.select
                    myWS.cells(12, 1).select

                    ErrorsArray = ПроверкаExcel_13(myWS, Лесничество, СубъектРФ)
                Else
                    ErrorsArray = "В файле нет нужного листа для импорта."
                End If


                If ErrorsArray.Length > 0 Then

                    WriterTXT(fileProtocol, "".PadLeft(90, "-"), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации из " + номерГЛР_безООПТ + "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет)), True)
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), file), True)

                    WriterTXT(fileProtocol, ErrorsArray, True)

                    ' Closing with False discards the sheet selection made above, so the workbook
                    ' on disk is not changed.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                    Continue For
                End If

                Dim ds As New DataSet
                Dim dt As DataTable
                Dim tableName As String = "Данные"

                ' With a single forestry chosen, the query also joins the forestry dictionary and
                ' returns КодЛесничества; for "(Все)" it returns subject-level rows only and
                ' leaves out culture code 160.
                If Лесничество <> "(Все)" Then

                    sqlSelect = "SELECT SS.КодСубъектаРФ, SL.КодЛесничества, D13.КодЛесКультуры, D13.ЛесНасажденияВсегоПО, D13.НесомкнувшиесяВсегоПО, " +
                                "D13.ЛесНасажденияПГ, D13.ПогиблоПГ, D13.ВырубленоПГ, D13.ЛесНасажденияПринято, D13.НесомкнувшиесяПринято, " +
                                "D13.ЛесНасажденияПередано, D13.НесомкнувшиесяПередано, D13.ПроведеноЛВМероприятий, D13.ЛесНасаждения, " +
                                "D13.НесомкнувшиесяВсего, D13.НесомкнувшиесяНеуд, D13.Списано " +
                                "FROM (Данные_13ГЛР_ppp_lesfond AS D13 INNER JOIN Словарь_СубъектовРФ AS SS ON D13.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ) INNER JOIN Словарь_Лесничеств AS SL ON (SS.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D13.НаименованиеЛесничества = SL.НаименованиеЛесничества);"

                Else

                    sqlSelect = "SELECT SS.КодСубъектаРФ, D13.КодЛесКультуры, D13.ЛесНасажденияВсегоПО, D13.НесомкнувшиесяВсегоПО, " +
                                "D13.ЛесНасажденияПГ, D13.ПогиблоПГ, D13.ВырубленоПГ, D13.ЛесНасажденияПринято, D13.НесомкнувшиесяПринято, " +
                                "D13.ЛесНасажденияПередано, D13.НесомкнувшиесяПередано, D13.ПроведеноЛВМероприятий, D13.ЛесНасаждения, " +
                                "D13.НесомкнувшиесяВсего, D13.НесомкнувшиесяНеуд, D13.Списано " +
                                "FROM Данные_13ГЛР_ppp_lesfond AS D13 INNER JOIN Словарь_СубъектовРФ AS SS ON D13.НаименованиеСубъектаРФ = SS.НаименованиеСубъектаРФ " +
                                "WHERE (((D13.КодЛесКультуры)<>'160'));"

                End If

                ' This connection only reads the joined rows into a table; its row count becomes
                ' the number reported as imported.
                Using con2 As OleDbConnection = New OleDbConnection(String.Format(strConnBD, strBD))
                    con2.Open()
                    Using da As OleDbDataAdapter = New OleDbDataAdapter(sqlSelect, con2)
                        dt = New DataTable(tableName)
                        da.Fill(dt)
                        If ds.Tables.Contains(tableName) Then
                            mdlПараметры.ds.Tables.Remove(tableName)
                        End If
                        ds.Tables.Add(dt)
                    End Using
                    '------закрыли
                    con2.Close()
                End Using

                WriterTXT(fileProtocol, "".PadLeft(90, "-"), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации из " + номерГЛР_безООПТ + "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет)), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), file), True)
                ' The workbook is closed before the database work starts, so Excel holds no file
                ' while the transaction runs.
                myWB.close(False)
                myWS = Nothing
                myWB = Nothing


                ' Delete, insert and staging cleanup share one transaction, so a failure in any of
                ' them leaves both the target and the staging table as they were.
                Using con As OleDbConnection = New OleDbConnection(String.Format(strConnBD, strBD))
                    con.Open()
                    trn = con.BeginTransaction 'устанавливаем соединение
                    Try
                        Using cmdImport As OleDbCommand = New OleDbCommand With {.Connection = con, .Transaction = trn}
                            i = 0
                            cnt = ds.Tables.Item(tableName).Rows.Count

                            If codeLesn <> "*" Then

                                cmdImport.CommandText = "delete * FROM Данные_13ГЛР " _
                                    & " WHERE  (((Данные_13ГЛР.КодЛесКультуры) not In ('130','230','330','500','510','520','530')) AND КодСубъектаРФ = ?" & IIf(codeLesn = "*", "", " AND КодЛесничества = ?") & ");"
                                cmdImport.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                cmdImport.Parameters.AddWithValue("КодЛесничества", codeLesn)
                                cmdImport.ExecuteNonQuery()
                                ' The INSERT has no placeholder, so the leftover parameters must be
                                ' removed first.
                                cmdImport.Parameters.Clear()

                                ' The rows inserted are produced by running the same query that
                                ' filled the counted table, against the staging table. For
                                ' example, a subject row with code '130' survives the delete,
                                ' while one with code '100' is removed and comes back from
                                ' staging.
                                cmdImport.CommandText = String.Format("INSERT INTO Данные_13ГЛР " & sqlSelect)
                                cmdImport.ExecuteNonQuery()

                            Else

                                ' This delete clears the chosen subject's rows except the listed
                                ' codes. Code 160 is kept here because the all-region
                                ' query never re-inserts it.
                                cmdImport.CommandText = "delete * FROM Данные_13ГЛР_суб " _
                                    & " WHERE  (((Данные_13ГЛР_суб.КодЛесКультуры) not In ('130','160','230','330','500','510','520','530')) AND КодСубъектаРФ = ?);"
                                cmdImport.Parameters.AddWithValue("КодСубъектаРФ", codeSub)
                                cmdImport.ExecuteNonQuery()
                                cmdImport.Parameters.Clear()

                                cmdImport.CommandText = String.Format("INSERT INTO Данные_13ГЛР_суб " & sqlSelect)
                                cmdImport.ExecuteNonQuery()

                            End If

                            ' Emptying the staging table after the insert stops the next file from
                            ' inserting these rows again.
                            cmdImport.CommandText = "delete * FROM Данные_13ГЛР_ppp_lesfond;"
                            cmdImport.ExecuteNonQuery()
                        End Using

                    Catch ex As Exception
                        ' After rollback the method leaves at once, so later files in the list are
                        ' skipped; Finally still shows its message and opens the protocol.
                        trn.Rollback() 'если не получилось вставляем данные возвращаем соединение в изначальное состояние

                        ErrorsArray = "Ошибки во время импорта: " + ex.Message
                        WriterTXT(fileProtocol, ErrorsArray, True)
                        MsgBox("Ошибка Импорта базы " + номерГЛР + "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
                        KillEXCEL_V(True)
                        Exit Sub
                    End Try


                    ' The count line is written before Commit, so it appears even though the
                    ' commit itself comes afterwards.
                    WriterTXT(fileProtocol, String.Format("{0}{1}{2} записей ", "ИМПОРТИРОВАНО:", "  ", cnt), True)

                    trn.Commit()
                    con.Close()
                End Using

                ' st_count counts only files whose transaction was committed; with three files of
                ' which one fails the check, it ends at 2.
                st_count += 1
            Next

            ' Quit is reached only when the loop finishes; error paths call KillEXCEL_V instead.
            myExcel.quit()
            myExcel = Nothing
            KillEXCEL_V(True)

        Catch ex As Exception

            KillEXCEL_V(True)
            MsgBox("Ошибка Импорта базы " + номерГЛР + "-ГЛР: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")

        Finally
            ' A zero count, whether from an empty folder, all files rejected, or a failure in the
            ' first accepted file, picks the "not loaded" message; otherwise the completion
            ' message is shown.
            If st_count = 0 Then
                MsgBox("Не загружены файлы. Сформирован протокол загрузки. ", MsgBoxStyle.Information, "Импорт")
            Else
                MsgBox("Импорт завершен. Сформирован протокол загрузки.", MsgBoxStyle.Information, "Импорт")
            End If
            ' The protocol is opened with its default associated program, and only if it exists.
            If File.Exists(fileProtocol) Then
                Process.Start(fileProtocol)
            End If
        End Try

    End Sub
End Module
