' Builds the forestry-level Excel report on form 13-ГЛР for one subject, whose code arrives in
' mySub, from an OleDb database and a template workbook. It looks up the subject name and counts
' its forestries. It then sizes the template sheet and writes one block per forestry: a bold name
' row, its data rows from a UNION query, and Кресты marks. The module-level rdr, myWB and myWS
' carry the reader, workbook and sheet between steps. Excel is shut down through KillEXCEL_V on
' both the success and the error path.
Imports System.Data.OleDb

Partial Module L_Отчёты


    Public Sub L_Форма_13_суб_лесн(mySub As String)
        Dim cnAdo As New OleDbConnection    'создаем подключение
        cnAdo.ConnectionString = String.Format(strConnBD, strBD)
        cnAdo.Open()

        Try


            Dim strsql As String = ""
            Dim strsql2 As String
            Dim r_beg As Integer = 19
            Dim КлСтр As Integer = 1
            Dim Имяшаблона As String
            Dim cm As New OleDbCommand
            Dim Название_края_области As String = ""
            Dim Название_лесничества As String = ""
            Dim Последний_код_лесничества As String = ""
            Имяшаблона = IO.Directory.GetCurrentDirectory & "\" & "Шаблоны" & "\" & Shablon_GLR_lesn
            ' Dir returns an empty string when the template is absent, so the report stops before
            ' Excel is started.
            If Dir(Имяшаблона) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                cnAdo.Close()
                Exit Sub
            End If
            L_СозданиеПапки()
            If mySub = "" Then
                MsgBox("Не указан субъект для формирования отчёта!!!")
                cnAdo.Close()
                Exit Sub
            End If
            strsql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            cm = New OleDbCommand(strsql, cnAdo)
            cm.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cm.ExecuteReader()
            ' Only the first matching row is read, so a duplicate subject code still yields a
            ' single name; no match leaves the name empty.
            While rdr.Read
                Название_края_области = rdr(0)
                Exit While
            End While

            rdr.Close()
            L_Выполнение_ПБ.Show()
            strsql = "SELECT  Словарь_Лесничеств.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
            " FROM  Словарь_Лесничеств   WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?));"

            Dim КолЛесничеств As Integer = 0
            cm = New OleDbCommand(strsql, cnAdo)
            cm.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cm.ExecuteReader()
            ' The forestry count is needed to size the sheet before the same query is run again to
            ' fill it.
            While rdr.Read
                КолЛесничеств += 1
            End While

            rdr.Close()
            Dim strsql_лесн As String

            ' The first half of the UNION takes the real data rows. The second half builds one
            ' all-zero row for every culture code and every forestry of the '{0}' subject that has
            ' no row in Данные_13ГЛР, which the LEFT JOIN with the Is Null test detects. Every
            ' forestry therefore lists the full culture list.
            strsql_лесн = "SELECT D1.КодСубъектаРФ, D1.КодЛесничества, SL.НаименованиеЛесничества, D1.КодЛесКультуры, SP.НаименованиеПечать " & _
            " as Наименование, SP.КодСтроки, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, D1.ЛесНасажденияПГ, D1.ПогиблоПГ, D1.ВырубленоПГ, " & _
            "D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, D1.ПроведеноЛВМероприятий, " & _
            "D1.ЛесНасаждения, D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано FROM Сп_ЛесКультуры_13 AS SP INNER JOIN (Данные_13ГЛР AS D1 " & _
            "INNER JOIN Словарь_Лесничеств AS SL ON (D1.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D1.КодЛесничества = SL.КодЛесничества)) ON SP.КодЛесКультуры = D1.КодЛесКультуры " & _
            " UNION SELECT PART1.* FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЛесКультуры, " & _
            "SP.НаименованиеПечать  as Наименование, SP.КодСтроки,  SP.ЛесНасажденияВсегоПО, SP.НесомкнувшиесяВсегоПО, SP.ЛесНасажденияПГ, " & _
            "SP.ПогиблоПГ, SP.ВырубленоПГ, SP.ЛесНасажденияПринято, SP.НесомкнувшиесяПринято, SP.ЛесНасажденияПередано, SP.НесомкнувшиесяПередано, " & _
            "SP.ПроведеноЛВМероприятий, SP.ЛесНасаждения, SP.НесомкнувшиесяВсего, SP.НесомкнувшиесяНеуд, SP.Списано " & _
            "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЛесКультуры_13.КодЛесКультуры, Сп_ЛесКультуры_13.НаименованиеПечать, " & _
            "0 as ЛесНасажденияВсегоПО, 0 as НесомкнувшиесяВсегоПО,  0 as ЛесНасажденияПГ, 0 as ПогиблоПГ,  0 as ВырубленоПГ,  0 as ЛесНасажденияПринято, " & _
            " 0 as НесомкнувшиесяПринято,  0 as ЛесНасажденияПередано,  0 as НесомкнувшиесяПередано, 0 as ПроведеноЛВМероприятий,  0 as ЛесНасаждения, " & _
            "0 as НесомкнувшиесяВсего,  0 as НесомкнувшиесяНеуд,  0 as Списано, Сп_ЛесКультуры_13.КодСтроки  FROM Сп_ЛесКультуры_13)  AS SP " & _
            "INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ)  AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, " & _
            "CODE.КодЛесКультуры FROM Данные_13ГЛР AS CODE)  AS CODE ON (PART1.КодЛесКультуры = CODE.КодЛесКультуры) AND (PART1.КодЛесничества = CODE.КодЛесничества) " & _
            "AND (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) WHERE (((CODE.КодЛесКультуры) Is Null))"

            ' '{0}' appears both inside the UNION and in this outer filter, so a single
            ' String.Format sets both to the same subject code.
            Dim strkolstr As String = "SELECT Count(D1.КодСтроки) AS [Кол] FROM (" & strsql_лесн & ") AS D1 WHERE (((D1.КодСубъектаРФ)='{0}'));"

            ' The per-forestry query wraps the UNION again. '{0}' is the subject and '{1}' the
            ' forestry, and rows are sorted by КодСтроки to match the form's row order.
            strsql_лесн = "SELECT D1.КодСтроки, D1.Наименование, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, D1.ЛесНасажденияПГ, D1.ПогиблоПГ, " & _
            "D1.ВырубленоПГ, D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, " & _
            "D1.ПроведеноЛВМероприятий, D1.ЛесНасаждения, D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано " & _
            "FROM (" & strsql_лесн & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"

            ' Single quotes are doubled because the code is spliced into the SQL text instead of
            ' passed as a parameter.
            cm = New OleDbCommand(String.Format(strkolstr, Replace(mySub, "'", "''")), cnAdo)
            Dim КолСтрок As Integer = CType(cm.ExecuteScalar, Integer)


            КолСтрок = КолСтрок + КолЛесничеств - 1
            Dim MyExcel As Object  'создаем объект приложение 
            MyExcel = CreateObject("Excel.Application")
            myWB = MyExcel.Workbooks.Open(filename:=Имяшаблона)
            myWS = MyExcel.ActiveWorkbook.Sheets("Форма 13-ГЛР")
            myWS.select
            ' The template holds 30 body rows, 19 to 48, which are cleared before filling.
            myWS.Range("A19:P48").ClearContents
            Dim КСтр_лесн As Integer
            КСтр_лесн = КолСтрок - 30
            ' The loop runs from 0, so it inserts КСтр_лесн + 1 rows above row 20. With 59 rows,
            ' 29 + 1 = 30 rows are added.
            If КСтр_лесн > 0 Then
                For i = 0 To КСтр_лесн
                    myWS.cells(20, 1).EntireRow.Insert(CopyOrigin:=1)
                Next
            End If


            myWS.cells(10, 4).value = Название_края_области
            myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text

            cm = New OleDbCommand(strsql, cnAdo)
            cm.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cm.ExecuteReader()


            While rdr.Read

                Последний_код_лесничества = rdr(0)
                Название_лесничества = rdr(1)
                myWS.cells(r_beg, 2).value = rdr(1)
                myWS.cells(r_beg, 2).Font.Bold = True
                ' -4131 is Excel's left-alignment constant.
                myWS.cells(r_beg, 2).HorizontalAlignment = -4131

                r_beg += 1

                ' The subject placeholder takes mdlПараметры.КодСубъекта rather than mySub. The
                ' forestry code from the reader is inserted unescaped.
                strsql2 = String.Format(strsql_лесн, Replace(mdlПараметры.КодСубъекта, "'", "''"), rdr(0))


                ' Data rows are written starting at the row just after the forestry heading.
                CFRXLOut(myWS, strsql2, r_beg, 1)

                Кресты(myWS, 17 + r_beg, 29 + r_beg, 3, 11)
                Кресты(myWS, 12 + r_beg, 16 + r_beg, 3, 3)
                Кресты(myWS, 12 + r_beg, 16 + r_beg, 5, 5)
                Кресты(myWS, 12 + r_beg, 16 + r_beg, 7, 8)
                Кресты(myWS, 12 + r_beg, 16 + r_beg, 10, 10)
                Кресты(myWS, 12 + r_beg, 16 + r_beg, 13, 13)

                ' Each forestry block advances 30 rows after its heading, regardless of how many
                ' rows the query returned.
                r_beg += 30
            End While

            ' The output folder name is year_month_day with no zero padding on the month or day.
            Dim Имя_папки_заказа As String = CStr(Year(Now)) & "_" & CStr(Month(Now)) & "_" & CStr(DateAndTime.Day(Now))
            Dim path_save As String
            path_save = (IO.Directory.GetCurrentDirectory & "\" & "Выходные_документы\" & Имя_папки_заказа & "\13-ГЛР__") & Кавычки(Название_края_области) & "_лесн_"
            path_save = path_save & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            If Dir(path_save) <> "" Then
                Kill(path_save)
            End If
            ' Paths longer than 255 characters are rejected and the report is discarded unsaved.
            ' Excel is still closed below.
            If Len(path_save) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
            Else
                If Dir(path_save) <> "" Then
                    Kill(path_save)
                End If
                myWB.SaveAs(Filename:=path_save)
            End If
            ' Closing with False skips any save prompt, since the workbook was either saved by
            ' SaveAs or deliberately discarded.
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing
            L_Выполнение_ПБ.Close()
            MyExcel.quit()
            MyExcel = Nothing
            KillEXCEL_V(True)
            cnAdo.Close()

        Catch ex As Exception
            ' The error path closes the connection and progress form, then calls KillEXCEL_V,
            ' because the Excel instance may still be open.
            cnAdo.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub
End Module
