' Builds Excel reports from an Access database, either for one forestry unit or for every forestry
' unit of a subject that has rows in Данные_1ГЛР. It reads the data over OLE DB and drives Excel
' through late-bound COM. For each unit it opens a fresh copy of the template, fills the header
' cells, and passes a formatted SQL query to CFRXLOut starting at row 19, column 2. It then saves
' the workbook to a dated output folder. The reader rdr and the workbook and sheet variables myWB
' and myWS are module-level state shared with the helper routines.
Partial Module L_Отчёты
    Public Sub L_Форма_1_лесн(ByVal mySub As String, ByVal myLesn As String)
        Dim cnAccess As New OleDb.OleDbConnection

        ' The connection is opened before the Try, so a failure to open it is not caught by the
        ' handler at the end.
        cnAccess.ConnectionString = String.Format(strConnBD, strBD)
        cnAccess.Open()

        Try
            Dim sSQL As String = ""
            Dim y_, i_, iStr As Integer
            Dim sCell As String
            y_ = 14
            i_ = 1
            Dim SabDoc As String
            Dim myCMD As New OleDb.OleDbCommand
            Dim myNPJ, myKodLesnich As String

            myNPJ = ""
            myKodLesnich = ""

            Dim DefaultWorkbook As String = System.IO.Directory.GetCurrentDirectory
            ' The template path is resolved against the current working directory, so the program
            ' depends on being started from its own folder.
            SabDoc = DefaultWorkbook & "\Шаблоны\" & Shablon_GLR_lesn

            ' Dir returns an empty string when no file matches, so the method stops before Excel
            ' is started. The connection has to be closed by hand because it is not in a Using
            ' block.
            If Dir(SabDoc) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                cnAccess.Close()
                Exit Sub
            End If

            L_СозданиеПапки()

            ' Both arguments are required. A forestry code of "*" selects the branch that produces
            ' one workbook per forestry unit of the subject.
            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                cnAccess.Close()
                Exit Sub
            End If

            ' The first half of the UNION returns the real rows with their printable names. The
            ' second half pairs every КодЦН in Сп_ЦелевоеНазначение_1 with every forestry unit of
            ' subject {0}, then keeps only pairs with no Данные_1ГЛР row through the LEFT JOIN and
            ' the Is Null test, filling them with zeros. For example, 3 dictionary codes and data
            ' for 1 of them give 1 real row plus 2 zero rows.
            Dim sSQLTemplate As String = "SELECT GLR1.КодСубъектаРФ, GLR1.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества," & _
" GLR1.КодЦН, SP1.НаименованиеПечать as Наименование, SP1.КодСтроки, GLR1.ОбщаяПлощадьЛесов, GLR1.ЛЗПокрытые, GLR1.ЛЗПокрытыеЛесКультуры, GLR1.ЛЗННесомкнувшиеся," & _
" GLR1.ЛЗНПитомники, GLR1.ЛЗНРедины, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого, GLR1.ЛЗВсего, GLR1.НЗПашни," & _
" GLR1.НЗСенокосы, GLR1.НЗПастбища, GLR1.НЗВоды, GLR1.НЗСады, GLR1.НЗДороги, GLR1.НЗУсадьбы, GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗЛедники, GLR1.НЗПрочие, GLR1.НЗВсего" & _
" FROM (Словарь_Лесничеств INNER JOIN Данные_1ГЛР AS GLR1 ON (Словарь_Лесничеств.КодСубъектаРФ = GLR1.КодСубъектаРФ) AND (Словарь_Лесничеств.КодЛесничества = GLR1.КодЛесничества))" & _
" INNER JOIN Сп_ЦелевоеНазначение_1 AS SP1 ON GLR1.КодЦН = SP1.КодЦН " & _
" UNION " & _
"SELECT PART1.* " & _
"FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SL.КодЛесничества, SL.НаименованиеЛесничества, SP.КодЦН, SP.НаименованиеПечать  as Наименование, SP.КодСтроки, SP.ОбщаяПлощадьЛесов" & _
        ", SP.ЛЗПокрытые, SP.ЛЗПокрытыеЛесКультуры, SP.ЛЗННесомкнувшиеся, SP.ЛЗНПитомники, SP.ЛЗНРедины, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.ЛЗВсего" & _
        ", SP.НЗПашни, SP.НЗСенокосы, SP.НЗПастбища, SP.НЗВоды, SP.НЗСады, SP.НЗДороги, SP.НЗУсадьбы, SP.НЗБолота, SP.НЗПески, SP.НЗЛедники, SP.НЗПрочие, SP.НЗВсего " & _
    "FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЦелевоеНазначение_1.КодЦН, Сп_ЦелевоеНазначение_1.НаименованиеПечать, 0 as ОбщаяПлощадьЛесов, 0 as ЛЗПокрытые, 0 as ЛЗПокрытыеЛесКультуры" & _
        ", 0 as ЛЗННесомкнувшиеся, 0 as ЛЗНПитомники, 0 as ЛЗНРедины, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as ЛЗВсего" & _
        ",0 as НЗПашни, 0 as НЗСенокосы, 0 as НЗПастбища, 0 as НЗВоды, 0 as НЗСады, 0 as НЗДороги, 0 as НЗУсадьбы, 0 as НЗБолота, 0 as НЗПески, 0 as НЗЛедники, 0 as НЗПрочие,0 as НЗВсего" & _
        ", Сп_ЦелевоеНазначение_1.КодСтроки" & _
    "  FROM Сп_ЦелевоеНазначение_1)  AS SP INNER JOIN Словарь_Лесничеств AS SL ON SP.КодСубъектаРФ = SL.КодСубъектаРФ)  AS PART1 LEFT JOIN " & _
"(SELECT CODE.КодСубъектаРФ, CODE.КодЛесничества, CODE.КодЦН " & _
    "FROM Данные_1ГЛР AS CODE)  AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЛесничества = CODE.КодЛесничества) AND (PART1.КодЦН = CODE.КодЦН) " & _
"WHERE (((CODE.КодЦН) Is Null)) " & _
"order by GLR1.КодЛесничества, SP1.КодСтроки"
            ' The first query is wrapped as D1, keeping only the numeric columns in a fixed order.
            ' It is filtered to forestry {1} of subject {0} and sorted by КодСтроки so the rows
            ' follow the template layout. The placeholders are later spliced in as text, which is
            ' why single quotes are doubled before String.Format.
            sSQLTemplate = "SELECT D1.ОбщаяПлощадьЛесов, D1.ЛЗПокрытые, D1.ЛЗПокрытыеЛесКультуры, D1.ЛЗННесомкнувшиеся" & _
", D1.ЛЗНПитомники, D1.ЛЗНРедины, D1.ЛЗВГари, D1.ЛЗВПогибшие, D1.ЛЗВВырубки, D1.ЛЗВПрогалины, D1.ЛЗВЛесовосстановлениеИтого, D1.ЛЗВсего, D1.НЗПашни" & _
", D1.НЗСенокосы, D1.НЗПастбища, D1.НЗВоды, D1.НЗСады, D1.НЗДороги, D1.НЗУсадьбы, D1.НЗБолота, D1.НЗПески, D1.НЗЛедники, " & _
"D1.НЗПрочие, D1.НЗВсего FROM (" & sSQLTemplate & ") AS D1 WHERE (((D1.КодЛесничества)='{1}') AND ((D1.КодСубъектаРФ)='{0}')) ORDER BY D1.КодСтроки;"
            ' One Excel instance is created and reused for every workbook opened below.
            Dim oExcel = CreateObject("Excel.Application")

            Dim sTime As String
            Dim OutputFile As Object
            If myLesn = "*" Then
                sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
" WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                myCMD = New OleDb.OleDbCommand(sSQL, cnAccess)
                myCMD.Parameters.AddWithValue("?", mySub)
                ' Only the first row is read. myNPJ stays empty if the subject code is not in the
                ' dictionary.
                rdr = myCMD.ExecuteReader()
                Do While rdr.Read()
                    myNPJ = rdr.Item(0)
                    Exit Do
                Loop
                rdr.Close()

                L_Выполнение_ПБ.Show()
                Dim y As Integer = 0
                ' Column 0 of this reader is the forestry code and column 1 is the forestry name;
                ' the loop below depends on that order.
                sSQL = "SELECT distinct Данные_1ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
 " FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_1ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
 " WHERE (((Данные_1ГЛР.КодСубъектаРФ)=?));"
                myCMD = New OleDb.OleDbCommand(sSQL, cnAccess)
                myCMD.Parameters.AddWithValue("?", mySub)
                rdr = myCMD.ExecuteReader()

                Do While rdr.Read()
                    y += 1
                Loop
                rdr.Close()

                ' The same query is executed again because a data reader is forward-only. This
                ' second pass drives one workbook per forestry unit.
                myCMD = New OleDb.OleDbCommand(sSQL, cnAccess)
                myCMD.Parameters.AddWithValue("?", mySub)
                rdr = myCMD.ExecuteReader()

                Do While rdr.Read()
                    ' The template is reopened on every iteration, so each unit starts from a
                    ' blank copy rather than the previous unit's figures.
                    OutputFile = oExcel.Workbooks.Open(filename:=SabDoc)
                    myWB = OutputFile
                    myLesn = rdr.Item(0)
                    myKodLesnich = rdr.Item(1)
                    myWS = oExcel.ActiveWorkbook.Sheets("Форма 1-ГЛР")
                    myWS.select()

                    ' The header cells receive the subject name at (10,6), the forestry name at
                    ' (12,6), and the period text from the main form at (8,10).
                    myWS.cells(10, 6).value = myNPJ
                    myWS.cells(12, 6).value = myKodLesnich
                    myWS.cells(8, 10).value = frmMain.cmbox_ПериодОтчета.Text

                    ' The code from rdr.Item(0) fills placeholder {1} and the subject fills {0},
                    ' with quotes doubled in both.
                    sSQL = String.Format(sSQLTemplate, Replace(mySub, "'", "''"), Replace(CStr(rdr.Item(0)), "'", "''"))

                    ' After the data is written, Нули and Кресты are called with rows 19 to 50 and
                    ' 47 to 50, both ending at column 25.
                    CFRXLOut(myWS, sSQL, 19, 2)            'XL_TABLE_OUT 
                    Нули(myWS, 19, 50, 2, 25)
                    Кресты(myWS, 47, 50, 4, 25)

                    ' Month and day are not zero-padded, so the folder name parts vary in length.
                    sTime = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    OutputFile = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & sTime & "\1-ГЛР_" & _
                    Кавычки(myKodLesnich) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    If Dir(OutputFile) <> "" Then Kill(OutputFile)
                    ' If the path is longer than 255 characters, only a message is shown. The
                    ' workbook is closed unsaved and the loop moves to the next unit.
                    If Len(OutputFile) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(OutputFile) <> "" Then Kill(OutputFile)
                        myWB.SaveAs(Filename:=OutputFile)
                    End If

                    ' close(False) discards the filled copy without prompting; the saved file, if
                    ' any, is already on disk.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Loop

                L_Выполнение_ПБ.Close()
            Else
                OutputFile = oExcel.Workbooks.Open(filename:=SabDoc)
                myWB = OutputFile

                myWS = oExcel.ActiveWorkbook.Sheets("Форма 1-ГЛР")
                myWS.select()
                ' In this branch myLesn is a forestry code. The query returns the subject name and
                ' the forestry name used in the header and the file name.
                sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
            " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
            " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                myCMD = New OleDb.OleDbCommand(sSQL, cnAccess)
                myCMD.Parameters.AddWithValue("?", mySub)
                myCMD.Parameters.AddWithValue("?", myLesn)
                rdr = myCMD.ExecuteReader()

                Do While rdr.Read()
                    myNPJ = rdr.Item(0)
                    myKodLesnich = rdr.Item(1)
                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()

                rdr.Close()
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbCrLf & myKodLesnich

                myWS.cells(10, 6).value = myNPJ
                myWS.cells(12, 6).value = myKodLesnich
                myWS.cells(8, 10).value = frmMain.cmbox_ПериодОтчета.Text

                ' Here the caller's forestry code fills {1} directly instead of a value read from
                ' the database.
                sSQL = String.Format(sSQLTemplate, Replace(mySub, "'", "''"), Replace(myLesn, "'", "''"))

                ' This branch calls only Кресты after the table is written, with the same range as
                ' the other branch.
                CFRXLOut(myWS, sSQL, 19, 2)            'XL_TABLE_OUT 

                Кресты(myWS, 47, 50, 4, 25)

                sTime = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                ' Unlike the other branch, the forestry name is trimmed here before it becomes
                ' part of the file name.
                OutputFile = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & sTime & "\1-ГЛР_" & Trim(Кавычки(myKodLesnich)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
                If Dir(OutputFile) <> "" Then Kill(OutputFile)
                myWB.SaveAs(Filename:=OutputFile)
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If

            ' Excel is quit after all workbooks are closed, and then KillEXCEL_V(True) is called.
            oExcel.quit()
            oExcel = Nothing

            KillEXCEL_V(True)

            cnAccess.Close()

            MsgBox("Файлы сохранены в папку " & System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))

        Catch ex As Exception
            ' The handler closes the connection and the progress form and reports the message. A
            ' workbook that was being filled is not saved.
            cnAccess.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub
End Module
