' Builds the unrounded 9-ГЛР report for one subject code by opening an Excel template through
' late-bound COM, filling it from OLE DB aggregate queries, and saving it under a dated output
' folder. The subject's name is looked up first. Then three rows are written, one per usage-right
' code, followed by a combined row for codes 4 and 5 and an unfiltered total; each query goes
' through CFRXLOut. The method uses myWB, myWS and rdr, which are declared outside it, and calls
' KillEXCEL_V on both the success and the error path.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Partial Module L_Отчёты


    ''' <summary>
    ''' mySub is the subject code. It is both bound as a parameter and inlined, with quotes doubled,
    ''' into the report queries.
    ''' </summary>
    Public Sub L_Форма_9_Свод_неокр(ByVal mySub As String)

        'Свод таблиц 9 форм по России суб
        Dim cnOLEDB As New OleDb.OleDbConnection
        ' The connection is opened before the Try, so a failure to open propagates to the caller
        ' without reaching the Catch.
        cnOLEDB.ConnectionString = String.Format(strConnBD, strBD)
        'Открываемсвязь
        cnOLEDB.Open()

        Try


            Dim myOtvet As String = ""
            Dim myZap As Integer = 14 'начальная строка
            ' myCol serves as the usage-right code in the loop and as the row offset from 17.
            Dim myCol As Integer = 1 'Номер итерации
            Dim MyPath As String


            Dim cmd As New OleDbCommand


            Dim myname As String = ""
            Dim strSQL As String = ""

            Dim MyPathShablon As String = System.IO.Directory.GetCurrentDirectory()
            MyPath = MyPathShablon & "\Шаблоны\9-ГЛР_шаблон_суб_неокругл.xls"

            ' Dir returns an empty string when the template is missing. The connection is closed
            ' by hand because Exit Sub leaves without any Finally.
            If Dir(MyPath) = "" Then
                MsgBox("В текущей директории не найден файл шаблона 9-ГЛР_шаблон_суб_неокругл.xls")
                cnOLEDB.Close()
                Exit Sub
            Else

            End If

            L_СозданиеПапки()

            ' This check runs after L_СозданиеПапки, so that call has already happened even when
            ' the report is aborted here.
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                cnOLEDB.Close()
                Exit Sub
            Else

            End If

            Dim ik As Integer

            ' Late binding means every Excel member below is resolved at run time. This instance
            ' is quit near the end of the success path.
            Dim myExcel As Object = CreateObject("Excel.Application")
            myWB = myExcel.Workbooks.Open(filename:=MyPath)
            myWS = myExcel.ActiveWorkbook.Sheets("9-ГЛР_суб")

            ' The ? placeholder is bound by position under OLE DB, so the parameter name added
            ' below is only a label.
            myOtvet = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                                                "FROM Словарь_СубъектовРФ  " & _
                                                "WHERE ((Словарь_СубъектовРФ." & _
                                               "КодСубъектаРФ)=?);"


            cmd = New OleDbCommand(myOtvet, cnOLEDB)
            cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = cmd.ExecuteReader

            ' Only the first matching row is used. If nothing matches, myname stays empty, and
            ' both the sheet cell and the output file name get an empty subject name.
            While rdr.Read()
                myname = rdr.Item(0)
                Exit While
            End While

            rdr.Close()

            L_Выполнение_ПБ.Show()

            myWS.select
            ' The sheet is unprotected so that cells can be written, and it is protected again
            ' once all the rows are filled.
            myWS.UNPROTECT

            ' Row 11, column 7 receives the subject name. Row 8, column 7 receives the period text
            ' from the main form's combo box.
            myWS.cells(11, 7).value = myName
            myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text


            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbNewLine & myName

            ik = 0


            ' The usage-right code is compared as text. For example, myCol = 2 filters on code '2'
            ' and writes to row 19, so codes 1–3 land in rows 18–20.
            For myCol = 1 To 3
                myOtvet = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                            " Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], " & _
                            " Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                            " Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], " & _
                            " Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                            " Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS [Sum-ИзыскательскиеРаботы] " & _
                            " FROM Данные_9ГЛР  WHERE ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') GROUP BY Данные_9ГЛР.КодВидПраваПользования " & _
                            " HAVING (((Данные_9ГЛР.КодВидПраваПользования)='" & myCol & "'));"


                ' The target row is 17 + myCol, and the start column passed to CFRXLOut is 2.
                CFRXLOut(myWS, myOtvet, 17 + myCol, 2)
            Next 'по строкам



            'ИТОГО
            myOtvet = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                        " Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], " & _
                        " Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                        " Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], " & _
                        " Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                        " Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS [Sum-ИзыскательскиеРаботы] " & _
                        " FROM Данные_9ГЛР  WHERE ((((Данные_9ГЛР.КодВидПраваПользования)='4') or ((Данные_9ГЛР.КодВидПраваПользования)='5')) AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"

            ' Codes 4 and 5 are summed together with no GROUP BY, which yields a single row
            ' written to row 21.
            CFRXLOut(myWS, myOtvet, 21, 2)

            'ВСЕГО
            myOtvet = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                        " Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], " & _
                        " Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                        " Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], " & _
                        " Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                        " Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS [Sum-ИзыскательскиеРаботы] " & _
                        " FROM  Данные_9ГЛР WHERE ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')"

            ' Row 17 gets the region's sum, with no filter on the usage-right code.
            CFRXLOut(myWS, myOtvet, 17, 2)
            myWS.PROTECT
            ' The date parts are not zero-padded. For example, month 3 and day 7 give "_3_7", not
            ' "_03_07".
            Dim myDateReport As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now())

            ' The file name is built from the optional ООПТ_МО_Или_Нет prefix, the subject name
            ' passed through Кавычки and cut to 30 characters, and the period text.
            Dim myPutch As Object = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & myDateReport & "\9-ГЛР_" & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & "00_неокругл_" & Left(Кавычки(myName), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

            ' When the path is too long, the save is skipped, but the workbook is still closed and
            ' Excel is quit below.
            If Len(myPutch) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' An existing file with the same name is deleted before SaveAs.
                If Dir(myPutch) <> "" Then Kill(myPutch)
                myWB.SaveAs(Filename:=myPutch)
            End If

            ' False discards any unsaved changes. After a successful SaveAs, the open workbook is
            ' the saved copy.
            myWB.close(False)

            myWS = Nothing
            myWB = Nothing
            myExcel.quit()
            myExcel = Nothing
            KillEXCEL_V(True)

            cnOLEDB.Close()

            L_Выполнение_ПБ.Close()

        Catch ex As Exception
            ' The Catch does not close the workbook or call Quit; it only shows the message and
            ' calls KillEXCEL_V.
            cnOLEDB.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try


    End Sub



End Module
