' Builds the Form 14 forestry report as spreadsheet files, reading the database through OleDb and
' filling a template through late-bound Excel automation. L_Форма_14_лесн checks the template and
' inputs and looks up the subject name. It then either loops over every forestry code found for
' the subject (when myLesn is "*") or handles the one given code. Each pass opens a fresh copy of
' the template, fills sheet "Часть 1" from Данные_14ГЛР and sheet "Часть 2" from
' Данные_14ГЛР_Плюс, and saves the copy into a dated output folder. While the outer reader rdr
' stays positioned on the current forestry code, rdr2 runs that forestry's queries on the same
' connection.
Imports System.Data.OleDb
Imports System.IO

Partial Module L_Отчёты
  ''' <summary>
  ''' Both arguments must be non-empty. mySub is a subject code; myLesn is a forestry code, or "*"
  ''' to produce one file per forestry of that subject.
  ''' </summary>
  Public Sub L_Форма_14_лесн(ByVal mySub As String, ByVal myLesn As String)
    '//Форма 14 ГЛР
    Dim conn As OleDbConnection = New OleDbConnection
    ' The connection is opened before the Try, so a failure to open reaches the caller rather than
    ' the Catch below.
    conn.ConnectionString = String.Format(strConnBD, strBD)
    conn.Open()
    Try
      Dim cmd2 As OleDbCommand = New OleDbCommand
      Dim mySQL As String = ""
      Dim iFile_No_N As Integer = 14
      Dim L_rx As Integer
      Dim rdr2 As OleDbDataReader
      Dim Субъект As String = ""
      Dim Лесничество As String = ""
      Dim Пересчет As Integer
      Dim prov As Integer = 1

      Dim myPAlias As String = Directory.GetCurrentDirectory()

      Dim myTemplate As String = myPAlias & "\Шаблоны\" & mdlПараметры.Shablon_GLR_lesn

      ' Dir returns an empty string when the template is missing. The method then leaves before
      ' Excel is started, and it closes the connection by hand because the Try has no Finally.
      If Dir(myTemplate) = "" Then
        MsgBox("В текущей директории не найден файл шаблона " & _
               mdlПараметры.Shablon_GLR_lesn)
        conn.Close()
        Exit Sub
      End If

      L_program.L_СозданиеПапки()

      ' Or evaluates both sides here, but only their emptiness matters; the "*" value passes this
      ' check.
      If mySub = "" Or myLesn = "" Then
        MsgBox("Не указан субъект или лесничество " & _
               "для формирования отчёта!!!")
        conn.Close()
        Exit Sub
      End If
      ' Doubles single quotes so that a value such as O'X stays inside the quoted SQL literals as
      ' O''X. The escaped values are also the ones used later in the file names.
      mySub = Replace(mySub, "'", "''")
      myLesn = Replace(myLesn, "'", "''")
      ' Output subfolder name in the form year_month_day with no zero padding, so month 3 gives
      ' "_3_" rather than "_03_".
      Dim myPExcel As String = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
      ' A single Excel instance serves every workbook of this call and is quit once after all of
      ' them are saved.
      Dim myApplXL = CreateObject("Excel.Application")  ' открыл ексель
      mySQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ" & _
              " FROM Словарь_СубъектовРФ " & _
              " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & mySub & "');"
      cmd2 = New OleDbCommand(mySQL, conn)

      ' rdr is the module-level reader. Only the first matching row is taken; with no match,
      ' Субъект stays empty and the header cell is left blank.
      rdr = cmd2.ExecuteReader
      While rdr.Read
        Субъект = rdr(0)
        Exit While
      End While
      rdr.Close()

      '//цикл - перебор связанных лесничеств для субъекта
      If myLesn = "*" Then
        L_Выполнение_ПБ.Show()
        ' The UNION takes codes from both data tables and drops duplicates. A forestry that has
        ' rows in only one of the tables therefore still gets its own file.
        mySQL = "SELECT distinct Данные_14ГЛР.КодЛесничества" & _
            " FROM Данные_14ГЛР" & _
            " WHERE (((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & _
            "'))union SELECT distinct Данные_14ГЛР_Плюс.КодЛесничества" & _
              " FROM Данные_14ГЛР_Плюс" & _
              " WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & mySub & "'));"
        cmd2 = New OleDbCommand(mySQL, conn)

        rdr = cmd2.ExecuteReader

        While rdr.Read
          ' The template is reopened for every code, so each output starts from an unfilled copy.
          ' ActiveWorkbook below refers to this newly opened workbook.
          myWB = myApplXL.Workbooks.Open(filename:=myTemplate)

          ' Counts how many distinct names the data rows join to. A non-zero count means
          ' Данные_14ГЛР has rows for this code that also exist in the dictionary, and only then
          ' is the body of Часть 1 filled.
          mySQL = "SELECT DISTINCT Словарь_Лесничеств.НаименованиеЛесничества " & _
                  " FROM Данные_14ГЛР INNER JOIN Словарь_Лесничеств ON" & _
                  " (Данные_14ГЛР.КодЛесничества = " & _
                  "Словарь_Лесничеств.КодЛесничества) AND " & _
                  "(Данные_14ГЛР.КодСубъектаРФ = " & _
                  "Словарь_Лесничеств.КодСубъектаРФ) " & _
                  " WHERE (((Данные_14ГЛР.КодЛесничества)='" & _
                  rdr(0) & "') AND ((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & "'));"


          cmd2 = New OleDbCommand(mySQL, conn)
          rdr2 = cmd2.ExecuteReader
          Пересчет = 0
          While rdr2.Read
            Пересчет += 1
          End While
          rdr2.Close()


          ' The name is read from the dictionary alone so that the header gets it even when there
          ' are no data rows.
          mySQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества " & _
                  " FROM Словарь_Лесничеств  " & _
                  " WHERE (((Словарь_Лесничеств.КодЛесничества)='" & _
                  rdr(0) & "') AND ((Словарь_Лесничеств.КодСубъектаРФ)='" & mySub & "'));"


          cmd2 = New OleDbCommand(mySQL, conn)
          rdr2 = cmd2.ExecuteReader

          ' If several rows match, the last one read wins; with none the name is left empty.
          Лесничество = ""
          While rdr2.Read
            Лесничество = rdr2(0)
          End While
          rdr2.Close()

          '//вставка значений
          myWS = myApplXL.ActiveWorkbook.Sheets("Часть 1")
          myWS.select()
          ' Header cells: C11 holds the subject, C13 the forestry and C8 the period text taken
          ' from the main form's combo box.
          myWS.cells(11, 3).value = Субъект
          myWS.cells(13, 3).value = Лесничество
          myWS.cells(8, 3).value = frmMain.cmbox_ПериодОтчета.Text

          '////////////--------------------------- Находим одинаковые лесничества
          If Пересчет <> 0 Then
            ' The total area is written at F21 in bold, with the forestry name in A21 of the same
            ' row.
            mySQL = "SELECT  Sum(Данные_14ГЛР.Площадь) AS [Sum-Площадь] " & _
                    " FROM Данные_14ГЛР " & _
                    " WHERE (((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & _
                    "') AND ((Данные_14ГЛР.КодЛесничества)='" & rdr(0) & "'));"

            CFRXLOut(myWS, mySQL, 21, 6)
            myWS.cells(21, 6).font.bold = True
            myWS.cells(21, 1).value = Лесничество

            ' The LEFT JOIN yields one row for every entry of Сп_ОбъектЛС_14 in КодСорт order,
            ' with a null sum where the forestry has no data for that entry. The number of rows
            ' written from F22 therefore does not depend on the data.
            mySQL = "SELECT Запрос1.Площадь_1 " & _
              " FROM Сп_ОбъектЛС_14 LEFT JOIN " & _
              "( SELECT Sum(Данные_14ГЛР.Площадь) AS Площадь_1, " & _
              "Данные_14ГЛР.КодОбъектаЛС " & _
              " FROM Данные_14ГЛР  " & _
              " WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And " & _
              "((Данные_14ГЛР.КодЛесничества) = '{1}')) " & _
              " GROUP BY Данные_14ГЛР.КодОбъектаЛС ) as Запрос1 ON " & _
              "Сп_ОбъектЛС_14.КодОбъектаЛС = Запрос1.КодОбъектаЛС " & _
              " ORDER BY Сп_ОбъектЛС_14.КодСорт;"
            CFRXLOut(myWS, String.Format(mySQL, mySub, rdr(0)), 22, 6)

            ' The detail query runs twice: first only to count its rows, then again through
            ' CFRXLOut with the same text.
            mySQL = "SELECT Сп_ОбъектЛС_14.Наименование, " & _
              "Данные_14ГЛР.НаименованиеУчЛесничества, " & _
              "Данные_14ГЛР.Урочище, Данные_14ГЛР.Квартал, " & _
              "Данные_14ГЛР.Выделы, Данные_14ГЛР.Площадь " & _
              " FROM Сп_ОбъектЛС_14 INNER JOIN Данные_14ГЛР ON " & _
              "Сп_ОбъектЛС_14.КодОбъектаЛС = Данные_14ГЛР.КодОбъектаЛС " & _
              " WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And " & _
              "((Данные_14ГЛР.КодЛесничества) = '{1}')) " & _
              " ORDER BY Сп_ОбъектЛС_14.КодСорт, " & _
              "Данные_14ГЛР.НаименованиеУчЛесничества, " & _
              "Данные_14ГЛР.Урочище, Данные_14ГЛР.Квартал;"

            cmd2 = New OleDbCommand(String.Format(mySQL, mySub, rdr(0)), conn)
            rdr2 = cmd2.ExecuteReader
            L_rx = 0
            While rdr2.Read
              L_rx += 1
            End While
            rdr2.Close()

            ' Inserts L_rx-1 rows at row 32 so the single template row grows to fit the data. For
            ' example, 4 rows give 3 inserts and fill rows 32 to 35; 0 or 1 rows give none.
            If L_rx > 1 Then
              For i As Integer = 0 To L_rx - 2
                myWS.cells(32, 1).EntireRow.Insert(CopyOrigin:=1)
              Next
            End If
            CFRXLOut(myWS, String.Format(mySQL, mySub, rdr(0)), 32, 1)

            ' Leaves A8 selected on this sheet before the workbook is saved.
            myWS.cells(8, 1).select()

          End If
          ' The sheet reference is released before the next sheet is taken from the same workbook.
          myWS = Nothing

          '//вставка значений
          mySQL = "SELECT DISTINCT Словарь_Лесничеств.НаименованиеЛесничества " & _
                  " FROM Данные_14ГЛР_Плюс INNER JOIN Словарь_Лесничеств ON" & _
                  " (Данные_14ГЛР_Плюс.КодЛесничества =" & _
                  " Словарь_Лесничеств.КодЛесничества) AND " & _
                  "(Данные_14ГЛР_Плюс.КодСубъектаРФ = " & _
                  "Словарь_Лесничеств.КодСубъектаРФ) " & _
                  " WHERE (((Данные_14ГЛР_Плюс.КодЛесничества)='" & _
                  rdr(0) & "') AND ((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & _
                  mySub & "'));"

          ' Besides counting, this loop replaces Лесничество with the name from the join. With no
          ' rows, the name found for Часть 1 is kept.
          cmd2 = New OleDbCommand(mySQL, conn)
          rdr2 = cmd2.ExecuteReader

          Пересчет = 0
          While rdr2.Read
            Пересчет += 1
            Лесничество = rdr2(0)
          End While
          rdr2.Close()

          myWS = myApplXL.ActiveWorkbook.Sheets("Часть 2")
          myWS.select()
          myWS.cells(11, 3).value = Субъект
          myWS.cells(13, 3).value = Лесничество
          ' On this sheet the period goes to D8, not C8.
          myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text

          If Пересчет <> 0 Then
            mySQL = "SELECT Sum(Данные_14ГЛР_Плюс.Количество) AS [Sum-Количество]  " & _
                    " FROM Данные_14ГЛР_Плюс " & _
                    " WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') " & _
                    "AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'));"
            ' The total is written at H22 before rows are inserted at row 21, so the insertion
            ' pushes it down. For example, 3 detail rows give 2 inserts: the total moves to H24
            ' and the details fill rows 21 to 23.
            CFRXLOut(myWS, String.Format(mySQL, mySub, rdr(0)), 22, 8)
            myWS.cells(22, 8).font.bold = True


            ' IIf turns the two flag columns into да/нет text. The inner join to Сп_Порода leaves
            ' out rows whose КодПороды has no dictionary entry.
            mySQL = "SELECT Данные_14ГЛР_Плюс.НаименованиеУчЛесничества, " & _
                    "Данные_14ГЛР_Плюс.Урочище, Данные_14ГЛР_Плюс.Квартал, " & _
                    "Данные_14ГЛР_Плюс.Выделы, Сп_Порода.Наименование, " & _
                    "IIf([Аттестация]<>0,'да','нет') AS В1, " & _
                    "IIf([Семеношение]<>0,'да','нет') AS В2, " & _
                    "Данные_14ГЛР_Плюс.Количество" & _
                    " FROM Сп_Порода INNER JOIN Данные_14ГЛР_Плюс ON " & _
                    "Сп_Порода.КодПороды = Данные_14ГЛР_Плюс.КодПороды " & _
                    " WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') " & _
                    "AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'));"

            cmd2 = New OleDbCommand(String.Format(mySQL, mySub, rdr(0)), conn)
            rdr2 = cmd2.ExecuteReader
            L_rx = 0
            While rdr2.Read
              L_rx += 1
            End While
            rdr2.Close()

            If L_rx > 1 Then
              For i As Integer = 0 To L_rx - 2
                myWS.cells(21, 1).EntireRow.Insert(CopyOrigin:=1)
              Next
            End If
            CFRXLOut(myWS, String.Format(mySQL, mySub, rdr(0)), 21, 1)
            myWS.cells(8, 1).select()
          End If
          myWS = Nothing
          ' Selecting the first sheet makes the saved file open on Часть 1.
          myWB.sheets(1).select()
          ' The file name joins the subject code, the current forestry code read from the
          ' still-open outer reader and the period text.
          Dim fi As String = Directory.GetCurrentDirectory() & _
               "\Выходные_документы\" & myPExcel & "\14_ГЛР_" & _
               mySub & "_" & rdr(0) & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
          ' When the path is longer than 255 characters, only a message is shown. The workbook is
          ' still closed without saving, and the loop goes on to the next code.
          If Len(fi) > 255 Then
            MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
          Else
            ' Any existing file with that name is deleted first, so SaveAs never has to overwrite
            ' it.
            If Dir(fi) <> "" Then Kill(fi)
            myWB.SaveAs(Filename:=fi)
          End If
          ' Closing with False discards changes, so no save prompt appears even when the save was
          ' skipped.
          myWB.close(False)
          myWB = Nothing

        End While
        ' The outer reader can be closed only after every code has been processed, because rdr(0)
        ' is read throughout the loop body.
        rdr.Close()
        L_Выполнение_ПБ.Close()

      Else
        '//в случае если лесничество задано
        '\\вставляем данные в файл
        myWB = myApplXL.Workbooks.Open(filename:=myTemplate)
        '//Часть 1

        mySQL = "SELECT DISTINCT Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM Данные_14ГЛР INNER JOIN Словарь_Лесничеств ON" & _
                " (Данные_14ГЛР.КодЛесничества = " & _
                "Словарь_Лесничеств.КодЛесничества) AND " & _
                "(Данные_14ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                " WHERE (((Данные_14ГЛР.КодЛесничества)='" & _
                myLesn + "') AND ((Данные_14ГЛР.КодСубъектаРФ)='" & _
                mySub & "'));"
        ' This branch repeats the loop body for the single code myLesn, with the same queries,
        ' cells and row-insertion rules.
        cmd2 = New OleDbCommand(mySQL, conn)
        rdr2 = cmd2.ExecuteReader
        Пересчет = 0
        While rdr2.Read
          Пересчет += 1
        End While
        rdr2.Close()

        '////классическая часть
        myWS = myApplXL.ActiveWorkbook.Sheets("Часть 1")
        myWS.select()
        mySQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM Словарь_Лесничеств  " & _
                " WHERE (((Словарь_Лесничеств.КодЛесничества)='" & _
                 myLesn + "') AND ((Словарь_Лесничеств.КодСубъектаРФ)='" & mySub & "'));"
        cmd2 = New OleDbCommand(mySQL, conn)
        rdr2 = cmd2.ExecuteReader

        ' Лесничество is not reset first here. It starts empty, so it stays empty when the
        ' dictionary has no entry for this code.
        While rdr2.Read
          Лесничество = rdr2(0)
        End While
        rdr2.Close()

        myWS.cells(11, 3).value = Субъект
        myWS.cells(13, 3).value = Лесничество
        myWS.cells(8, 3).value = frmMain.cmbox_ПериодОтчета.Text


        '////////////--------------------------- Находим одинаковые лесничества
        If Пересчет <> 0 Then
          mySQL = "SELECT  Sum(Данные_14ГЛР.Площадь) AS [Sum-Площадь] " & _
                  " FROM Данные_14ГЛР " & _
                  " WHERE (((Данные_14ГЛР.КодСубъектаРФ)='" & mySub & _
                  "') AND ((Данные_14ГЛР.КодЛесничества)='" & _
                  myLesn + "'));"


          ' These are the same cells as in the loop branch, F21 bold for the total and A21 for the
          ' name, written in a different order.
          CFRXLOut(myWS, mySQL, 21, 6)
          myWS.cells(21, 1).value = Лесничество
          myWS.cells(21, 6).font.bold = True

          mySQL = "SELECT Запрос1.Площадь_1 " & _
              " FROM Сп_ОбъектЛС_14 LEFT JOIN " & _
              "( SELECT Sum(Данные_14ГЛР.Площадь) AS Площадь_1, " & _
              "Данные_14ГЛР.КодОбъектаЛС " & _
              " FROM Данные_14ГЛР  " & _
              " WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And " & _
              "((Данные_14ГЛР.КодЛесничества) = '{1}')) " & _
              " GROUP BY Данные_14ГЛР.КодОбъектаЛС ) as Запрос1 ON " & _
              "Сп_ОбъектЛС_14.КодОбъектаЛС = Запрос1.КодОбъектаЛС " & _
              " ORDER BY Сп_ОбъектЛС_14.КодСорт;"
          ' The object-type breakdown starts at F22, directly under the total, as in the loop
          ' branch.
          CFRXLOut(myWS, String.Format(mySQL, mySub, myLesn), 22, 6)

          mySQL = "SELECT Сп_ОбъектЛС_14.Наименование, " & _
            "Данные_14ГЛР.НаименованиеУчЛесничества, " & _
            "Данные_14ГЛР.Урочище, Данные_14ГЛР.Квартал, " & _
            "Данные_14ГЛР.Выделы, Данные_14ГЛР.Площадь " & _
            " FROM Сп_ОбъектЛС_14 INNER JOIN Данные_14ГЛР ON " & _
            "Сп_ОбъектЛС_14.КодОбъектаЛС = Данные_14ГЛР.КодОбъектаЛС " & _
            " WHERE(((Данные_14ГЛР.КодСубъектаРФ) = '{0}') And " & _
            "((Данные_14ГЛР.КодЛесничества) = '{1}')) " & _
            " ORDER BY Сп_ОбъектЛС_14.КодСорт, " & _
            "Данные_14ГЛР.НаименованиеУчЛесничества, " & _
            "Данные_14ГЛР.Урочище, Данные_14ГЛР.Квартал;"

          cmd2 = New OleDbCommand(String.Format(mySQL, mySub, myLesn), conn)
          rdr2 = cmd2.ExecuteReader
          L_rx = 0
          While rdr2.Read
            L_rx += 1
          End While
          rdr2.Close()


          If L_rx > 1 Then
            For i As Integer = 0 To L_rx - 2
              ' Rows are inserted at row 32, so the breakdown rows above it stay in place and the
              ' detail rows are filled from row 32 down.
              myWS.cells(32, 1).EntireRow.Insert(CopyOrigin:=1)
            Next
          End If
          CFRXLOut(myWS, String.Format(mySQL, mySub, myLesn), 32, 1)

          myWS.cells(8, 1).select()
        End If
        myWS = Nothing

        '//Часть 2
        mySQL = "SELECT DISTINCT Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM Данные_14ГЛР_Плюс INNER JOIN Словарь_Лесничеств ON" & _
                " (Данные_14ГЛР_Плюс.КодЛесничества =" & _
                " Словарь_Лесничеств.КодЛесничества) AND " & _
                "(Данные_14ГЛР_Плюс.КодСубъектаРФ = " & _
                "Словарь_Лесничеств.КодСубъектаРФ) " & _
                " WHERE (((Данные_14ГЛР_Плюс.КодЛесничества)='" & _
                myLesn + "') AND ((Данные_14ГЛР_Плюс.КодСубъектаРФ)='" & _
                mySub & "'));"

        ' Counts the joined rows for Часть 2 and takes the forestry name from the join when rows
        ' exist.
        cmd2 = New OleDbCommand(mySQL, conn)
        rdr2 = cmd2.ExecuteReader


        Пересчет = 0
        While rdr2.Read
          Пересчет += 1
          Лесничество = rdr2(0)
        End While
        rdr2.Close()

        myWS = myApplXL.ActiveWorkbook.Sheets("Часть 2")
        myWS.select()


        myWS.cells(11, 3).value = Субъект
        myWS.cells(13, 3).value = Лесничество
        myWS.cells(8, 4).value = frmMain.cmbox_ПериодОтчета.Text
        If Пересчет <> 0 Then

          mySQL = "SELECT Sum(Данные_14ГЛР_Плюс.Количество) AS [Sum-Количество]  " & _
                  " FROM Данные_14ГЛР_Плюс " & _
                  " WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') " & _
                  "AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'));"
          ' The total at H22 moves down with the rows inserted at row 21 below, just as in the
          ' loop branch.
          CFRXLOut(myWS, String.Format(mySQL, mySub, myLesn), 22, 8)
          myWS.cells(22, 8).font.bold = True

          mySQL = "SELECT Данные_14ГЛР_Плюс.НаименованиеУчЛесничества, " & _
            "Данные_14ГЛР_Плюс.Урочище, Данные_14ГЛР_Плюс.Квартал, " & _
            "Данные_14ГЛР_Плюс.Выделы, Сп_Порода.Наименование, " & _
            "IIf([Аттестация]<>0,'да','нет') AS В1, " & _
            "IIf([Семеношение]<>0,'да','нет') AS В2, " & _
            "Данные_14ГЛР_Плюс.Количество" & _
            " FROM Сп_Порода INNER JOIN Данные_14ГЛР_Плюс ON " & _
            "Сп_Порода.КодПороды = Данные_14ГЛР_Плюс.КодПороды " & _
            " WHERE (((Данные_14ГЛР_Плюс.КодСубъектаРФ)='{0}') " & _
            "AND ((Данные_14ГЛР_Плюс.КодЛесничества)='{1}'));"

          cmd2 = New OleDbCommand(String.Format(mySQL, mySub, myLesn), conn)
          rdr2 = cmd2.ExecuteReader
          L_rx = 0
          While rdr2.Read
            L_rx += 1
          End While
          rdr2.Close()

          If L_rx > 1 Then
            For i As Integer = 0 To L_rx - 2
              ' Inserts L_rx-1 rows at row 21 so the single template detail row grows to fit; for
              ' example, 5 rows give 4 inserts.
              myWS.cells(21, 1).EntireRow.Insert(CopyOrigin:=1)
            Next
          End If
          CFRXLOut(myWS, String.Format(mySQL, mySub, myLesn), 21, 1)

          myWS.cells(8, 1).select()
        End If
        myWS = Nothing


        myWB.sheets(1).select()
        ' Unlike the loop branch, the file name uses myLesn, which already has its quotes doubled.
        Dim fi As String = Directory.GetCurrentDirectory() & _
             "\Выходные_документы\" & myPExcel & "\14_ГЛР_" & _
             mySub & "_" & myLesn & "_" & frmMain.cmbox_ПериодОтчета.Text & ".xls"
        If Len(fi) > 255 Then
          MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
        Else
          If Dir(fi) <> "" Then Kill(fi)
          myWB.SaveAs(Filename:=fi)
        End If
        myWB.close(False)
        myWB = Nothing
        ' The progress form is closed here as well, although only the "*" branch shows it.
        L_Выполнение_ПБ.Close()
      End If

      ' Excel is quit once after all workbooks are closed, and then KillEXCEL_V is called with
      ' True.
      myApplXL.quit()
      myApplXL = Nothing
      KillEXCEL_V(True)
      ' On success the connection is closed only here, after the Excel work.
      conn.Close()

      ' The folder path is rebuilt from Now rather than taken from myPExcel.
      MsgBox("Файлы сохранены в папку " & Directory.GetCurrentDirectory() _
             & "\Выходные_документы\" & Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))


    Catch ex As Exception
      ' Any exception from a query, a file operation or Excel ends here. The connection is closed,
      ' the message is shown and the progress form is closed.
      conn.Close()
      MsgBox(ex.Message)
      L_Выполнение_ПБ.Close()
      '\\ Убиваем висящий процесс
      KillEXCEL_V(True)
    End Try

  End Sub

End Module
