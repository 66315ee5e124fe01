' Fills the Excel template sheet "4-ГЛР_лесничество" with rows from Данные_4ГЛР and saves one
' workbook per forestry into an output folder named after the current date. L_Форма_4_лесн checks
' that the template file exists and that both codes were given. If the forestry code is "*", it
' loops over every forestry that has data for the subject; otherwise it builds the report for the
' one forestry given. For each report it writes the header names and the period, counts the data
' rows to grow the table, writes the total row and the detail rows through CFRXLOut, and saves
' over any file of the same name. Excel is driven through late-bound COM, and the shared rdr, myWB
' and myWS hold the current reader, workbook and sheet.
Partial Module L_Отчёты
    Public Sub L_Форма_4_лесн(ByVal mySub As String, ByVal myLesn As String)
        Dim myConnection As New OleDb.OleDbConnection
        myConnection.ConnectionString = String.Format(strConnBD, strBD)
        myConnection.Open()

        ' Everything from here runs inside one Try, so a failure in any query or Excel call lands
        ' in the Catch. That handler closes the connection and the progress form, shows the
        ' message and calls KillEXCEL_V(True).
        Try
            Dim sSQL As String = ""
            Dim k_str As Integer = 14
            Dim k_ras As Integer = 1
            Dim FNameXLS As String
            Dim myData As OleDb.OleDbCommand = New OleDb.OleDbCommand
            Dim myData2 As OleDb.OleDbCommand = New OleDb.OleDbCommand
            Dim myReader As OleDb.OleDbDataReader
            Dim kolvo As Integer = 0
            Dim mySubname As String = ""
            Dim myLesnname As String = ""

            Dim stDocPath As String = System.IO.Directory.GetCurrentDirectory
            ' The template is looked up under the process's current directory, not the
            ' executable's folder, so changing the working directory changes where the template is
            ' found.
            FNameXLS = stDocPath & "\Шаблоны\" & Shablon_GLR_lesn

            If Dir(FNameXLS) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                myConnection.Close()
                Exit Sub
            End If

            Call L_program.L_СозданиеПапки()

            ' The template check comes first. Either an empty subject code or an empty forestry
            ' code stops the report, and the connection is closed before leaving.
            If (mySub = "" Or myLesn = "") Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                myConnection.Close()
                Exit Sub
            End If


            ' Excel is created late-bound, so every later member call on appEXL, myWB and myWS is
            ' resolved at run time and is not checked by the compiler.
            Dim appEXL = CreateObject("Excel.Application")


            ' A forestry code of "*" means every forestry that appears in Данные_4ГЛР for the
            ' subject; any other value is treated as one forestry code.
            If (myLesn = "*") Then
                ' Apostrophes in the subject code are doubled before it goes into the SQL literal,
                ' so a code a'b is sent as 'a''b'.
                sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "');"
                myData = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                rdr = myData.ExecuteReader
                ' Only the first matching name is kept. If no row matches, mySubname stays "" and
                ' the header cells are written blank.
                While rdr.Read
                    mySubname = rdr.Item(0)
                    Exit While
                End While
                rdr.Close()
                L_Выполнение_ПБ.Show()
                ' DISTINCT with the join on both the subject and forestry codes yields one row per
                ' forestry that has data and a dictionary entry. Column 0 is the code and column 1
                ' is the name.
                sSQL = "SELECT distinct Данные_4ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
                       " FROM Данные_4ГЛР INNER JOIN Словарь_Лесничеств ON " & _
                       "(Данные_4ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " & _
                       "(Данные_4ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)  WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"

                Dim kolvo_cikl As Integer = 0

                myData = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                rdr = myData.ExecuteReader

                While rdr.Read
                    kolvo_cikl += 1
                End While

                rdr.Close()
                ' A data reader only moves forward, so after the counting pass the same query is
                ' executed again to walk the forestries.
                myData = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                rdr = myData.ExecuteReader
                While rdr.Read


                    Dim myDocName As Object

                    ' The template is reopened for every forestry, so each report starts from the
                    ' unmodified layout rather than from the previous forestry's inserted rows.
                    myWB = appEXL.Workbooks.Open(filename:=FNameXLS)
                    L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbCrLf & rdr.Item(1)
                    myWS = appEXL.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                    myWS.select()
                    myWS.cells(10, 9).value = mySubname
                    myWS.cells(12, 9).value = rdr.Item(1)
                    ' The period text from the main form's combo box goes into the sheet header
                    ' and also into the output file name.
                    myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.text
                    sSQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, " & _
                              "Данные_4ГЛР.РеквизитМатНомер, " & _
                              "Данные_4ГЛР.РеквизитМатДата, " & _
                              "Данные_4ГЛР.РеквизитКоНомер, " & _
                              "Данные_4ГЛР.РеквизитКоДата, " & _
                              "Данные_4ГЛР.Площадь, " & _
                              "Данные_4ГЛР.КолКвартал, " & _
                              "Данные_4ГЛР.КолВыдел, " & _
                              "Данные_4ГЛР.ПлощадьКроме " & _
                              " FROM Данные_4ГЛР " & _
                              " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                    ' The row count covers every row for this forestry, including the ' ИТОГО'
                    ' row, because this query has no filter on the name.
                    kolvo = 0
                    myData2 = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                    myReader = myData2.ExecuteReader
                    While myReader.Read
                        kolvo += 1
                    End While
                    myReader.Close()

                    ' Inserting kolvo − 2 rows at row 19 means row 19 plus the new rows give kolvo
                    ' − 1 detail rows. That equals the non-total rows when exactly one ' ИТОГО'
                    ' row exists. For example, kolvo = 5 runs i = 0..2 and inserts 3 rows; kolvo ≤
                    ' 2 inserts none.
                    If kolvo > 2 Then
                        For i = 0 To kolvo - 3
                            myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                        Next
                    End If

                    myWS.cells(18, 1).value = mySubname
                    myWS.cells(18, 2).value = rdr.Item(1)

                    ' Only the row named ' ИТОГО', with its leading space, is selected here. The
                    ' name column is blanked because row 18 already holds the subject and forestry
                    ' names written just above.
                    sSQL = "SELECT '' as НаименованиеУчЛесничества, " & _
                              "Данные_4ГЛР.РеквизитМатНомер, " & _
                              "Данные_4ГЛР.РеквизитМатДата, " & _
                              "Данные_4ГЛР.РеквизитКоНомер, " & _
                              "Данные_4ГЛР.РеквизитКоДата, " & _
                              "Данные_4ГЛР.Площадь, " & _
                              "Данные_4ГЛР.КолКвартал, " & _
                              "Данные_4ГЛР.КолВыдел, " & _
                              "Данные_4ГЛР.ПлощадьКроме " & _
                              " FROM Данные_4ГЛР " & _
                              " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "')" & _
                              " and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"

                    ' The total query goes to CFRXLOut with row 18 and column 3, and the detail
                    ' query below goes with row 19 and column 3. The detail rows therefore follow
                    ' the total row.
                    Call CFRXLOut(myWS, sSQL, 18, 3)

                    ' The detail rows keep the name, Площадь, КолКвартал and КолВыдел columns. The
                    ' four requisite columns and ПлощадьКроме are replaced by the literal 'x', and
                    ' the rows are ordered by name.
                    sSQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, " & _
                              "'x' as РеквизитМатНомер, " & _
                              "'x' as РеквизитМатДата, " & _
                              "'x' as РеквизитКоНомер, " & _
                              "'x' as РеквизитКоДата, " & _
                              "Данные_4ГЛР.Площадь, " & _
                              "Данные_4ГЛР.КолКвартал, " & _
                              "Данные_4ГЛР.КолВыдел, " & _
                              "'x' as ПлощадьКроме " & _
                              " FROM Данные_4ГЛР " & _
                              " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" & rdr.Item(0) & "')" & _
                              " and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                    Call CFRXLOut(myWS, sSQL, 19, 3)

                    ' Month and day are not zero-padded, so March 7 becomes "_3_7". The final
                    ' message rebuilds the same folder name from Now separately.
                    Dim myDate As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    ' The file name combines the subject code, the forestry code, and the period
                    ' text. Generating the same report again for the same period on the same day
                    ' overwrites the earlier file.
                    myDocName = IO.Directory.GetCurrentDirectory + "\Выходные_документы\" & myDate & "\4_ГЛР_" & mySub & "_" & rdr.Item(0) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' When the path is longer than 255 characters, the save is skipped but the
                    ' workbook is still closed below, and the loop moves on to the next forestry.
                    If Len(myDocName) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(myDocName) <> "" Then
                            ' An existing file is deleted first so that SaveAs does not stop on an
                            ' overwrite prompt.
                            Kill(myDocName)
                        End If
                        myWB.SaveAs(Filename:=myDocName)
                    End If

                    ' Passing False closes without saving again; the file was already written by
                    ' SaveAs.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing

                End While
                L_Выполнение_ПБ.Close()
            Else

                ' In the single-forestry branch, the template is opened once before any query
                ' runs.
                myWB = appEXL.Workbooks.Open(filename:=FNameXLS)
                myWS = appEXL.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                myWS.select()
                ' Both names come from the dictionaries, not from Данные_4ГЛР, so headers are
                ' filled even when the forestry has no data rows. They stay "" when the code pair
                ' is not found.
                sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                               " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
                               " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') AND ((Словарь_Лесничеств.КодЛесничества)='" & Replace(myLesn, "'", "''") & "'));"
                myData = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                rdr = myData.ExecuteReader
                While rdr.Read
                    mySubname = rdr.Item(0)
                    myLesnname = rdr.Item(1)
                    Exit While
                End While
                L_Выполнение_ПБ.Show()

                rdr.Close()
                myWS.cells(10, 9).value = mySubname
                myWS.cells(12, 9).value = myLesnname
                myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.text
                myWS.cells(18, 1).value = mySubname
                myWS.cells(18, 2).value = myLesnname
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по лесничеству " & vbCrLf & myLesnname

                sSQL = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"

                myData = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                rdr = myData.ExecuteReader

                myWS = appEXL.ActiveWorkbook.Sheets("4-ГЛР_лесничество")
                myWS.select()

                ' This count works the same as in the loop: it includes the ' ИТОГО' row, and it
                ' drives the same kolvo − 2 row insertion at row 19.
                sSQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, " & _
                       "Данные_4ГЛР.РеквизитМатНомер, " & _
                       "Данные_4ГЛР.РеквизитМатДата, " & _
                       "Данные_4ГЛР.РеквизитКоНомер, " & _
                       "Данные_4ГЛР.РеквизитКоДата, " & _
                       "Данные_4ГЛР.Площадь, " & _
                       "Данные_4ГЛР.КолКвартал, " & _
                       "Данные_4ГЛР.КолВыдел, " & _
                       "Данные_4ГЛР.ПлощадьКроме " & _
                       " FROM Данные_4ГЛР " & _
                       " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" + Replace(myLesn, "'", "''") + "')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                kolvo = 0
                myData2 = New System.Data.OleDb.OleDbCommand(sSQL, myConnection)
                myReader = myData2.ExecuteReader

                While myReader.Read
                    kolvo += 1
                End While
                myReader.Close()

                If kolvo > 2 Then
                    For i = 0 To kolvo - 3
                        myWS.cells(19, 1).EntireRow.Insert(CopyOrigin:=1)
                    Next
                End If

                sSQL = "SELECT '' as НаименованиеУчЛесничества, " & _
                          "Данные_4ГЛР.РеквизитМатНомер, " & _
                          "Данные_4ГЛР.РеквизитМатДата, " & _
                          "Данные_4ГЛР.РеквизитКоНомер, " & _
                          "Данные_4ГЛР.РеквизитКоДата, " & _
                          "Данные_4ГЛР.Площадь, " & _
                          "Данные_4ГЛР.КолКвартал, " & _
                          "Данные_4ГЛР.КолВыдел, " & _
                          "Данные_4ГЛР.ПлощадьКроме " & _
                          " FROM Данные_4ГЛР " & _
                          " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" + Replace(myLesn, "'", "''") + "')" & _
                          " and (Данные_4ГЛР.НаименованиеУчЛесничества=' ИТОГО'));"

                ' As in the loop, the total row goes to row 18 and the non-total rows follow from
                ' row 19, both starting at column 3.
                Call CFRXLOut(myWS, sSQL, 18, 3)

                sSQL = "SELECT Данные_4ГЛР.НаименованиеУчЛесничества, " & _
                          "'x' as РеквизитМатНомер, " & _
                          "'x' as РеквизитМатДата, " & _
                          "'x' as РеквизитКоНомер, " & _
                          "'x' as РеквизитКоДата, " & _
                          "Данные_4ГЛР.Площадь, " & _
                          "Данные_4ГЛР.КолКвартал, " & _
                          "Данные_4ГЛР.КолВыдел, " & _
                          "'x' as ПлощадьКроме " & _
                          " FROM Данные_4ГЛР " & _
                          " WHERE (((Данные_4ГЛР.КодСубъектаРФ)='" + Replace(mySub, "'", "''") + "') AND ((Данные_4ГЛР.КодЛесничества)='" + Replace(myLesn, "'", "''") + "')" & _
                           " and (Данные_4ГЛР.НаименованиеУчЛесничества<>' ИТОГО')) ORDER BY Данные_4ГЛР.НаименованиеУчЛесничества;"

                Call CFRXLOut(myWS, sSQL, 19, 3)


                Dim myDate As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                ' This branch saves without the 255-character length check used in the loop.
                Dim myDocName As String = IO.Directory.GetCurrentDirectory + "\Выходные_документы\" & myDate & "\4_ГЛР_" & mySub & "_" & myLesn & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                If Dir(myDocName) <> "" Then
                    Kill(myDocName)
                End If
                myWB.SaveAs(Filename:=myDocName)
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If
            ' Excel is quit only on the success path. KillEXCEL_V(True) is then called here and
            ' also in the Catch.
            appEXL.quit()
            appEXL = Nothing
            Call KillEXCEL_V(True)
            myConnection.Close()
            ' The folder shown to the user is rebuilt from Now, so it names the date when the
            ' message appears, which is not necessarily the folder the files were saved to.
            MsgBox("Файлы сохранены в папку " & IO.Directory.GetCurrentDirectory + "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))
        Catch ex As Exception
            myConnection.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            Call KillEXCEL_V(True)
        End Try

    End Sub

End Module
