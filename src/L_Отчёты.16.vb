' Builds form 17 Excel reports for forest districts. It opens a template workbook through
' late-bound Excel and writes the subject, district and period names into fixed cells. It then
' fills the sheet from two aggregate queries over Данные_17ГЛР and saves a copy into a dated
' output folder. When myLesn is "*", one workbook is produced for each district that has data for
' the subject; otherwise one workbook is produced for the given district. One OleDb connection and
' the shared rdr, myWB and myWS are reused throughout, and KillEXCEL_V runs both at the end and on
' any error.
Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты

    ''' <summary>
    ''' mySub is a subject code. myLesn is either a district code or "*" for every district of the
    ''' subject. If either is empty, the report stops with a message.
    ''' </summary>
    Sub L_Форма_17_лесн(mySub As String, myLesn As String)

        Dim strConn As New OleDbConnection
        ' strConnBD is used as a format string, and strBD fills its placeholder.
        strConn.ConnectionString = String.Format(strConnBD, strBD)
        ' The connection is opened before the Try, so a failure while opening is not handled by
        ' the Catch below.
        strConn.Open()

        Try
            Dim SQL As String = "" 'SQL-строка запроса 
            Dim Kod_forma As Integer = 17 'Номер формы
            Dim Str1 As Integer = 1

            Dim cmd As New OleDbCommand
            Dim mySub_Name As String = ""
            Dim myLesn_Name As String = ""

            Dim FullFileName As String

            ' The template is looked up under the process's current working directory, which is
            ' not necessarily the folder the program was started from.
            Dim DirectoryName As String = System.IO.Directory.GetCurrentDirectory()
            FullFileName = DirectoryName + "\Шаблоны\" + Shablon_GLR_lesn

            ' Dir returns an empty string when nothing matches, so a missing template ends the run
            ' before Excel is started and before any query is made.
            If Dir(FullFileName) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " + Shablon_GLR_lesn)
                strConn.Close()
                Exit Sub
            End If

            Call L_СозданиеПапки()

            ' This check comes after L_СозданиеПапки, so that call still runs when the arguments
            ' are missing.
            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                strConn.Close()
                Exit Sub
            End If

            ' Excel is late-bound through COM, so every member used on fExcel, myWB and myWS is
            ' resolved only at run time. A misspelled member fails only when that line is reached.
            Dim fExcel As Object = CreateObject("Excel.Application")

            Dim MyCount As Integer

            Dim myFileName As String
            ' "*" selects batch mode, which produces one workbook per district.
            If myLesn = "*" Then

                'Определение наименования СУБЪЕКТА РФ
                SQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                      " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                cmd = New OleDbCommand(SQL, strConn)
                ' The subject code is passed as a positional parameter; OleDb matches "?" markers
                ' by order, not by name.
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                ' Выводим данные
                Do While rdr.Read()
                    ' Only the first row is used. If the subject code is unknown, mySub_Name stays
                    ' empty and the name cell in each workbook is written blank.
                    mySub_Name = rdr.Item(0)
                    Exit Do
                Loop
                rdr.Close()

                L_Выполнение_ПБ.Show()

                'Вычисляется количество входящих лесничеств
                SQL = "SELECT DISTINCT " & _
                      "Данные_17ГЛР.КодЛесничества, " & _
                      "Словарь_Лесничеств.НаименованиеЛесничества " & _
                      " FROM Данные_17ГЛР INNER JOIN Словарь_Лесничеств ON" & _
                      " (Данные_17ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_17ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                      " WHERE (((Данные_17ГЛР.КодСубъектаРФ)=?));"

                MyCount = 0
                cmd = New OleDbCommand(SQL, strConn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                ' Выводим данные
                Do While rdr.Read()
                    MyCount = MyCount + 1
                Loop
                rdr.Close()

                ' The same district query is executed again. Its rows drive the loop below, one
                ' workbook per row, with column 0 as the district code and column 1 as its name.
                cmd = New OleDbCommand(SQL, strConn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader()
                ' Выводим данные
                Do While rdr.Read()

                    ' The template is reopened for every row, so each district starts from a fresh
                    ' copy rather than from the previous district's filled sheet.
                    fExcel.Workbooks.Open(filename:=FullFileName)
                    myWB = fExcel.ActiveWorkbook
                    myWS = fExcel.ActiveWorkbook.Sheets("17-ГЛР_лесничество")
                    myWS.select()
                    ' The sheet is unprotected for writing and protected again only after both
                    ' data blocks have been passed to CFRXLOut.
                    myWS.UNPROTECT()

                    Dim Kk1 As Integer = 0
                    'Прописываем наименование    НселПункта и лесничества
                    myWS.cells(9, 5).value = mySub_Name
                    myWS.cells(11, 5).value = rdr.Item(1)
                    'Прописываем наименование периода
                    myWS.cells(7, 5).value = frmMain.cmbox_ПериодОтчета.Text

                    ' myLesn is overwritten with the current row's district code, so from here on
                    ' it no longer holds "*". The queries below depend on this.
                    myLesn = rdr.Item(0)

                    ' The left join from Сп_ТипДороги_17 gives one row per road type other than
                    ' '00', ordered by type code. A type with no data for the district still
                    ' appears, with null sums. The district code is inlined with its quotes
                    ' doubled, so O'K becomes 'O''K'.
                    SQL = "SELECT " & _
                        "D17.LB1, " & _
                        "D17.LB2, " & _
                        "D17.LB3, " & _
                        "D17.LB4, " & _
                        "D17.ВЛВ, " & _
                        "D17.LX1, " & _
                        "D17.LX2, " & _
                        "D17.ВЛХ, " & _
                        "D17.ВЛОП, " & _
                        "D17.АОП, " & _
                        "D17.LBсего " & _
                        "FROM Сп_ТипДороги_17 LEFT JOIN (SELECT " &
                        "Sum(Данные_17ГЛР.[1ЛВ]) AS LB1, " & _
                        "Sum(Данные_17ГЛР.[2ЛВ]) AS LB2, " & _
                        "Sum(Данные_17ГЛР.[3ЛВ]) AS LB3, " & _
                        "Sum(Данные_17ГЛР.[4ЛВ]) AS LB4, " & _
                        "Sum(Данные_17ГЛР.ВсегоЛВ) AS ВЛВ, " & _
                        "Sum(Данные_17ГЛР.[1ЛХ]) AS LX1, " & _
                        "Sum(Данные_17ГЛР.[2ЛХ]) AS LX2, " & _
                        "Sum(Данные_17ГЛР.ВсегоЛХ) AS ВЛХ, " & _
                        "Sum(Данные_17ГЛР.ВсегоОП) AS ВЛОП, " & _
                        "Sum(Данные_17ГЛР.АрендаОП) AS АОП, " & _
                        "Sum(Данные_17ГЛР.Всего) AS LBсего, " & _
                        "Данные_17ГЛР.КодТипаДороги " & _
                        "FROM Данные_17ГЛР GROUP BY Данные_17ГЛР.КодТипаДороги, Данные_17ГЛР.КодЛесничества " & _
                        "HAVING (((Данные_17ГЛР.КодЛесничества)='" + Replace(myLesn, "'", "''") + "'))) as D17 ON Сп_ТипДороги_17.КодТипаДороги = D17.КодТипаДороги where ((Сп_ТипДороги_17.КодТипаДороги)<>'00') " & _
                        "ORDER BY Сп_ТипДороги_17.КодТипаДороги;"
                    ' The per-type result set is handed to CFRXLOut with the arguments 17, 2; the
                    ' '00' result set below gets 25, 2.
                    CFRXLOut(myWS, SQL, 17, 2)

                    ' Rows of road type '00' are summed on their own here. This is the type
                    ' excluded from the join above. The HAVING clause limits the grouping by type
                    ' and district to the current district.
                    SQL = "SELECT " & _
                             "Sum([1ЛВ]) AS LB1, " & _
                             "Sum([2ЛВ]) AS LB2, " & _
                             "Sum([3ЛВ]) AS LB3, " & _
                             "Sum([4ЛВ]) AS LB4, " & _
                             "Sum([ВсегоЛВ]) AS ВЛВ, " & _
                             "Sum([1ЛХ]) AS LX1, " & _
                             "Sum([2ЛХ]) AS LX2, " & _
                             "Sum([ВсегоЛХ]) AS ВЛХ, " & _
                             "Sum([ВсегоОП]) AS ВЛОП, " & _
                             "Sum([АрендаОП]) AS АОП, " & _
                             "Sum([Всего]) AS LBсего " & _
                    "From Данные_17ГЛР " & _
                    "Group By " & _
                              "Данные_17ГЛР.КодТипаДороги, Данные_17ГЛР.КодЛесничества " & _
                    "HAVING(((Данные_17ГЛР.КодТипаДороги)='00') AND ((Данные_17ГЛР.КодЛесничества) = '" + Replace(myLesn, "'", "''") + "')); "
                    CFRXLOut(myWS, SQL, 25, 2)
                    myWS.PROTECT()

                    ' Date parts are not zero-padded, so month 3 and day 5 produce the suffix _3_5
                    ' rather than _03_05.
                    Dim myDate As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now())
                    ' The district name from the loop row is cut to 30 characters by Left before
                    ' Кавычки is applied. The period text from the main form's combo box is
                    ' appended unchanged.
                    myFileName = System.IO.Directory.GetCurrentDirectory() + "\Выходные_документы\" + myDate + "\17-ГЛР_" & Кавычки(Left(rdr.Item(1), 30)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' A path over 255 characters is not saved. The workbook is still closed
                    ' without saving, and the loop moves on to the next district.
                    If Len(myFileName) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")

                    Else
                        'Если файл существует-удаляем его
                        If Dir(myFileName) <> "" Then
                            Kill(myFileName)
                        End If
                        myWB.SaveAs(Filename:=myFileName)
                    End If
                    ' close(False) discards pending changes; the filled copy, if saved, is already
                    ' on disk.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing

                Loop

                ' The progress form is closed only after the last district row has been processed.
                L_Выполнение_ПБ.Close()

            Else

                ' In single-district mode the workbook is opened once, and both names come from
                ' joining the two dictionaries.
                fExcel.Workbooks.Open(filename:=FullFileName)
                myWB = fExcel.ActiveWorkbook
                myWS = fExcel.ActiveWorkbook.Sheets("17-ГЛР_лесничество")
                myWS.UNPROTECT()

                'Определение наименования лесничества и населенного пункта
                SQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                      " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
                      " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                cmd = New OleDbCommand(SQL, strConn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                ' The two parameters must stay in this order to match the two "?" markers. A
                ' district code that does not belong to the subject yields no row and leaves both
                ' names empty.
                cmd.Parameters.AddWithValue("@КодЛесничества", myLesn)
                rdr = cmd.ExecuteReader()
                ' Выводим данные
                Do While rdr.Read()
                    mySub_Name = rdr.Item(0)
                    myLesn_Name = rdr.Item(1)
                    Exit Do
                Loop
                L_Выполнение_ПБ.Show()
                rdr.Close()

                'Прописываем наименование    НселПункта и лесничества
                myWS.cells(9, 5).value = mySub_Name
                myWS.cells(11, 5).value = myLesn_Name
                'Прописываем наименование периода
                myWS.cells(7, 5).value = frmMain.cmbox_ПериодОтчета.Text

                ' The progress label shows the district name found above, or an empty line if none
                ' was found.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по " & vbNewLine & myLesn_Name

                'Прописываем дату отчёта
                SQL = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"
                cmd = New OleDbCommand(SQL, strConn)
                rdr = cmd.ExecuteReader()
                rdr.Close()

                myWS = fExcel.ActiveWorkbook.Sheets("17-ГЛР_лесничество")
                myWS.select()

                ' These are the same two queries as in the batch branch, here with the district
                ' code the caller passed in.
                SQL = "SELECT " & _
                        "D17.LB1, " & _
                        "D17.LB2, " & _
                        "D17.LB3, " & _
                        "D17.LB4, " & _
                        "D17.ВЛВ, " & _
                        "D17.LX1, " & _
                        "D17.LX2, " & _
                        "D17.ВЛХ, " & _
                        "D17.ВЛОП, " & _
                        "D17.АОП, " & _
                        "D17.LBсего " & _
                        "FROM Сп_ТипДороги_17 LEFT JOIN (SELECT " &
                        "Sum(Данные_17ГЛР.[1ЛВ]) AS LB1, " & _
                        "Sum(Данные_17ГЛР.[2ЛВ]) AS LB2, " & _
                        "Sum(Данные_17ГЛР.[3ЛВ]) AS LB3, " & _
                        "Sum(Данные_17ГЛР.[4ЛВ]) AS LB4, " & _
                        "Sum(Данные_17ГЛР.ВсегоЛВ) AS ВЛВ, " & _
                        "Sum(Данные_17ГЛР.[1ЛХ]) AS LX1, " & _
                        "Sum(Данные_17ГЛР.[2ЛХ]) AS LX2, " & _
                        "Sum(Данные_17ГЛР.ВсегоЛХ) AS ВЛХ, " & _
                        "Sum(Данные_17ГЛР.ВсегоОП) AS ВЛОП, " & _
                        "Sum(Данные_17ГЛР.АрендаОП) AS АОП, " & _
                        "Sum(Данные_17ГЛР.Всего) AS LBсего, " & _
                        "Данные_17ГЛР.КодТипаДороги " & _
                        "FROM Данные_17ГЛР GROUP BY Данные_17ГЛР.КодТипаДороги, Данные_17ГЛР.КодЛесничества " & _
                        "HAVING (((Данные_17ГЛР.КодЛесничества)='" + Replace(myLesn, "'", "''") + "'))) as D17 ON Сп_ТипДороги_17.КодТипаДороги = D17.КодТипаДороги where ((Сп_ТипДороги_17.КодТипаДороги)<>'00') " & _
                        "ORDER BY Сп_ТипДороги_17.КодТипаДороги;"
                CFRXLOut(myWS, SQL, 17, 2)


                SQL = "SELECT " & _
                             "Sum([1ЛВ]) AS LB1, " & _
                             "Sum([2ЛВ]) AS LB2, " & _
                             "Sum([3ЛВ]) AS LB3, " & _
                             "Sum([4ЛВ]) AS LB4, " & _
                             "Sum([ВсегоЛВ]) AS ВЛВ, " & _
                             "Sum([1ЛХ]) AS LX1, " & _
                             "Sum([2ЛХ]) AS LX2, " & _
                             "Sum([ВсегоЛХ]) AS ВЛХ, " & _
                             "Sum([ВсегоОП]) AS ВЛОП, " & _
                             "Sum([АрендаОП]) AS АОП, " & _
                             "Sum([Всего]) AS LBсего " & _
                    "From Данные_17ГЛР " & _
                    "Group By " & _
                              "Данные_17ГЛР.КодТипаДороги, Данные_17ГЛР.КодЛесничества " & _
                    "HAVING(((Данные_17ГЛР.КодТипаДороги)='00') AND ((Данные_17ГЛР.КодЛесничества) = '" + Replace(myLesn, "'", "''") + "')); "
                CFRXLOut(myWS, SQL, 25, 2)

                myWS.PROTECT()

                Dim myDate As String = Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now())

                ' The file name uses the dictionary name from the join; the rest follows the same
                ' pattern as in batch mode.
                myFileName = System.IO.Directory.GetCurrentDirectory() + "\Выходные_документы\" + myDate + "\17-ГЛР_" & Кавычки(Left(myLesn_Name, 30)) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"

                'Если файл существует-удаляем его
                If Dir(myFileName) <> "" Then
                    Kill(myFileName)
                End If
                myWB.SaveAs(Filename:=myFileName)
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If

            ' On the success path Excel is quit once, after whichever branch ran, and the
            ' reference is dropped before KillEXCEL_V is called.
            fExcel.quit()
            fExcel = Nothing

            Call KillEXCEL_V(True)

            strConn.Close()
            ' The message names the dated folder only, rebuilt here from the current date, and not
            ' the individual files.
            MsgBox("Файлы сохранены в папку " + System.IO.Directory.GetCurrentDirectory() + "\Выходные_документы\" & Year(Now()) & "_" & Month(Now()) & "_" & DateAndTime.Day(Now()))
        Catch ex As Exception
            ' Errors from the queries, Excel calls or file operations all land here. The
            ' connection and progress form are closed, the error text is shown, and KillEXCEL_V is
            ' called.
            strConn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            Call KillEXCEL_V(True)
        End Try
    End Sub


End Module
