' Builds the 9-ГЛР summary report for one subject of the Russian Federation by filling an Excel
' template through late-bound automation. The routine opens the database, checks that the template
' exists and that a subject code was given, then opens the template and looks up the subject's
' name. It runs four aggregate queries: one for each right-of-use code 1 to 3, then one for codes
' 4 and 5 together. It hands each query to CFRXLOut with a target row. It works through the
' non-local myWB, myWS and rdr variables, saves the book into a dated output folder, then quits
' Excel and closes the connection.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Partial Module L_Отчёты




    Sub L_Форма_9_Свод(ByVal mySub As String)
        '---------------------------------------------------------------------
        ' форма 9-ГЛР - свод по субъекту (по видам права пользования)
        '---------------------------------------------------------------------
        Dim cnБД As New OleDbConnection

        ' The connection is opened before the Try, so a failure to open it goes to the caller and
        ' is not caught by the handler below.
        cnБД.ConnectionString = String.Format(strConnBD, strBD)
        cnБД.Open()

        Try

            Dim strSQL As String = ""
            Dim irow As Integer = 14
            Dim ii As Integer = 1
            Dim strFileOtchet As String
            Dim selectSub As New OleDbCommand
            Dim КодПредоставления As String = ""
            Dim strSubject As String = ""

            Dim strПапка As String

            strПапка = System.IO.Directory.GetCurrentDirectory()
            strFileOtchet = strПапка & "\Шаблоны\" & Shablon_GLR_sub

            'проверить наличие шаблона отчета
            If Dir(strFileOtchet) = "" Then
                ' There is no Finally block, so each early exit closes the connection itself.
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                cnБД.Close()
                Exit Sub
            End If

            L_СозданиеПапки()
            '---------------------------------------------------------------------------
            'проверка наличия субъекта
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                cnБД.Close()
                Exit Sub
            End If

            '---------------------------------------------------------------------------

            Dim xlAppV As Object = CreateObject("Excel.Application")
            myWB = xlAppV.Workbooks.Open(filename:=strFileOtchet)
            myWS = xlAppV.ActiveWorkbook.Sheets("9-ГЛР_суб")

            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ" _
                & " FROM Словарь_СубъектовРФ " _
                & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"

            ' OleDb binds "?" parameters by position, not by name, so the single parameter added
            ' next fills the single placeholder.
            selectSub = New OleDbCommand(strSQL, cnБД)
            selectSub.Parameters.AddWithValue("?", mySub)
            rdr = selectSub.ExecuteReader

            'Если считано более 0 строк
            While rdr.Read = True
                strSubject = rdr.Item(0)
                Exit While
            End While
            rdr.Close()

            L_Выполнение_ПБ.Show()

            myWS.select
            ' The sheet must be unprotected before its cells are written; it is protected again
            ' after the last query.
            myWS.UNPROTECT
            'название субъекта
            myWS.cells(11, 7).value = strSubject
            'период формируемого отчета
            myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & strSubject

            Dim ip As Integer = 0

            'виды права пользования
            For ii = 1 To 3
                ' Each of the 20 columns is summed, divided by 1000 and rounded to 7 places. The
                ' subject code is embedded with single quotes doubled. Grouping by right-of-use
                ' code with HAVING keeps only the group equal to ii, so the query yields at most
                ' one row.
                strSQL = "SELECT round(Sum(Данные_9ГЛР.ДревесинаГа)/1000, 7) AS [Sum-ДревесинаГа], round(Sum(Данные_9ГЛР.Древесина)/1000, 7) AS [Sum-Древесина], round(Sum(Данные_9ГЛР.ДревОст)/1000, 7) AS [Sum-ДревОст], round(Sum(Данные_9ГЛР.Живица)/1000, 7) AS [Sum-Живица], " _
                    & " round(Sum(Данные_9ГЛР.НедрРес)/1000, 7) AS [Sum-НедрРес], round(Sum(Данные_9ГЛР.ПищРес)/1000, 7) AS [Sum-ПищРес], round(Sum(Данные_9ГЛР.Охота)/1000, 7) AS [Sum-Охота], " _
                    & " round(Sum(Данные_9ГЛР.СелХоз)/1000, 7) AS [Sum-СелХоз], round(Sum(Данные_9ГЛР.Наука)/1000, 7) AS [Sum-Наука], round(Sum(Данные_9ГЛР.Рекреац)/1000, 7) AS [Sum-Рекреац], " _
                    & " round(Sum(Данные_9ГЛР.ЛеснПлант)/1000, 7) AS [Sum-ЛеснПлант], round(Sum(Данные_9ГЛР.ПлодЯгод)/1000, 7) AS [Sum-ПлодЯгод], round(Sum(Данные_9ГЛР.Геолог)/1000, 7) AS [Sum-Геолог], " _
                    & " round(Sum(Данные_9ГЛР.Водохран)/1000, 7) AS [Sum-Водохран], round(Sum(Данные_9ГЛР.ЛинОбъект)/1000, 7) AS [Sum-ЛинОбъект], round(Sum(Данные_9ГЛР.ДревИные)/1000, 7) AS [Sum-ДревИные], " _
                    & " round(Sum(Данные_9ГЛР.Религия)/1000, 7) AS [Sum-Религия], round(Sum(Данные_9ГЛР.Саженцы)/1000, 7) AS [Sum-Саженцы], round(Sum(Данные_9ГЛР.ИныеВиды)/1000, 7) AS [Sum-ИныеВиды], round(Sum(Данные_9ГЛР.ИзыскательскиеРаботы)/1000, 7) AS [Sum-ИзыскательскиеРаботы] " _
                    & " FROM Данные_9ГЛР WHERE ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " _
                    & " GROUP BY Данные_9ГЛР.КодВидПраваПользования " _
                    & " HAVING (((Данные_9ГЛР.КодВидПраваПользования)='" & ii & "'));"

                ' The rows follow the right-of-use code: code 1 fills row 17, code 2 row 18 and
                ' code 3 row 19, each starting at column 2.
                CFRXLOut(myWS, strSQL, 16 + ii, 2)
            Next

            'аренда
            strSQL = "SELECT round(Sum(Данные_9ГЛР.ДревесинаГа)/1000, 7) AS [Sum-ДревесинаГа], round(Sum(Данные_9ГЛР.Древесина)/1000, 7) AS [Sum-Древесина], round(Sum(Данные_9ГЛР.ДревОст)/1000, 7) AS [Sum-ДревОст], round(Sum(Данные_9ГЛР.Живица)/1000, 7) AS [Sum-Живица], " _
                & " round(Sum(Данные_9ГЛР.НедрРес)/1000, 7) AS [Sum-НедрРес], round(Sum(Данные_9ГЛР.ПищРес)/1000, 7) AS [Sum-ПищРес], round(Sum(Данные_9ГЛР.Охота)/1000, 7) AS [Sum-Охота], " _
                & " round(Sum(Данные_9ГЛР.СелХоз)/1000, 7) AS [Sum-СелХоз], round(Sum(Данные_9ГЛР.Наука)/1000, 7) AS [Sum-Наука], round(Sum(Данные_9ГЛР.Рекреац)/1000, 7) AS [Sum-Рекреац], " _
                & " round(Sum(Данные_9ГЛР.ЛеснПлант)/1000, 7) AS [Sum-ЛеснПлант], round(Sum(Данные_9ГЛР.ПлодЯгод)/1000, 7) AS [Sum-ПлодЯгод], round(Sum(Данные_9ГЛР.Геолог)/1000, 7) AS [Sum-Геолог], " _
                & " round(Sum(Данные_9ГЛР.Водохран)/1000, 7) AS [Sum-Водохран], round(Sum(Данные_9ГЛР.ЛинОбъект)/1000, 7) AS [Sum-ЛинОбъект], round(Sum(Данные_9ГЛР.ДревИные)/1000, 7) AS [Sum-ДревИные], " _
                & " round(Sum(Данные_9ГЛР.Религия)/1000, 7) AS [Sum-Религия], round(Sum(Данные_9ГЛР.Саженцы)/1000, 7) AS [Sum-Саженцы], round(Sum(Данные_9ГЛР.ИныеВиды)/1000, 7) AS [Sum-ИныеВиды], round(Sum(Данные_9ГЛР.ИзыскательскиеРаботы)/1000, 7) AS [Sum-ИзыскательскиеРаботы] " _
                & " FROM Данные_9ГЛР " _
                & " WHERE ((((Данные_9ГЛР.КодВидПраваПользования)='4') or ((Данные_9ГЛР.КодВидПраваПользования)='5')) AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
            ' Codes 4 and 5 are summed together with no GROUP BY, so the aggregate returns exactly
            ' one row, with nulls if nothing matches, and it goes into row 20.
            CFRXLOut(myWS, strSQL, 20, 2)
            myWS.PROTECT

            'сохраняем книгу Ехсеl
            Dim strДатаВремя As String
            ' Month and day are not zero-padded, so single-digit values give one-character parts
            ' of the folder name.
            strДатаВремя = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)

            Dim file As Object

            ' The name is built from the optional ООПТ_МО_Или_Нет prefix followed by an
            ' underscore, the subject name passed through Кавычки and cut to 30 characters, and
            ' the period text.
            file = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & strДатаВремя & "\9-ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_на подпись_" & Left(Кавычки(strSubject), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            ' Paths longer than 255 characters are refused. In that case the workbook is closed
            ' below without being saved.
            If Len(file) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' Any earlier file with the same name is deleted first, so SaveAs does not stop to
                ' ask about overwriting.
                If Dir(file) <> "" Then
                    Kill(file)
                End If

                myWB.SaveAs(Filename:=file)
            End If

            ' Closing with False discards any changes made after the save.
            myWB.close(False)

            myWS = Nothing
            myWB = Nothing
            xlAppV.quit
            xlAppV = Nothing

            KillEXCEL_V(True)

            cnБД.Close()

            L_Выполнение_ПБ.Close()

        Catch ex As Exception
            'ошибка при использовании excel 
            cnБД.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            ' The error path closes the connection and the progress form, then calls KillEXCEL_V
            ' just as the normal path does.
            KillEXCEL_V(True)
        End Try

    End Sub


End Module
