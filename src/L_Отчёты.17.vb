' Builds Excel copies of the form 17 report for one subject code from the Данные_17ГЛР table, read
' over an OleDb connection. Each procedure checks the template and the code, opens the template in
' a late-bound Excel instance, looks up the subject name and fills the header cells. It then
' passes aggregate queries to CFRXLOut, protects the sheet, saves the workbook into a dated output
' folder and quits Excel. L_Форма_17_Свод_итог also fills the Всего column and a separate total
' row for road type '00', while L_Форма_17_Свод leaves both out. Both share the module-level myWB,
' myWS and rdr and the progress form L_Выполнение_ПБ.
Partial Module L_Отчёты
    ''' <summary>
    ''' mySub is the subject code, compared as text with КодСубъектаРФ in the name lookup and in
    ''' both aggregate queries.
    ''' </summary>
    Sub L_Форма_17_Свод_итог(ByVal mySub As String)
        Dim conn As New OleDb.OleDbConnection
        ' strConnBD is a format string whose placeholder receives strBD. The connection opens
        ' before the Try, so a failure here reaches the caller rather than the Catch below.
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try
            Dim mySQL = ""
            Dim sName As Integer = 16
            Dim mySTR As Integer = 1

            Dim myShablon As String
            Dim myName As New OleDb.OleDbCommand
            Dim myNSub = ""
            Dim myNmes = ""

            Dim mypath As String = System.IO.Directory.GetCurrentDirectory()
            ' The template is looked up under the current working directory, so the result depends
            ' on where the program was started.
            myShablon = mypath & "\Шаблоны\17-ГЛР_шаблон_суб_итог.xls"
            ' Dir returns an empty string when no file matches. The procedure then leaves before
            ' Excel is started, so only the connection needs closing.
            If Dir(myShablon) = "" Then
                MsgBox("В текущей директории не найден файл шаблона 17-ГЛР_шаблон_суб_итог.xls")
                conn.Close()
                Exit Sub
            End If
            L_СозданиеПапки()

            ' An empty code is rejected only after L_СозданиеПапки has already run.
            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            ' Excel is bound late through CreateObject, so calls on myapp, myWB and myWS are
            ' resolved at run time.
            Dim myapp = CreateObject("Excel.Application")
            myWB = myapp.Workbooks.Open(filename:=myShablon)
            myWS = myapp.ActiveWorkbook.Sheets("17-ГЛР_суб")

            'открываем отчёты
            mySQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            ' The name lookup uses a parameter and the loop takes only the first row. If the code
            ' is unknown, myNSub stays empty, so cell (9,5) stays blank and the file name has no
            ' subject part.
            myName = New OleDb.OleDbCommand(mySQL, conn)
            myName.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = myName.ExecuteReader
            Do While (rdr.Read = True)
                myNSub = rdr.Item(0)
                Exit Do
            Loop
            rdr.Close()
            L_Выполнение_ПБ.Show()

            myWS.select()
            ' The sheet is unprotected before any cell is written and protected again after the
            ' last query, so the saved copy is protected.
            myWS.UNPROTECT()

            myWS.cells(9, 5).value = myNSub
            ' The period text from the main form's combo box is also used in the file name.
            myWS.cells(7, 5).value = frmMain.cmbox_ПериодОтчета.Text

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & myNSub

            Dim Cln As Integer = 0

            'ИТОГОВАЯ строка
            mySQL = "SELECT D17.[Sum-1ЛВ], D17.[Sum-2ЛВ], D17.[Sum-3ЛВ], D17.[Sum-4ЛВ], D17.[Sum-ВсегоЛВ], D17.[Sum-1ЛХ], D17.[Sum-2ЛХ], D17.[Sum-ВсегоЛХ], D17.[Sum-ВсегоОП], D17.[Sum-АрендаОП], D17.[Sum-Всего] FROM (SELECT IIf(IsNull(Sum([Данные_17ГЛР].[1ЛВ])),0,Round(Sum([Данные_17ГЛР].[1ЛВ])/1000,4)) AS [Sum-1ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛВ])),0,Round(Sum([Данные_17ГЛР].[2ЛВ])/1000,4)) AS [Sum-2ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[3ЛВ])),0,Round(Sum([Данные_17ГЛР].[3ЛВ])/1000,4)) AS [Sum-3ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[4ЛВ])),0,Round(Sum([Данные_17ГЛР].[4ЛВ])/1000,4)) AS [Sum-4ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛВ])),0,Round(Sum([Данные_17ГЛР].[ВсегоЛВ])/1000,4)) AS [Sum-ВсегоЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[1ЛХ])),0,Round(Sum([Данные_17ГЛР].[1ЛХ])/1000,4)) AS [Sum-1ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛХ])),0,Round(Sum([Данные_17ГЛР].[2ЛХ])/1000,4)) AS [Sum-2ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛХ])),0,Round(Sum([Данные_17ГЛР].[ВсегоЛХ])/1000,4)) AS [Sum-ВсегоЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоОП])),0,Round(Sum([Данные_17ГЛР].[ВсегоОП])/1000,4)) AS [Sum-ВсегоОП], IIf(IsNull(Sum([Данные_17ГЛР].[АрендаОП])),0,Round(Sum([Данные_17ГЛР].[АрендаОП])/1000,4)) AS [Sum-АрендаОП], IIf(IsNull(Sum([Данные_17ГЛР].[Всего])),0,Round(Sum([Данные_17ГЛР].[Всего])/1000,4)) AS [Sum-Всего], Данные_17ГЛР.КодТипаДороги FROM Данные_17ГЛР WHERE ((Данные_17ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') GROUP BY Данные_17ГЛР.КодТипаДороги)  AS D17 RIGHT JOIN Сп_ТипДороги_17 ON D17.КодТипаДороги = Сп_ТипДороги_17.КодТипаДороги WHERE (((Сп_ТипДороги_17.КодТипаДороги)<>'00')) ORDER BY Сп_ТипДороги_17.КодТипаДороги; "
            ' Each column is one road type's sum divided by 1000 and rounded to four places. For
            ' example, 12345.67 gives 12.3457, and a group whose sum is null gives 0. The RIGHT
            ' JOIN keeps every road type except '00', ordered by code, so a type with no data for
            ' this subject still gets a row, with empty fields. The code is inlined with quotes
            ' doubled, so O'X becomes O''X. CFRXLOut receives the sheet and position 16, 2.
            Call CFRXLOut(myWS, mySQL, 16, 2)


            'ИТОГО итоговая строка

            mySQL = "SELECT IIf(IsNull(Sum([Данные_17ГЛР].[1ЛВ])),0,round(Sum([Данные_17ГЛР].[1ЛВ])/1000,4)) AS [Sum-1ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛВ])),0,round(Sum([Данные_17ГЛР].[2ЛВ])/1000,4)) AS [Sum-2ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[3ЛВ])),0,round(Sum([Данные_17ГЛР].[3ЛВ])/1000,4)) AS [Sum-3ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[4ЛВ])),0,round(Sum([Данные_17ГЛР].[4ЛВ])/1000,4)) AS [Sum-4ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛВ])),0,round(Sum([Данные_17ГЛР].[ВсегоЛВ])/1000,4)) AS [Sum-ВсегоЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[1ЛХ])),0,round(Sum([Данные_17ГЛР].[1ЛХ])/1000,4)) AS [Sum-1ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛХ])),0,round(Sum([Данные_17ГЛР].[2ЛХ])/1000,4)) AS [Sum-2ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛХ])),0,round(Sum([Данные_17ГЛР].[ВсегоЛХ])/1000,4)) AS [Sum-ВсегоЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоОП])),0,round(Sum([Данные_17ГЛР].[ВсегоОП])/1000,4)) AS [Sum-ВсегоОП], IIf(IsNull(Sum([Данные_17ГЛР].[АрендаОП])),0,round(Sum([Данные_17ГЛР].[АрендаОП])/1000,4)) AS [Sum-АрендаОП], IIf(IsNull(Sum([Данные_17ГЛР].[Всего])),0,round(Sum([Данные_17ГЛР].[Всего])/1000,4)) AS [Sum-Всего] FROM Сп_ТипДороги_17 LEFT JOIN Данные_17ГЛР ON Сп_ТипДороги_17.КодТипаДороги = Данные_17ГЛР.КодТипаДороги where ((Данные_17ГЛР.КодТипаДороги)='00') AND ((Данные_17ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "')  GROUP BY Сп_ТипДороги_17.КодТипаДороги; "
            ' The WHERE tests on Данные_17ГЛР columns drop the unmatched rows the LEFT JOIN would
            ' add. The query therefore yields one row for road type '00' when the subject has such
            ' data, and no row otherwise. That row goes to position 24, 2.
            Call CFRXLOut(myWS, mySQL, 24, 2)


            myWS.PROTECT()

            ' The folder name joins year, month and day with underscores and no zero padding, so
            ' single-digit months and days take one character.
            Dim gDir As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            Dim myRLNKVPath As String = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & gDir & "\17-ГЛР_00_" & Left(Кавычки(myNSub), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & "_итого.xls"
            ' A path over 255 characters is not saved and only a message is shown. The workbook is
            ' still closed and Excel quit below.
            If Len(myRLNKVPath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                ' An existing report with the same name is deleted first, so SaveAs does not stop
                ' to ask about overwriting.
                If Dir(myRLNKVPath) <> "" Then
                    Kill(myRLNKVPath)
                End If
                myWB.SaveAs(Filename:=myRLNKVPath)
            End If

            ' Closing with False discards unsaved changes; when the save succeeded, they are
            ' already in the saved copy.
            myWB.close(False)

            myWS = Nothing
            myWB = Nothing

            myapp.quit()
            myapp = Nothing
            KillEXCEL_V(True)

            conn.Close()
            L_Выполнение_ПБ.Close()
        Catch ex As Exception
            ' On any error inside the Try, the connection and progress form are closed before the
            ' message is shown.
            conn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as L_Форма_17_Свод_итог, but the template name comes from
    ''' Shablon_GLR_sub and only the road-type rows are filled. The file name marks the copy for
    ''' signature and has no total suffix.
    ''' </summary>
    Sub L_Форма_17_Свод(ByVal mySub As String)

        Dim conn As New OleDb.OleDbConnection
        conn.ConnectionString = String.Format(strConnBD, strBD)
        conn.Open()

        Try
            Dim mySQL = ""
            Dim sName As Integer = 16
            Dim mySTR As Integer = 1

            Dim myShablon As String
            Dim myName As New OleDb.OleDbCommand
            Dim myNSub = ""
            Dim myNmes = ""

            Dim mypath As String = System.IO.Directory.GetCurrentDirectory()
            myShablon = mypath & "\Шаблоны\" & Shablon_GLR_sub
            If Dir(myShablon) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_sub)
                conn.Close()
                Exit Sub
            End If
            L_СозданиеПапки()

            If mySub = "" Then
                MsgBox("Не указан субъект  для формирования отчёта!!!")
                conn.Close()
                Exit Sub
            End If

            Dim myapp = CreateObject("Excel.Application")
            myWB = myapp.Workbooks.Open(filename:=myShablon)
            myWS = myapp.ActiveWorkbook.Sheets("17-ГЛР_суб")

            'открываем отчёты

            mySQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ  WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
            myName = New OleDb.OleDbCommand(mySQL, conn)
            myName.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
            rdr = myName.ExecuteReader
            Do While (rdr.Read = True)
                myNSub = rdr.Item(0)
                Exit Do
            Loop
            rdr.Close()
            L_Выполнение_ПБ.Show()

            myWS.select()
            myWS.UNPROTECT()

            myWS.cells(9, 5).value = myNSub
            myWS.cells(7, 5).value = frmMain.cmbox_ПериодОтчета.Text

            L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по субъекту " & vbCrLf & myNSub

            Dim Cln As Integer = 0

            'основные итоговые строки
            mySQL = "SELECT D17.[Sum-1ЛВ], D17.[Sum-2ЛВ], D17.[Sum-3ЛВ], D17.[Sum-4ЛВ], D17.[Sum-ВсегоЛВ], D17.[Sum-1ЛХ], D17.[Sum-2ЛХ], D17.[Sum-ВсегоЛХ], D17.[Sum-ВсегоОП], D17.[Sum-АрендаОП] FROM (SELECT IIf(IsNull(Sum([Данные_17ГЛР].[1ЛВ])),0,Round(Sum([Данные_17ГЛР].[1ЛВ])/1000,4)) AS [Sum-1ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛВ])),0,Round(Sum([Данные_17ГЛР].[2ЛВ])/1000,4)) AS [Sum-2ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[3ЛВ])),0,Round(Sum([Данные_17ГЛР].[3ЛВ])/1000,4)) AS [Sum-3ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[4ЛВ])),0,Round(Sum([Данные_17ГЛР].[4ЛВ])/1000,4)) AS [Sum-4ЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛВ])),0,Round(Sum([Данные_17ГЛР].[ВсегоЛВ])/1000,4)) AS [Sum-ВсегоЛВ], IIf(IsNull(Sum([Данные_17ГЛР].[1ЛХ])),0,Round(Sum([Данные_17ГЛР].[1ЛХ])/1000,4)) AS [Sum-1ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[2ЛХ])),0,Round(Sum([Данные_17ГЛР].[2ЛХ])/1000,4)) AS [Sum-2ЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоЛХ])),0,Round(Sum([Данные_17ГЛР].[ВсегоЛХ])/1000,4)) AS [Sum-ВсегоЛХ], IIf(IsNull(Sum([Данные_17ГЛР].[ВсегоОП])),0,Round(Sum([Данные_17ГЛР].[ВсегоОП])/1000,4)) AS [Sum-ВсегоОП], IIf(IsNull(Sum([Данные_17ГЛР].[АрендаОП])),0,Round(Sum([Данные_17ГЛР].[АрендаОП])/1000,4)) AS [Sum-АрендаОП], Данные_17ГЛР.КодТипаДороги FROM Данные_17ГЛР WHERE ((Данные_17ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "') GROUP BY Данные_17ГЛР.КодТипаДороги)  AS D17 RIGHT JOIN Сп_ТипДороги_17 ON D17.КодТипаДороги = Сп_ТипДороги_17.КодТипаДороги WHERE (((Сп_ТипДороги_17.КодТипаДороги)<>'00')) ORDER BY Сп_ТипДороги_17.КодТипаДороги; "
            ' This query has ten columns, leaving out Всего, and no '00' total row follows, so
            ' nothing is written at position 24.
            Call CFRXLOut(myWS, mySQL, 16, 2)


            myWS.PROTECT()

            Dim gDir As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
            ' This name differs from the one the total variant uses, so both reports for one
            ' subject and period can sit in the same dated folder.
            Dim myRLNKVPath As String = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & gDir & "\17-ГЛР_00_на подпись_" & Left(Кавычки(myNSub), 30) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
            If Len(myRLNKVPath) > 255 Then
                MsgBox("Очень длинный путь установки программы!!! Отчёт на может быть сохранён!!!")
            Else
                If Dir(myRLNKVPath) <> "" Then
                    Kill(myRLNKVPath)
                End If
                myWB.SaveAs(Filename:=myRLNKVPath)
            End If

            myWB.close(False)

            myWS = Nothing
            myWB = Nothing

            myapp.quit()
            myapp = Nothing
            KillEXCEL_V(True)

            conn.Close()
            L_Выполнение_ПБ.Close()
        Catch ex As Exception
            conn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try

    End Sub

End Module
