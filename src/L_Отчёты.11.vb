' Builds Form 13-GLR Excel reports from an OleDb database. When the forestry argument is "*", it
' writes one workbook for each forestry that has data for the subject; otherwise it writes a
' single workbook for one forestry. Each workbook starts from the template in the Шаблоны folder.
' Header cells receive the subject name, the forestry name and the reporting period from frmMain,
' data rows go in at row 19, column 3 through CFRXLOut, and Кресты is then applied to fixed
' ranges. Each file is saved under a dated subfolder of Выходные_документы while the
' L_Выполнение_ПБ form is shown, and on any exception the handler closes the connection and that
' form and calls KillEXCEL_V.
Partial Module L_Отчёты

    Public Sub L_Форма_13_лесн(ByVal mySub As String, ByVal myLesn As String)

        Dim myConnBD As New OleDb.OleDbConnection

        ' strConnBD is a format string whose {0} receives strBD; the Open call sits outside the
        ' Try, so a failed open is not handled by the Catch below.
        myConnBD.ConnectionString = String.Format(strConnBD, strBD)
        myConnBD.Open()

        Try

            Dim strSQL As String = ""
            Dim i As Integer = 19
            Dim k As Integer = 1

            Dim myEXCEL As Object

            Dim myCMD As New OleDb.OleDbCommand
            Dim myName As String = ""
            Dim myLes As String = ""


            Dim myDir As String = System.IO.Directory.GetCurrentDirectory  'current directory

            Dim myFile As String = myDir & "\Шаблоны\" & Shablon_GLR_lesn
            ' Dir returns an empty string when the template is missing, so the report aborts
            ' before any folder or input checks.
            If Dir(myFile) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                myConnBD.Close()
                Exit Sub
            End If

            Call L_СозданиеПапки()

            ' An empty subject or forestry aborts the report; "*" is not empty and selects the
            ' whole-subject branch below.
            If (mySub = "") Or (myLesn = "") Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                myConnBD.Close()
                Exit Sub
            End If


            Dim str As String

            ' This union returns the real rows of Данные_13ГЛР with forestry and print names, plus
            ' a zero-filled row for each forestry of subject {0} and each code in
            ' Сп_ЛесКультуры_13 that has no matching data row (LEFT JOIN … Is Null), so every
            ' template line gets a row even without data.
            str = "SELECT D1.КодСубъектаРФ, D1.КодЛесничества, SL.НаименованиеЛесничества, D1.КодЛесКультуры, " & _
            "SP.НаименованиеПечать  as Наименование, SP.КодСтроки, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, " & _
            "D1.ЛесНасажденияПГ, D1.ПогиблоПГ, D1.ВырубленоПГ, D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, " & _
            "D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, D1.ПроведеноЛВМероприятий, D1.ЛесНасаждения, " & _
            "D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано " & _
            "FROM Сп_ЛесКультуры_13 AS SP INNER JOIN (Данные_13ГЛР AS D1 INNER JOIN Словарь_Лесничеств AS SL ON (D1.КодСубъектаРФ = SL.КодСубъектаРФ) " & _
            "AND (D1.КодЛесничества = SL.КодЛесничества)) ON SP.КодЛесКультуры = D1.КодЛесКультуры  " & _
            "UNION SELECT PART1.* FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, " & _
            "SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки,  " & _
            "SP.ЛесНасажденияВсегоПО, SP.НесомкнувшиесяВсегоПО, " & _
            "SP.ЛесНасажденияПГ, SP.ПогиблоПГ, " & _
            "SP.ВырубленоПГ, " & _
            "SP.ЛесНасажденияПринято, " & _
            "SP.НесомкнувшиесяПринято, " & _
            "SP.ЛесНасажденияПередано, " & _
            "SP.НесомкнувшиесяПередано, " & _
            "SP.ПроведеноЛВМероприятий, " & _
            "SP.ЛесНасаждения, " & _
            "SP.НесомкнувшиесяВсего, " & _
            "SP.НесомкнувшиесяНеуд, " & _
            "SP.Списано " & _
            "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЛесКультуры_13.КодЛесКультуры, Сп_ЛесКультуры_13.НаименованиеПечать, " & _
            "0 as ЛесНасажденияВсегоПО, " & _
            "0 as НесомкнувшиесяВсегоПО,  " & _
            "0 as ЛесНасажденияПГ, " & _
            "0 as ПогиблоПГ,  " & _
            "0 as ВырубленоПГ,  " & _
            "0 as ЛесНасажденияПринято,  " & _
            "0 as НесомкнувшиесяПринято,  " & _
            "0 as ЛесНасажденияПередано,  " & _
            "0 as НесомкнувшиесяПередано, " & _
            "0 as ПроведеноЛВМероприятий,  " & _
            "0 as ЛесНасаждения, " & _
            "0 as НесомкнувшиесяВсего,  " & _
            "0 as НесомкнувшиесяНеуд,  " & _
            "0 as Списано, " & _
            "Сп_ЛесКультуры_13.КодСтроки  " & _
            "FROM Сп_ЛесКультуры_13)  AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ)  AS PART1 " & _
            "LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодЛесКультуры " & _
            "FROM Данные_13ГЛР AS CODE)  AS CODE ON (PART1.КодЛесКультуры = CODE.КодЛесКультуры) AND " & _
            "(PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) " & _
            "WHERE (((CODE.КодЛесКультуры) Is Null))"


            ' The union becomes D1, keeps only its 14 numeric columns, filters on forestry {1} and
            ' subject {0}, and orders by КодСтроки so rows follow the template's line order; the
            ' placeholders are filled by String.Format later.
            str = "SELECT  D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, " & _
            "D1.ЛесНасажденияПГ, D1.ПогиблоПГ, " & _
            "D1.ВырубленоПГ, " & _
            "D1.ЛесНасажденияПринято, " & _
            "D1.НесомкнувшиесяПринято, " & _
            "D1.ЛесНасажденияПередано, " & _
            "D1.НесомкнувшиесяПередано, " & _
            "D1.ПроведеноЛВМероприятий, " & _
            "D1.ЛесНасаждения, " & _
            "D1.НесомкнувшиесяВсего, " & _
            "D1.НесомкнувшиесяНеуд, " & _
            "D1.Списано " & _
            "FROM (" & str & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"


            ' A single late-bound Excel instance serves every workbook and is quit only after all
            ' reports are saved.
            myEXCEL = CreateObject("Excel.Application")


            If myLesn = "*" Then
                '1 Выбран весь субъект

                strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                                 " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                myCMD = New OleDb.OleDbCommand(strSQL, myConnBD)
                myCMD.Parameters.AddWithValue("?", mySub)
                ' rdr is shared, not local; only the first row is read, and if nothing matches,
                ' myName stays an empty string.
                rdr = myCMD.ExecuteReader
                Do While rdr.Read()
                    myName = rdr(0)
                    Exit Do
                Loop

                rdr.Close()

                L_Выполнение_ПБ.Show()


                Dim myCount As Integer

                ' Lists only forestries of the subject that have rows in Данные_13ГЛР, so
                ' forestries without data get no workbook in this branch.
                strSQL = "SELECT distinct Данные_13ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
                           " FROM Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " & _
                "(Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  " & _
                           "WHERE (((Данные_13ГЛР.КодСубъектаРФ)=?));"
                myCount = 0
                myCMD = New OleDb.OleDbCommand(strSQL, myConnBD)
                myCMD.Parameters.AddWithValue("?", mySub)
                rdr = myCMD.ExecuteReader
                Do While rdr.Read()
                    myCount = myCount + 1
                Loop
                rdr.Close()


                ' The same query runs again because the counting pass has already consumed and
                ' closed its reader.
                myCMD = New OleDb.OleDbCommand(strSQL, myConnBD)
                myCMD.Parameters.AddWithValue("?", mySub)
                rdr = myCMD.ExecuteReader


                Do While rdr.Read()

                    ' The template is reopened for each forestry so every workbook starts blank;
                    ' ActiveWorkbook is then the one just opened.
                    myWB = myEXCEL.Workbooks.Open(filename:=myFile)

                    ' The myLesn argument is overwritten with the current forestry code from this
                    ' row.
                    myLesn = rdr(0)
                    myLes = rdr(1)

                    myWS = myEXCEL.ActiveWorkbook.Sheets("Форма 13-ГЛР")
                    myWS.select()

                    ' cells(row, column): D10 gets the subject name, D12 the forestry name, and E8
                    ' the period text.
                    myWS.cells(10, 4).value = myName
                    myWS.cells(12, 4).value = myLes
                    myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text

                    ' Values are embedded as literals, not parameters, so apostrophes are doubled:
                    ' ab'c becomes ab''c inside the quotes.
                    strSQL = String.Format(str, Replace(mySub, "'", "''"), Replace(rdr(0).ToString(), "'", "''"))
                    CFRXLOut(myWS, strSQL, 19, 3)

                    ' The ranges are offsets from data row 19: rows 36–48 (19+17 to 19+29) in
                    ' columns 3–11 (3+8), then rows 31–35 in columns 3, 5, 7–8, 10 and 13.
                    Call Кресты(myWS, 19 + 17, 19 + 29, 3, 3 + 8)


                    Call Кресты(myWS, 19 + 12, 19 + 16, 3, 3)
                    Call Кресты(myWS, 19 + 12, 19 + 16, 5, 5)
                    Call Кресты(myWS, 19 + 12, 19 + 16, 7, 8)
                    Call Кресты(myWS, 19 + 12, 19 + 16, 10, 10)
                    Call Кресты(myWS, 19 + 12, 19 + 16, 13, 13)


                    Dim StrDir As String
                    Dim strName2 As Object

                    ' The folder name is year, month and day of Now joined by underscores, with no
                    ' zero padding.
                    StrDir = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    strName2 = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & StrDir & "\13-ГЛР_" & Кавычки(myLes) & "_" & _
                    frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' An existing file of the same name is deleted first, so SaveAs never finds
                    ' one already in place.
                    If Dir(strName2) <> "" Then Kill(strName2)



                    ' Paths over 255 characters are not saved; the workbook is still closed and
                    ' the loop goes on to the next forestry.
                    If Len(strName2) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(strName2) <> "" Then Kill(strName2)
                        myWB.SaveAs(Filename:=strName2)
                    End If
                    ' close(False) discards the unsaved workbook, and the references are cleared
                    ' before the next iteration reopens the template.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing

                Loop

                L_Выполнение_ПБ.Close()

            Else

                ' This is the single-forestry branch: one workbook is opened and filled once.
                myWB = myEXCEL.Workbooks.Open(filename:=myFile)
                myWS = myEXCEL.ActiveWorkbook.Sheets("Форма 13-ГЛР")
                myWS.select()

                strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
                " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"

                ' Both names come from one join; if the subject and forestry pair is missing,
                ' myName and myLes stay empty.
                myCMD = New OleDb.OleDbCommand(strSQL, myConnBD)
                myCMD.Parameters.AddWithValue("?", mySub)
                myCMD.Parameters.AddWithValue("?", myLesn)
                rdr = myCMD.ExecuteReader

                Do While rdr.Read()
                    myName = rdr(0)
                    myLes = rdr(1)
                    Exit Do
                Loop

                L_Выполнение_ПБ.Show()
                rdr.Close()

                ' The progress form shows which forestry is being filled.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbCrLf & myLes

                myWS.cells(10, 4).value = myName
                myWS.cells(12, 4).value = myLes

                myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text

                strSQL = String.Format(str, Replace(mySub, "'", "''"), Replace(myLesn, "'", "''"))

                CFRXLOut(myWS, strSQL, 19, 3)

                Call Кресты(myWS, 19 + 17, 19 + 29, 3, 3 + 8)
                Call Кресты(myWS, 19 + 12, 19 + 16, 3, 3)
                Call Кресты(myWS, 19 + 12, 19 + 16, 5, 5)
                Call Кресты(myWS, 19 + 12, 19 + 16, 7, 8)
                Call Кресты(myWS, 19 + 12, 19 + 16, 10, 10)
                Call Кресты(myWS, 19 + 12, 19 + 16, 13, 13)


                Dim StrDir As String
                Dim strName2 As String



                StrDir = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                ' Unlike the loop branch, the quoted forestry name is trimmed here, and no check
                ' is made on path length.
                strName2 = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & StrDir & "\13-ГЛР_" & Trim(Кавычки(myLes)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
                If Dir(strName2) <> "" Then Kill(strName2)
                myWB.SaveAs(Filename:=strName2)
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()

            End If


            ' Excel is quit, and KillEXCEL_V(True) is called after the COM reference is cleared.
            myEXCEL.quit()
            myEXCEL = Nothing


            Call KillEXCEL_V(True)
            myConnBD.Close()

            ' The folder shown is rebuilt from Now, so it matches the save folder only when the
            ' date has not changed in between.
            MsgBox("Файлы сохранены в папку " & System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))

        Catch ex As Exception
            ' Any failure after the connection is opened lands here, with the connection and
            ' progress form closed before the message appears.
            myConnBD.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            Call KillEXCEL_V(True)
        End Try

    End Sub

End Module
