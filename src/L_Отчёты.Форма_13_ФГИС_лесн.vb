' Builds the 13-ГЛР forest report as Excel workbooks from a fixed template, for one forest
' district or for every district of a subject that has data. Shared SQL fills the report grid, and
' the two branches drive it. In "*" mode a reader loop opens a fresh copy of the template for each
' district. In single-district mode one workbook is filled. In both modes the header cells are
' written, the grid is filled from SQL, zeros are cleared, cross marks are placed and the result
' is saved under a per-day output folder. The OleDb connection and one late-bound Excel instance
' live for the whole call. rdr, myWB and myWS are not local variables, so they are state shared
' with the rest of the module.
Imports System.Data.OleDb


Partial Module L_Отчёты


    Public Sub L_Форма_13_ФГИС_лесн(ByVal mySub As String, ByVal myLesn As String)
        Dim cnn As New OleDb.OleDbConnection
        ' The connection string comes from the format in strConnBD with strBD substituted. The
        ' connection stays open until the end or the Catch, so each early Exit Sub closes it
        ' first.
        cnn.ConnectionString = String.Format(strConnBD, strBD)
        cnn.Open()
        Try
            Dim SQLSTR3 As String = ""
            Dim SQLSTR31 As String
            Dim myRow As Integer = 23 ' Первая строка
            Dim ShName As Integer = 1 ' Заполняется первый лист
            Dim rowN As String
            Dim rows As String ' По умолчанию в первой строке
            Dim cmdd As New OleDbCommand
            Dim myName As String = ""
            Dim myRegion As String = ""
            Dim FN As String = "13-ГЛР_шаблон.xlsx"
            Dim curDir As String = IO.Directory.GetCurrentDirectory

            ' Проверка наличия файла
            rowN = curDir & "\Шаблоны\" & FN
            ' Dir returns an empty string when the path does not exist, so a missing template ends
            ' the call before Excel is started.
            If Dir(rowN) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & FN)
                cnn.Close()
                Exit Sub
            End If

            ' Проверка наличия папки выходных документов
            L_program.L_СозданиеПапки()

            ' Проверка заполнения параметров построения отчёта
            If mySub = "" Or myLesn = "" Then
                ' A district value of "*" passes this check and selects the per-subject mode
                ' below.
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                cnn.Close()
                Exit Sub
            End If

            ' 1.
            SQLSTR31 = "SELECT D1.КодСубъектаРФ, " &
                       "D1.КодЛесничества, " &
                       "SL.НаименованиеЛесничества, " &
                       "D1.КодЛесКультуры, " &
                       "SP.НаименованиеПечать  as Наименование, " &
                       "SP.КодСтроки, " &
                       "D1.ЛесНасажденияВсегоПО, " &
                       "D1.НесомкнувшиесяВсегоПО, " &
                       "D1.ЛесНасажденияПГ, " &
                       "D1.ПогиблоПГ, " &
                       "D1.ВырубленоПГ, " &
                       "D1.ЛесНасажденияПринято, " &
                       "D1.НесомкнувшиесяПринято, " &
                       "D1.ЛесНасажденияПередано, " &
                       "D1.НесомкнувшиесяПередано, " &
                       "D1.ПроведеноЛВМероприятий, " &
                       "D1.ЛесНасаждения, " &
                       "D1.НесомкнувшиесяВсего, " &
                       "D1.НесомкнувшиесяНеуд, " &
                       "D1.Списано " &
                       "FROM Сп_ЛесКультуры_13 AS SP INNER JOIN (Данные_13ГЛР AS D1 INNER JOIN Словарь_Лесничеств AS SL ON (D1.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.КодЛесничества = SL.КодЛесничества)) ON SP.КодЛесКультуры = D1.КодЛесКультуры " &
                       " UNION SELECT PART1.* " &
                       "FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки,  SP.ЛесНасажденияВсегоПО, SP.НесомкнувшиесяВсегоПО, SP.ЛесНасажденияПГ, SP.ПогиблоПГ, SP.ВырубленоПГ, SP.ЛесНасажденияПринято, SP.НесомкнувшиесяПринято, SP.ЛесНасажденияПередано, SP.НесомкнувшиесяПередано, SP.ПроведеноЛВМероприятий, SP.ЛесНасаждения, SP.НесомкнувшиесяВсего, SP.НесомкнувшиесяНеуд, SP.Списано FROM " &
                       "(SELECT '{0}' AS КодСубъектаРФ, " &
                       "Сп_ЛесКультуры_13.КодЛесКультуры, " &
                       "Сп_ЛесКультуры_13.НаименованиеПечать, " &
                       "0 as ЛесНасажденияВсегоПО, " &
                       "0 as НесомкнувшиесяВсегоПО,  " &
                       "0 as ЛесНасажденияПГ, " &
                       "0 as ПогиблоПГ,  " &
                       "0 as ВырубленоПГ,  " &
                       "0 as ЛесНасажденияПринято,  " &
                       "0 as НесомкнувшиесяПринято,  " &
                       "0 as ЛесНасажденияПередано,  " &
                       "0 as НесомкнувшиесяПередано, " &
                       "0 as ПроведеноЛВМероприятий,  " &
                       "0 as ЛесНасаждения, " &
                       "0 as НесомкнувшиесяВсего,  " &
                       "0 as НесомкнувшиесяНеуд,  " &
                       "0 as Списано, " &
                       "Сп_ЛесКультуры_13.КодСтроки  " &
                       "FROM Сп_ЛесКультуры_13)  AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ)  AS PART1 LEFT " &
                       "JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодЛесКультуры " &
                       "FROM Данные_13ГЛР AS CODE)  AS CODE ON (PART1.КодЛесКультуры = CODE.КодЛесКультуры) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) WHERE (((CODE.КодЛесКультуры) Is Null))"

            ' The query assigned just above unions real rows from Данные_13ГЛР with zero-filled
            ' rows for each culture code and each district of subject {0} that has no data row,
            ' which is what the LEFT JOIN ... Is Null keeps. This statement wraps that union,
            ' keeps only the 14 numeric columns, filters to district {1} of subject {0}, and
            ' orders by КодСтроки. Every district therefore yields one row per culture code. For
            ' example, with 30 codes and data for 5 of them, it yields 5 real rows and 25 zero
            ' rows, in template order. String.Format fills both {0} occurrences.
            SQLSTR31 = "SELECT  D1.ЛесНасажденияВсегоПО, " &
                       "D1.НесомкнувшиесяВсегоПО, " &
                       "D1.ЛесНасажденияПГ, " &
                       "D1.ПогиблоПГ, " &
                       "D1.ВырубленоПГ, " &
                       "D1.ЛесНасажденияПринято, " &
                       "D1.НесомкнувшиесяПринято, " &
                       "D1.ЛесНасажденияПередано, " &
                       "D1.НесомкнувшиесяПередано, " &
                       "D1.ПроведеноЛВМероприятий, " &
                       "D1.ЛесНасаждения, " &
                       "D1.НесомкнувшиесяВсего, " &
                       "D1.НесомкнувшиесяНеуд, " &
                       "D1.Списано " &
                       "FROM (" & SQLSTR31 & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"

            ' A single late-bound Excel instance serves every workbook in either branch and is
            ' quit after the branch.
            Dim myEx As Object = CreateObject("Excel.Application")

            ' Only districts that appear in Данные_13ГЛР for the subject get a file, because the
            ' district list below is read from that table.
            If myLesn = "*" Then ' Если по субъекту
                ' Получаем наименование субъекта

                SQLSTR3 = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                          "FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                cmdd = New OleDb.OleDbCommand(SQLSTR3, cnn)
                cmdd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                ' Only the first row is used. If the subject is not found, myName stays empty and
                ' the header cell is left blank.
                rdr = cmdd.ExecuteReader
                While rdr.Read
                    myName = rdr.Item(0)
                    Exit While
                End While
                rdr.Close()
                L_Выполнение_ПБ.Show()
                SQLSTR3 = "SELECT distinct Данные_13ГЛР.КодЛесничества, " &
                          "Словарь_Лесничеств.НаименованиеЛесничества  " &
                          "FROM Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                          " WHERE (((Данные_13ГЛР.КодСубъектаРФ)=?));" ' Получаем наименование лесничеств

                ' The same command is executed twice because a data reader only moves forward: the
                ' first pass counts the districts, and the second pass builds the reports.
                Dim iiiZ As Integer = 0 ' Номер строки
                cmdd = New OleDb.OleDbCommand(SQLSTR3, cnn)
                cmdd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmdd.ExecuteReader
                While rdr.Read
                    iiiZ += 1
                End While
                rdr.Close()
                ' В том числе лесничеств = iiiZ
                cmdd = New OleDb.OleDbCommand(SQLSTR3, cnn)
                cmdd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmdd.ExecuteReader
                While rdr.Read

                    ' The template is reopened for every district, so each report starts from an
                    ' unfilled sheet. It is closed without saving further down, so the template
                    ' file itself is not changed.
                    myWB = myEx.Workbooks.Open(filename:=rowN)
                    ' The parameter is reused to hold the current district code from the reader.
                    myLesn = rdr.Item(0)
                    myRegion = rdr.Item(1)
                    ' The template must contain a sheet named "13-ГЛР". If it does not, the
                    ' exception goes to the Catch and the whole run stops.
                    myWS = myEx.ActiveWorkbook.Sheets("13-ГЛР")
                    myWS.select()

                    '' Заполняем шапку отчёта
                    myWS.cells(12, 6).value = myName
                    myWS.cells(14, 6).value = myRegion

                    myWS.cells(22, 1).value = myRegion

                    myWS.cells(9, 5).value = frmMain.cmbox_ПериодОтчета.Text
                    ' МАКРОС С ЗАДАВАЕМЫМ ПЕРЕЧНЕМ СТРОК
                    ' Заполняем таблицу отчёта
                    SQLSTR3 = String.Format(SQLSTR31, Replace(mySub, "'", "''"), rdr.Item(0))
                    ' The subject code has single quotes doubled so it stays inside the SQL
                    ' literal. The district code is inserted as read from the reader. CFRXLOut
                    ' gets the finished query with start row 23 and column 2, which matches the
                    ' first grid row of the template.
                    CFRXLOut(myWS, SQLSTR3, 23, 2)
                    УбратьНули(myWS, 23, 52, 2, 15) ' Чистим нули
                    Кресты(myWS, 35, 37, 2, 2)
                    Кресты(myWS, 35, 37, 4, 4)
                    Кресты(myWS, 35, 37, 6, 7)
                    Кресты(myWS, 35, 37, 9, 9)
                    Кресты(myWS, 35, 37, 12, 12)
                    Кресты(myWS, 39, 39, 2, 2)
                    Кресты(myWS, 39, 39, 4, 4)
                    Кресты(myWS, 39, 39, 6, 7)
                    Кресты(myWS, 39, 39, 9, 9)
                    Кресты(myWS, 39, 39, 12, 12)
                    Кресты(myWS, 40, 52, 2, 10)
                    ' The folder name is year_month_day without zero padding, the same form the
                    ' output folder path uses.
                    Dim myday As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    ' The file name combines the district name, passed through Кавычки, and the
                    ' selected period text. An existing file with the same name is deleted first
                    ' so SaveAs writes a new file.
                    Dim myNumFile As Object = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & myday & "\ФГИС_13-ГЛР_" & Кавычки(myRegion) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"
                    If Dir(myNumFile) <> "" Then
                        Kill(myNumFile)
                    End If
                    ' A path longer than 255 characters only gets a message. The workbook is still
                    ' closed below, so that district's report is lost and the loop continues.
                    If Len(myNumFile) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(myNumFile) <> "" Then
                            Kill(myNumFile)
                        End If
                        myWB.SaveAs(Filename:=myNumFile)
                    End If
                    ' Closing with False discards changes after SaveAs, so Excel does not prompt
                    ' while the loop runs unattended.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                End While
                ' The progress form is closed only after the reader loop has finished every
                ' district.
                L_Выполнение_ПБ.Close() ' Форма заполнения справки

            Else ''' Если по лесничеству
                ' In single-district mode, the template is opened once before the names are looked
                ' up.
                myWB = myEx.Workbooks.Open(filename:=rowN)
                myWS = myEx.ActiveWorkbook.Sheets("13-ГЛР")
                myWS.select()
                ' Получаем наименование региона и лесничества
                SQLSTR3 = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества  " &
                          "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ  WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                cmdd = New OleDb.OleDbCommand(SQLSTR3, cnn)
                cmdd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                cmdd.Parameters.AddWithValue("@КодЛесничества", myLesn)
                rdr = cmdd.ExecuteReader
                ' The join returns the subject name and the district name together. If there is no
                ' match, both header values stay empty strings.
                While rdr.Read
                    myName = rdr.Item(0)
                    myRegion = rdr.Item(1)
                    Exit While
                End While
                L_Выполнение_ПБ.Show()
                rdr.Close()
                ' The progress form shows which district is being filled.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbNewLine &
               myRegion
                ' Заполняем шапку отчёта
                myWS.cells(12, 6).value = myName
                myWS.cells(14, 6).value = myRegion

                myWS.cells(22, 1).value = myRegion

                myWS.cells(9, 5).value = frmMain.cmbox_ПериодОтчета.Text
                ' МАКРОС С ЗАДАВАЕМЫМ ПЕРЕЧНЕМ СТРОК
                ' Заполняем таблицу отчёта
                SQLSTR3 = String.Format(SQLSTR31, Replace(mySub, "'", "''"), Replace(myLesn, "'", "''"))
                ' Here both codes come from the caller, so both have their single quotes doubled
                ' before they go into the query.
                CFRXLOut(myWS, SQLSTR3, 23, 2)
                УбратьНули(myWS, 23, 52, 2, 15) ' Чистим нули
                Кресты(myWS, 35, 37, 2, 2)
                Кресты(myWS, 35, 37, 4, 4)
                Кресты(myWS, 35, 37, 6, 7)
                Кресты(myWS, 35, 37, 9, 9)
                Кресты(myWS, 35, 37, 12, 12)
                Кресты(myWS, 39, 39, 2, 2)
                Кресты(myWS, 39, 39, 4, 4)
                Кресты(myWS, 39, 39, 6, 7)
                Кресты(myWS, 39, 39, 9, 9)
                Кресты(myWS, 39, 39, 12, 12)
                Кресты(myWS, 40, 52, 2, 10)
                Dim myday As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                ' Unlike the loop branch, the district name is trimmed and the path length is not
                ' checked before saving.
                Dim myNumFile As String = IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & myday & "\ФГИС_13-ГЛР_" & Trim(Кавычки(myRegion)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xlsx"
                If Dir(myNumFile) <> "" Then
                    Kill(myNumFile)
                End If
                myWB.SaveAs(Filename:=myNumFile)
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close() ' Форма заполнения справки
            End If

            ' Excel is quit before KillEXCEL_V(True) runs, which cleans up any Excel processes
            ' still left over.
            myEx.quit()
            myEx = Nothing
            KillEXCEL_V(True)
            cnn.Close()
        Catch ex As Exception
            ' On any error, the connection and the progress form are closed and the message is
            ' shown. Leftover Excel processes are then removed with the same call used on success.
            cnn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub
End Module
