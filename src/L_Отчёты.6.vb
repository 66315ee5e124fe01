' Both subroutines build one subject's report as an Excel workbook from a template. Each opens an
' OleDb connection from strConnBD and strBD, checks that the template exists and that a subject
' code was given, and opens the template through late-bound Excel automation. It then fills header
' cells and passes each data query, with a start row and column, to CFRXLOut, saves into a per-day
' folder under Выходные_документы, and shuts Excel down. They share module-level state (myWB,
' myWS, rdr), the period combo box on frmMain and the progress form L_Выполнение_ПБ. The first
' writes a fixed-layout volume table; the second sizes the sheet to the record count and writes a
' bold total row per forestry, then its detail rows, then a subject-wide total.
Imports System.IO
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Module L_Отчёты

    ''' <summary>
    ''' Builds the 8-ГЛР subject report from the template named in Shablon_GLR_sub for the subject
    ''' code mySub.
    ''' </summary>
    Public Sub L_Форма_8_Свод(ByVal mySub As String)



        ' The connection is opened before the Try, so a failure in Open is not caught here and
        ' reaches the caller.
        Dim myConn As New OleDbConnection
        myConn.ConnectionString = String.Format(strConnBD, strBD)
        myConn.Open()

        Try

            Dim strSQL As String = ""
            Dim intCount As Integer = 14
            Dim Проверка As Integer = 1
            Dim strTokens As String
            Dim myOleDbCommand As New OleDbCommand
            Dim strResult As String = ""
            Dim strResult2 As String = ""
            Dim FileName As String = System.IO.Directory.GetCurrentDirectory
            ' The template path comes from the process working directory, not from the
            ' executable's folder.
            strTokens = FileName & "\Шаблоны\" & Shablon_GLR_sub

            ' Dir$ returns an empty string when the file is missing. Each early exit closes the
            ' connection itself because it skips the Close at the end of the Try.
            If Dir$(strTokens, FileAttribute.Normal) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                myConn.Close()
                Exit Sub
            End If

            'проверяем наличие папки с проектами
            Call L_СозданиеПапки()


            ' This check runs after the template check and the folder call, so both still happen
            ' when no subject is given.
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                myConn.Close()
                Exit Sub
            End If

            ' Doubling single quotes lets the code sit inside the quoted SQL literals below; for
            ' example O'1 becomes O''1.
            Dim strSub As String = Replace(mySub, "'", "''")

            Dim a As Object
            ' Excel is late-bound through CreateObject, so every member call on a, myWB and myWS
            ' is resolved at run time. A sheet name missing from the template throws and lands in
            ' the Catch.
            a = CreateObject("Excel.Application")
            myWB = a.Workbooks.Open(filename:=strTokens)
            myWS = a.ActiveWorkbook.Sheets("8-ГЛР_суб")

            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                    " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & strSub & "');"
            myOleDbCommand = New OleDbCommand(strSQL, myConn)
            rdr = myOleDbCommand.ExecuteReader()
            ' Only the first matching row is used. If the code matches nothing, strResult stays
            ' empty and the name cell is left blank.
            While rdr.Read()
                strResult = rdr(0)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()


            myWS.select
            ' The subject name goes to row 10, column 13, and the reporting period from the main
            ' form goes to row 8, column 7.
            myWS.cells(10, 13).value = strResult

            myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text
            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & strResult

            ' The left join keeps every row of Сп_РасчётнаяЛесосека_8 even when the subject has no
            ' data, so the row count matches the fixed template layout and missing volumes come
            ' back as nulls. Volumes are summed per forest category and felling type and divided
            ' by 1000, so 2500 becomes 2.5. Rows are ordered by category sort code, then felling
            ' type.
            strSQL = "SELECT Данные_8ГЛР_1.РЛОбъёмВсего, Данные_8ГЛР_1.РЛОбъёмХвИтого, Данные_8ГЛР_1.РЛОбъёмХвСосна, Данные_8ГЛР_1.РЛОбъёмХвЕль, Данные_8ГЛР_1.РЛОбъёмХвДругие, " & _
               "Данные_8ГЛР_1.РЛОбъёмТвИтого, Данные_8ГЛР_1.РЛОбъёмТвДуб, Данные_8ГЛР_1.РЛОбъёмТвБук, Данные_8ГЛР_1.РЛОбъёмТвЯсень, Данные_8ГЛР_1.РЛОбъёмТвДругие, " & _
               "Данные_8ГЛР_1.РЛОбъёмМяИтого, Данные_8ГЛР_1.РЛОбъёмМяБерёза, Данные_8ГЛР_1.РЛОбъёмМяОсина, Данные_8ГЛР_1.РЛОбъёмМяЛипа, Данные_8ГЛР_1.РЛОбъёмМяДругие, " & _
               "Данные_8ГЛР_1.ФОбъёмВсего, Данные_8ГЛР_1.ФОбъёмХвИтого, Данные_8ГЛР_1.ФОбъёмХвСосна, Данные_8ГЛР_1.ФОбъёмХвЕль, Данные_8ГЛР_1.ФОбъёмХвДругие, " & _
               "Данные_8ГЛР_1.ФОбъёмТвИтого, Данные_8ГЛР_1.ФОбъёмТвДуб, Данные_8ГЛР_1.ФОбъёмТвБук, Данные_8ГЛР_1.ФОбъёмТвЯсень, Данные_8ГЛР_1.ФОбъёмТвДругие, " & _
               "Данные_8ГЛР_1.ФОбъёмМяИтого, Данные_8ГЛР_1.ФОбъёмМяБерёза, Данные_8ГЛР_1.ФОбъёмМяОсина, Данные_8ГЛР_1.ФОбъёмМяЛипа, Данные_8ГЛР_1.ФОбъёмМяДругие " & _
               " FROM Сп_КатегорииЛесов INNER JOIN (Сп_РасчётнаяЛесосека_8 LEFT JOIN (SELECT Данные_8ГЛР.КодСубъектаРФ, Данные_8ГЛР.КодКЛ, Данные_8ГЛР.КодВидаРубок, " & _
               "Sum([Данные_8ГЛР].[РЛОбъёмВсего])/1000 AS РЛОбъёмВсего, Sum([Данные_8ГЛР].[РЛОбъёмХвИтого])/1000 AS РЛОбъёмХвИтого, Sum([Данные_8ГЛР].[РЛОбъёмХвСосна])/1000 AS РЛОбъёмХвСосна, " & _
               "Sum([Данные_8ГЛР].[РЛОбъёмХвЕль])/1000 AS РЛОбъёмХвЕль, Sum([Данные_8ГЛР].[РЛОбъёмХвДругие])/1000 AS РЛОбъёмХвДругие, Sum([Данные_8ГЛР].[РЛОбъёмТвИтого])/1000 AS РЛОбъёмТвИтого, " & _
               "Sum([Данные_8ГЛР].[РЛОбъёмТвДуб])/1000 AS РЛОбъёмТвДуб, Sum([Данные_8ГЛР].[РЛОбъёмТвБук])/1000 AS РЛОбъёмТвБук, Sum([Данные_8ГЛР].[РЛОбъёмТвЯсень])/1000 AS РЛОбъёмТвЯсень, " & _
               "Sum([Данные_8ГЛР].[РЛОбъёмТвДругие])/1000 AS РЛОбъёмТвДругие, Sum([Данные_8ГЛР].[РЛОбъёмМяИтого])/1000 AS РЛОбъёмМяИтого, Sum([Данные_8ГЛР].[РЛОбъёмМяБерёза])/1000 AS РЛОбъёмМяБерёза, " & _
               "Sum([Данные_8ГЛР].[РЛОбъёмМяОсина])/1000 AS РЛОбъёмМяОсина, Sum([Данные_8ГЛР].[РЛОбъёмМяЛипа])/1000 AS РЛОбъёмМяЛипа, Sum([Данные_8ГЛР].[РЛОбъёмМяДругие])/1000 AS РЛОбъёмМяДругие, " & _
               "Sum([Данные_8ГЛР].[ФОбъёмВсего])/1000 AS ФОбъёмВсего, Sum([Данные_8ГЛР].[ФОбъёмХвИтого])/1000 AS ФОбъёмХвИтого, Sum([Данные_8ГЛР].[ФОбъёмХвСосна])/1000 AS ФОбъёмХвСосна, " & _
               "Sum([Данные_8ГЛР].[ФОбъёмХвЕль])/1000 AS ФОбъёмХвЕль, Sum([Данные_8ГЛР].[ФОбъёмХвДругие])/1000 AS ФОбъёмХвДругие, Sum([Данные_8ГЛР].[ФОбъёмТвИтого])/1000 AS ФОбъёмТвИтого, " & _
               "Sum([Данные_8ГЛР].[ФОбъёмТвДуб])/1000 AS ФОбъёмТвДуб, Sum([Данные_8ГЛР].[ФОбъёмТвБук])/1000 AS ФОбъёмТвБук, Sum([Данные_8ГЛР].[ФОбъёмТвЯсень])/1000 AS ФОбъёмТвЯсень, " & _
               "Sum([Данные_8ГЛР].[ФОбъёмТвДругие])/1000 AS ФОбъёмТвДругие, Sum([Данные_8ГЛР].[ФОбъёмМяИтого])/1000 AS ФОбъёмМяИтого, Sum([Данные_8ГЛР].[ФОбъёмМяБерёза])/1000 AS ФОбъёмМяБерёза, " & _
               "Sum([Данные_8ГЛР].[ФОбъёмМяОсина])/1000 AS ФОбъёмМяОсина, Sum([Данные_8ГЛР].[ФОбъёмМяЛипа])/1000 AS ФОбъёмМяЛипа, Sum([Данные_8ГЛР].[ФОбъёмМяДругие])/1000 AS ФОбъёмМяДругие " & _
               " FROM Данные_8ГЛР " & _
               " GROUP BY Данные_8ГЛР.КодСубъектаРФ, Данные_8ГЛР.КодКЛ, Данные_8ГЛР.КодВидаРубок HAVING (((Данные_8ГЛР.КодСубъектаРФ)='" & strSub & "')) " & _
               " )  AS Данные_8ГЛР_1 ON Сп_РасчётнаяЛесосека_8.КодВидаРубок = Данные_8ГЛР_1.КодВидаРубок) ON Сп_КатегорииЛесов.КодКЛ = Сп_РасчётнаяЛесосека_8.КодКЛ" & _
               " ORDER BY Сп_КатегорииЛесов.КодСортировки, Сп_РасчётнаяЛесосека_8.КодВидаРубок;"

            ' Output starts at row 20, column 4.
            Call CFRXLOut(myWS, strSQL, 20, 4)

            ' Кресты runs after CFRXLOut, so the query output cannot overwrite what it writes in
            ' that fixed block.
            Call Кресты(myWS, 30, 34, 4, 18)

            ' The folder name joins year, month and day without zero padding, so single-digit
            ' months and days take one character.
            Dim folderForSave As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now())
            Dim namePath As String = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & folderForSave & "\8_ГЛР_" & mySub & "_00_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            ' When the path exceeds 255 characters the report is not saved, but the workbook is
            ' still closed below without saving, so that run's output is lost.
            If Len(namePath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' An existing file with the same name is deleted first, so SaveAs never meets an
                ' existing target.
                If Dir$(namePath, FileAttribute.Normal) <> "" Then
                    Kill(namePath)
                End If
                myWB.SaveAs(Filename:=namePath)
            End If

            ' Closing with False discards changes in the open copy, so the template file on disk
            ' stays unchanged.
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing

            a.Quit()
            a = Nothing
            Call KillEXCEL_V(True)

            myConn.Close()
            L_Выполнение_ПБ.Close()

        Catch myError As Exception
            ' The error text is shown to the user and not rethrown, so callers cannot tell that
            ' the report failed.
            myConn.Close()
            MsgBox(myError.Message)
            Call KillEXCEL_V(True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the 4-ГЛР order report for subject mySub, listing each forestry's totals followed by
    ''' its local forestry rows.
    ''' </summary>
    Public Sub L_Форма_4_Свод_приказ(ByVal mySub As String)
        Dim myConn As New OleDbConnection
        myConn.ConnectionString = String.Format(strConnBD, strBD)
        myConn.Open()

        Try
            Dim strSQL As String = ""
            Dim intCount As Integer = 14
            Dim Проверка As Integer = 1
            Dim strTokens As String
            Dim myOleDbCommand As New OleDbCommand
            Dim myOleDbDataReader As OleDbDataReader
            Dim strResult As String = ""
            Dim strResult2 As String = ""
            Dim FileName As String = System.IO.Directory.GetCurrentDirectory
            ' When номерГЛР contains ООПТ, the template prefix comes from номерГЛР_безООПТ
            ' instead. IIf evaluates both branches and returns Object, which is converted to
            ' String here.
            Dim Шаблон_приказа_суб As String = IIf(номерГЛР.Contains("ООПТ"), номерГЛР_безООПТ, номерГЛР) & "-ГЛР_шаблон_приказ_суб.xls"

            strTokens = FileName & "\Шаблоны\" & Шаблон_приказа_суб

            If Dir$(strTokens, FileAttribute.Normal) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Шаблон_приказа_суб)
                myConn.Close()
                Exit Sub
            End If

            'проверяем наличие папки с проектами
            Call L_СозданиеПапки()


            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                myConn.Close()
                Exit Sub
            End If

            Dim strSub As String = Replace(mySub, "'", "''")

            Dim a As Object
            a = CreateObject("Excel.Application")
            myWB = a.Workbooks.Open(filename:=strTokens)
            myWS = a.ActiveWorkbook.Sheets("4-ГЛР_суб")

            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                    " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & strSub & "');"
            myOleDbCommand = New OleDbCommand(strSQL, myConn)
            rdr = myOleDbCommand.ExecuteReader()
            While rdr.Read()
                strResult = rdr(0)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()

            myWS.select
            myWS.cells(10, 7).value = strResult
            myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text
            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & strResult

            '==создаём пустые строки
            strSQL = "SELECT Данные_4ГЛР.КодСубъектаРФ, Данные_4ГЛР.КодЛесничества, Данные_4ГЛР.НаименованиеУчЛесничества " & _
                    " FROM Данные_4ГЛР " & _
                    " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & strSub & "'))" & _
                    " order by Данные_4ГЛР.КодЛесничества;"

            ' Counts every record for the subject, including the ИТОГО rows, so that the sheet can
            ' grow before any writing starts.
            Dim intSbros As Integer = 0
            myOleDbCommand = New OleDbCommand(strSQL, myConn)
            rdr = myOleDbCommand.ExecuteReader()
            While rdr.Read()
                intSbros += 1
            End While
            rdr.Close()

            ' Inserts one row fewer than the count at row 19. For example, 5 records make the loop
            ' run 0 to 3, inserting 4 rows. With 0 or 1 record nothing is inserted.
            If intSbros > 1 Then
                For i As Integer = 0 To (intSbros - 2)
                    myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                Next
            End If
            ' Writing starts at row 18 and intCount tracks the next free row from here on.
            intCount = 18
            '==собираем строки
            strSQL = "SELECT distinct Данные_4ГЛР.КодСубъектаРФ, Данные_4ГЛР.КодЛесничества " & _
                    " FROM Данные_4ГЛР " & _
                    " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & strSub & "'))" & _
                    " order by Данные_4ГЛР.КодЛесничества;"

            myOleDbCommand = New OleDbCommand(strSQL, myConn)
            rdr = myOleDbCommand.ExecuteReader()
            ' rdr walks the distinct forestry codes, and for each one the inner queries run on the
            ' same connection while rdr is still open.
            While rdr.Read()

                ' Selects the forestry's summary row, marked by the name ' ИТОГО' with a leading
                ' space, which must match the stored value exactly. Areas are divided by 1000 and
                ' rounded to 4 decimals.
                strSQL = "SELECT  Словарь_Лесничеств.НаименованиеЛесничества, " & _
                        " Данные_4ГЛР.РеквизитМатНомер, Данные_4ГЛР.РеквизитМатДата, Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, round(Данные_4ГЛР.Площадь/1000, 4) as площадь, Данные_4ГЛР.КолКвартал, Данные_4ГЛР.КолВыдел, round(Данные_4ГЛР.ПлощадьКроме /1000, 4) as площКроме " & _
                        " FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                        " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & strSub & "') AND ((Данные_4ГЛР.КодЛесничества)='" & Replace(rdr(1).ToString, "'", "''") & "') and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"
                Call CFRXLOut(myWS, strSQL, intCount, 1)
                ' Bolds columns 1 to 11 of the summary row, and intCount then advances by one,
                ' which assumes one ИТОГО row per forestry.
                Call СтрокаЖирно(myWS, intCount, 1, 11)
                intCount += 1

                ' Detail rows exclude ИТОГО and put 'x' in the requisite and extra-area columns,
                ' sorted by local forestry name.
                strSQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, 'x' as РеквизитМатНомер, 'x' as РеквизитМатДата, 'x' as РеквизитКоНомер, 'x' as РеквизитКоДата, round(Данные_4ГЛР.Площадь/1000, 4) as площадь, Данные_4ГЛР.КолКвартал, Данные_4ГЛР.КолВыдел, 'x' as ПлощадьКроме " & _
                         " FROM Данные_4ГЛР " & _
                         " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & strSub & "') AND ((Данные_4ГЛР.КодЛесничества)='" & Replace(rdr(1).ToString, "'", "''") & "') and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО'))" & _
                         " ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                Call CFRXLOut(myWS, strSQL, intCount, 1)

                ' The same detail query is run again only to count its rows, because CFRXLOut does
                ' not return how many it wrote.
                myOleDbCommand = New OleDbCommand(strSQL, myConn)
                myOleDbDataReader = myOleDbCommand.ExecuteReader()

                intSbros = 0

                While myOleDbDataReader.Read()
                    intSbros += 1
                End While
                myOleDbDataReader.Close()

                ' Moves past the detail block; for example, 3 detail rows written at row 19 make
                ' the next forestry start at row 22.
                intCount = intCount + intSbros

            End While
            rdr.Close()


            'Всего по области
            strSQL = "SELECT 'Всего по субъекту' as Субъект,  'x' as РеквизитМатНомер, 'x' as  РеквизитМатДата, 'x' as  РеквизитКоНомер, 'x' as  РеквизитКоДата, round(sum(Данные_4ГЛР.Площадь)/1000, 4) as площадь, sum(Данные_4ГЛР.КолКвартал) as квартал , sum(Данные_4ГЛР.КолВыдел)  as выдел, round(sum(Данные_4ГЛР.ПлощадьКроме) /1000, 4) as площКроме " & _
                     " FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                     " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & strSub & "') AND " & _
                     " (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"

            ' The subject total goes on the first row after the last forestry block and is bolded
            ' like the forestry totals.
            Call CFRXLOut(myWS, strSQL, intCount, 1)
            Call СтрокаЖирно(myWS, intCount, 1, 11)

            Dim folderForSave As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now())
            ' The file name uses 4_ГЛР_приказ_ so it does not collide with other 4-ГЛР outputs in
            ' the same folder.
            Dim namePath As String = System.IO.Directory.GetCurrentDirectory & "\Выходные_документы\" & folderForSave & "\4_ГЛР_приказ_" & mySub & "_00_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            If Len(namePath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                If Dir$(namePath, FileAttribute.Normal) <> "" Then
                    Kill(namePath)
                End If
                myWB.SaveAs(Filename:=namePath)
            End If

            ' Same shutdown order as above: close without saving, release the sheet and workbook
            ' references, quit Excel, then call KillEXCEL_V.
            myWB.close(False)
            myWS = Nothing
            myWB = Nothing

            a.Quit()
            a = Nothing
            Call KillEXCEL_V(True)

            myConn.Close()
            L_Выполнение_ПБ.Close()

        Catch myError As Exception
            ' As in the first report, only the connection is closed and Excel is handled by
            ' KillEXCEL_V, and the progress form is left as it was.
            myConn.Close()
            MsgBox(myError.Message)
            Call KillEXCEL_V(True)
        End Try
    End Sub

End Module
