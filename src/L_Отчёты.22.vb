' Fills the Excel template for form 4-ГЛР (by forestry order) and saves one workbook per
' лесничество of a subject, or a single workbook when one лесничество is given. The routine opens
' an OLE DB connection, checks the template file and the arguments, and starts Excel through
' late-bound COM. For each лесничество it writes header cells, counts the data rows to insert
' enough template rows, writes the ' ИТОГО' row at row 18 and the other rows from row 19 through
' CFRXLOut, then saves under a dated folder. Both branches share cn1, the one Excel instance and
' the progress form L_Выполнение_ПБ.
Imports System.IO

Partial Module L_Отчёты


    '==================================Пояснительная записка  форма 4 ГЛР лесничеству приказ
    '
    Public Sub L_Форма_4_лесн_приказ(ByVal mySub As String, ByVal myLesn As String)
        ' Opened before the Try, so a failure to open is not caught here and goes to the caller;
        ' every later exit closes cn1 itself.
        Dim cn1 As New OleDb.OleDbConnection
        cn1.ConnectionString = String.Format(strConnBD, strBD)
        cn1.Open()
        Try
            Dim SqlString As String = ""
            Dim mystr As Integer = 14
            Dim mystr_шапка As Integer = 1
            Dim myPatchRep As String

            Dim myWBS As Object
            Dim cmd1 As New OleDb.OleDbCommand
            Dim cmd1_4_ГЛР As New OleDb.OleDbCommand
            Dim rdr1_4_ГЛР As OleDb.OleDbDataReader
            Dim KolGLR As Integer = 0
            Dim NameSubRF As String = ""
            Dim NameLesn As String = ""
            Dim FileRez4ГЛР As String

            ' IIf evaluates both arguments, so номерГЛР_безООПТ is read even when it is not
            ' chosen; a номерГЛР containing "ООПТ" takes its template name from номерГЛР_безООПТ.
            FileRez4ГЛР = IIf(номерГЛР.Contains("ООПТ"), номерГЛР_безООПТ, номерГЛР) & "-ГЛР_шаблон_приказ_лесн.xls"
            Dim str As String = System.IO.Directory.GetCurrentDirectory
            ' Built from the current working directory, not the executable folder, so the template
            ' is looked up wherever the process was started.
            myPatchRep = str & "\Шаблоны\" & FileRez4ГЛР
            '==================================проверяем наличие файла шаблона в Excel  

            If Dir(myPatchRep) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & FileRez4ГЛР)
                cn1.Close()
                Exit Sub
            End If

            L_СозданиеПапки() '==================================УДАЛЕНИЕ ФАЙЛОВ В ПАПКАХ (или создание папки)
            '==================================

            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                cn1.Close()
                Exit Sub
            End If

            ' One Excel instance serves every workbook opened below and is quit once at the end.
            myWBS = CreateObject("Excel.Application")

            ' "*" selects every лесничество of the subject that has rows in Данные_4ГЛР; any other
            ' value is taken as one лесничество code.
            If myLesn = "*" Then

                ' Doubling single quotes keeps the value inside the SQL literal, e.g. O'X becomes
                ' O''X.
                SqlString = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "');"

                cmd1 = New OleDb.OleDbCommand(SqlString, cn1)
                rdr = cmd1.ExecuteReader
                ' Only the first row is used; if the subject code is not found, NameSubRF stays
                ' "".
                Do While rdr.Read
                    NameSubRF = rdr.Item(0)
                    Exit Do
                Loop
                Call rdr.Close()

                L_Выполнение_ПБ.Show()
                ' The join matches on both the лесничество code and the subject code, and distinct
                ' gives one row per code and name pair.
                SqlString = "SELECT distinct Данные_4ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества  FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                Dim IK_Raj As Integer = 0
                cmd1 = New OleDb.OleDbCommand(SqlString, cn1)
                rdr = cmd1.ExecuteReader
                Do While rdr.Read
                    IK_Raj += 1
                Loop

                Call rdr.Close()

                ' The same query runs again because the reader above was read to its end and a
                ' DataReader only moves forward.
                cmd1 = New OleDb.OleDbCommand(SqlString, cn1)
                rdr = cmd1.ExecuteReader
                Do While rdr.Read


                    ' The template is reopened for each лесничество, so rows inserted for one
                    ' never carry into the next.
                    myWB = myWBS.Workbooks.Open(filename:=myPatchRep)

                    L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по приказу по лесничеству " & vbNewLine & rdr.Item(1)
                    myWS = myWBS.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                    myWS.select
                    ' G10 takes the subject name, G12 the лесничество name and E8 the period text
                    ' from the main form.
                    myWS.cells(10, 7).value = NameSubRF
                    myWS.cells(12, 7).value = rdr.Item(1)

                    myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text



                    SqlString = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, Данные_4ГЛР.РеквизитМатНомер, Данные_4ГЛР.РеквизитМатДата, " &
                                "Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                                "Данные_4ГЛР.КолВыдел, Данные_4ГЛР.ПлощадьКроме  FROM Данные_4ГЛР  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                                "AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "')) " &
                                "ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"
                    ' KolGLR counts every row of this лесничество, the ' ИТОГО' row included, and
                    ' is used only to size the table.
                    KolGLR = 0
                    cmd1_4_ГЛР = New OleDb.OleDbCommand(SqlString, cn1)
                    rdr1_4_ГЛР = cmd1_4_ГЛР.ExecuteReader
                    Do While rdr1_4_ГЛР.Read
                        KolGLR += 1
                    Loop
                    Call rdr1_4_ГЛР.Close()

                    ' With KolGLR = 5 the loop runs il = 0 to 2 and inserts three rows at row 19;
                    ' with 2 or fewer rows nothing is inserted.
                    If KolGLR > 2 Then
                        For il As Integer = 0 To KolGLR - 3
                            myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                        Next
                    End If

                    ' Column A is returned empty because row 18 column A is overwritten with the
                    ' лесничество name right after; the filter needs ' ИТОГО' with its leading
                    ' space to match.
                    SqlString =
                        "SELECT '' as НаименованиеУчЛесничества, Данные_4ГЛР.РеквизитМатНомер, Данные_4ГЛР.РеквизитМатДата, " &
                        "Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                        "Данные_4ГЛР.КолВыдел, Данные_4ГЛР.ПлощадьКроме  FROM Данные_4ГЛР  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                        "AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "') and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"
                    CFRXLOut(myWS, SqlString, 18, 1)

                    myWS.cells(18, 1).value = rdr.Item(1)

                    myWS.cells(18, 1).Font.Bold = True

                    ' Requisite columns are replaced by 'x', so detail rows carry real values only
                    ' for area, quarter and выдел counts; sorting matches the order used to count.
                    SqlString = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, 'x' as РеквизитМатНомер, 'x' as РеквизитМатДата, " &
                      "'x' as РеквизитКоНомер, 'x' as РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                      "Данные_4ГЛР.КолВыдел, 'x' as ПлощадьКроме  FROM Данные_4ГЛР  " &
                     "WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                      "AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "') and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО')) " &
                     "ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"
                    CFRXLOut(myWS, SqlString, 19, 1)
                    ' Year, month and day are joined without zero padding, so the seventh of March
                    ' gives a folder ending in _3_7.
                    Dim AreaAll As String = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
                    Dim FileName As Object

                    ' The name holds subject code, лесничество code and period text, so repeated
                    ' runs on one day overwrite the same file.
                    FileName = Directory.GetCurrentDirectory & "\Выходные_документы\" & AreaAll & "\4_ГЛР_приказ_" & mySub & "_" & rdr.Item(0) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' A path over 255 characters is not saved, but the workbook is still closed
                    ' below and the loop moves on to the next лесничество.
                    If Len(FileName) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        ' The old file is removed first so SaveAs does not meet an existing file
                        ' of that name.
                        If Dir(FileName) <> "" Then
                            Kill(FileName)
                        End If

                        myWB.SaveAs(Filename:=FileName)
                    End If

                    ' False closes without a save prompt, since the workbook was already saved or
                    ' skipped.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                Loop
                ' Closed only after every лесничество has been written.
                L_Выполнение_ПБ.Close()
            Else
                ' In the single-лесничество branch the template is opened once and filled once.
                myWB = myWBS.Workbooks.Open(filename:=myPatchRep)

                myWS = myWBS.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                myWS.select

                ' One query returns both names; if the pair of codes is not found, NameSubRF and
                ' NameLesn stay "" and the header cells are left blank.
                SqlString = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества  FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ  WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') AND ((Словарь_Лесничеств.КодЛесничества)='" & Replace(myLesn, "'", "''") & "'));"

                cmd1 = New OleDb.OleDbCommand(SqlString, cn1)
                rdr = cmd1.ExecuteReader
                Do While rdr.Read
                    NameSubRF = rdr.Item(0)
                    NameLesn = rdr.Item(1)
                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()
                Call rdr.Close()

                myWS.cells(10, 7).value = NameSubRF
                myWS.cells(12, 7).value = NameLesn

                myWS.cells(8, 5).value = frmMain.cmbox_ПериодОтчета.Text

                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по приказу по лесничеству " & vbNewLine & NameLesn

                SqlString = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"
                cmd1 = New OleDb.OleDbCommand(SqlString, cn1)
                rdr = cmd1.ExecuteReader
                Call rdr.Close()

                myWS = myWBS.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                myWS.select

                SqlString = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, Данные_4ГЛР.РеквизитМатНомер, Данные_4ГЛР.РеквизитМатДата, " &
                            "Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                            "Данные_4ГЛР.КолВыдел, Данные_4ГЛР.ПлощадьКроме  FROM Данные_4ГЛР  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                            "AND ((Данные_4ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"
                ' Same row sizing as the all-лесничество branch, with myLesn in place of the code
                ' read from rdr.
                KolGLR = 0
                cmd1_4_ГЛР = New OleDb.OleDbCommand(SqlString, cn1)
                rdr1_4_ГЛР = cmd1_4_ГЛР.ExecuteReader
                Do While rdr1_4_ГЛР.Read
                    KolGLR += 1
                Loop

                Call rdr1_4_ГЛР.Close()

                If KolGLR > 2 Then
                    For il As Integer = 0 To KolGLR - 3
                        myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                    Next
                End If


                SqlString =
                    "SELECT '' as НаименованиеУчЛесничества, Данные_4ГЛР.РеквизитМатНомер, Данные_4ГЛР.РеквизитМатДата, " &
                    "Данные_4ГЛР.РеквизитКоНомер, Данные_4ГЛР.РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                    "Данные_4ГЛР.КолВыдел, Данные_4ГЛР.ПлощадьКроме  FROM Данные_4ГЛР  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                    "AND ((Данные_4ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"
                ' Row 18 gets the ' ИТОГО' values, then its column A is replaced by the
                ' лесничество name below.
                CFRXLOut(myWS, SqlString, 18, 1)

                myWS.cells(18, 1).value = NameLesn
                myWS.cells(18, 1).Font.Bold = True

                SqlString = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, 'x' as РеквизитМатНомер, 'x' as РеквизитМатДата, " &
                         "'x' as РеквизитКоНомер, 'x' as РеквизитКоДата, Данные_4ГЛР.Площадь, Данные_4ГЛР.КолКвартал, " &
                         "Данные_4ГЛР.КолВыдел, 'x' as ПлощадьКроме  FROM Данные_4ГЛР  " &
                        "WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') " &
                         "AND ((Данные_4ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО')) " &
                        "ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"
                ' Detail rows start at row 19, below the total, filling the rows inserted above.
                CFRXLOut(myWS, SqlString, 19, 1)
                '=========================================================================================================
                Dim AreaAll As String = Year(Now) & "_" & Month(Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Now)
                Dim FileName As String
                ' The file name uses the myLesn code as passed, so it matches the name the
                ' all-лесничество branch gives that same лесничество.
                FileName = Directory.GetCurrentDirectory & "\Выходные_документы\" & AreaAll & "\4_ГЛР_приказ_" & mySub & "_" & myLesn & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                If Dir(FileName) <> "" Then
                    Kill(FileName)
                End If

                myWB.SaveAs(Filename:=FileName)

                myWB.close

                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()

            End If
            ' Excel is quit through COM first, then KillEXCEL_V(True) runs as the last cleanup
            ' step before cn1 is closed.
            myWBS.quit
            myWBS = Nothing
            KillEXCEL_V(True)
            cn1.Close()

        Catch ex As Exception
            ' On any error nothing further is saved; cleanup closes cn1 and the progress form,
            ' shows the message and relies on KillEXCEL_V(True) rather than myWBS.quit.
            cn1.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
            Exit Sub
        End Try
    End Sub
End Module
