Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks every unit in Данные_1ГЛР in two passes and writes one line to fileErrors for each
    ''' mismatch found. The first pass compares two sums per column. The second checks that the
    ''' КодЦН 43 sum is not less than the sums of two other codes. All lines go under a single
    ''' timestamp and under a heading with the unit's name.
    ''' </summary>
    Private Sub n_Контроль_1_лесн()
        ' Each key is a column name of Данные_1ГЛР that is put into the query's {0}. Each value is
        ' the caption printed in the message. The 20 entries give 20 queries in the first pass.
        Dim d50 As New Dictionary(Of String, String) From {
            {"ЛЗПокрытые", "Покрытые, всего, тыс.га"},
            {"ЛЗПокрытыеЛесКультуры", "в т.ч. лесные культуры, тыс.га"},
            {"ЛЗННесомкнувшиеся", "несомкнувшиеся лесные культуры, тыс.га"},
            {"ЛЗНПитомники", "питомники и лесные плантации, тыс.га"},
            {"ЛЗНРедины", "естественные редины, тыс.га"},
            {"ЛЗВГари", "гари, тыс.га"},
            {"ЛЗВПогибшие", "погибшие лесные насаждения, тыс.га"},
            {"ЛЗВВырубки", "вырубки, тыс.га"},
            {"ЛЗВПрогалины", "прогалины, пустыри, тыс.га"},
            {"НЗПашни", "пашни, тыс.га"},
            {"НЗСенокосы", "сенокосы, тыс.га"},
            {"НЗПастбища", "пастбища, тыс.га"},
            {"НЗВоды", "воды, тыс.га"},
            {"НЗСады", "сады, тутовники, ягодники, тыс.га"},
            {"НЗДороги", "дороги, просеки, тыс.га"},
            {"НЗУсадьбы", "усадьбы, объекты переработки, тыс.га"},
            {"НЗБолота", "болота, тыс.га"},
            {"НЗПески", "пески, тыс.га"},
            {"НЗЛедники", "ледники, тыс.га"},
            {"НЗПрочие", "прочие земли, тыс.га"}
        }


        ' Only these two columns take part in the second pass. Their captions already carry "га",
        ' so they are printed as they stand.
        Dim d55 As New Dictionary(Of String, String) From {
            {"ОбщаяПлощадьЛесов", "Общая площадь лесов, га"},
            {"ЛЗПокрытые", "Покрытые, всего, га"}
        }


        Dim mySQL As String
        Dim mySheet As String
        Dim mySQLLes As String
        Dim myCmd2DB As OleDb.OleDbCommand
        Dim myTxtDB As OleDb.OleDbDataReader
        Dim myStr As String

        ' The connection string is strConnBD with strBD put into its {0}. Using closes the
        ' connection when the method ends, including when a query throws part way through.
        Using conn2DB As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            conn2DB.Open()
            ' mySheet starts empty so that the first unit reported gets a heading. A unit whose
            ' name is itself an empty string matches this start value and is logged with no
            ' heading.
            mySheet = ""
            codeSub = ""

            ' The rows are grouped by unit name, joined on both the unit code and the region code.
            ' Column 1 is the sum of the {0} column over КодЦН 50 to 54, and column 2 is its sum
            ' for КодЦН 23. Only units where the two sums differ come back. Units that share a
            ' name are summed together.
            mySQLLes = "SELECT  Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}])) AS 50, " &
                "Sum(IIf([КодЦН]='23',[{0}],0)) AS 23 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств  as Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ)  " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='23',{0},0))-Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}],0)))<>0));"

            ' {1} takes column 1 (the 50–54 sum) and {2} takes column 2 (the 23 sum). For example,
            ' with caption "гари, тыс.га", a 23 sum of 12 and a 50–54 sum of 10, the text reads "В
            ' графе 'гари, тыс.га' строка 15 (12 га) НЕ РАВНА сумме строк 16-20 (10 га)."
            myStr = "В графе '{0}' строка 15 ({2} га) НЕ РАВНА сумме строк 16-20 ({1} га)."

            myCmd2DB = New OleDb.OleDbCommand

            ' Every notepad process whose window title shows the log file's name is ended before
            ' the log is written again.
            If System.IO.File.Exists(fileErrors) Then
                Dim processes As Process() = Process.GetProcessesByName("notepad")
                For Each p As Process In processes
                    ' Kill stops the editor at once, with no save prompt, so any unsaved text in
                    ' that window is lost.
                    If p.MainWindowTitle.Contains(System.IO.Path.GetFileNameWithoutExtension(fileErrors)) Then p.Kill()
                Next
            End If

            ' This is the only write whose last argument is False; every later write passes True.
            ' "-".PadLeft(30) gives 29 spaces followed by one dash.
            WriterTXT(fileErrors, "-".PadLeft(30), False)
            ' isDirty stays False until the first mismatch. The timestamp is therefore written
            ' once, and only when something is reported.
            isDirty = False

            For Each x50 As KeyValuePair(Of String, String) In d50
                ' The column name goes into every {0} of the template. A key that is not a column
                ' of Данные_1ГЛР makes ExecuteReader throw, and the rest of the checks do not run.
                mySQL = String.Format(mySQLLes, x50.Key)
                myCmd2DB = New OleDb.OleDbCommand(mySQL, conn2DB)
                ' Every returned row is a mismatch, because the HAVING clause already filtered out
                ' equal sums.
                myTxtDB = myCmd2DB.ExecuteReader()

                While myTxtDB.Read
                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    ' mySheet keeps its value across all queries of this method, and a heading is
                    ' written whenever the name differs from the previous logged row. A unit
                    ' reported by several column queries gets its heading again after another
                    ' unit's rows.
                    If Not mySheet = myTxtDB(0).ToString Then
                        mySheet = myTxtDB(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(myStr, x50.Value, myTxtDB(1).ToString, myTxtDB(2).ToString), True)
                    isDirty = True
                End While
                ' The reader is closed before the next command is run on the same connection.
                myTxtDB.Close()
            Next

            ' Each key is a КодЦН that goes into the query's {1}. Each value is the row number
            ' printed as {3} in the message. For example, "44" is reported as row 30 and "42" as
            ' row 31.
            Dim d47 As New Dictionary(Of String, String) From {
                {"44", "30"},
                {"42", "31"}
                }

            ' Column 1 is the unit's КодЦН 43 sum of column {0}, and column 2 is its sum for the
            ' code in {1}. A unit is returned only when the 43 sum is smaller. The second column
            ' is aliased 42 whatever code fills {1}, but the code reads it by position, not by
            ' alias.
            Dim mySQL52() As String = {
                "SELECT Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " &
                "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств AS Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ) " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));",
                "SELECT Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " &
                "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств AS Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ) " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));"
                }
            ' {1} gets the 43 sum, {2} the other code's sum, and {3} the row number from d47. So
            ' the 43 sum is the figure labelled as row 32.
            Dim myST() As String = {
                "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строки 32 ({1} га).",
                "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строке 32 ({1} га)."
                }
            ' myI selects the template and message for the current d47 entry. d47 has two entries
            ' and the arrays two elements, so a third d47 entry would index past their end.
            Dim myI As Integer = 0

            ' This runs 2 × 2 = 4 queries. For code 44 it checks ОбщаяПлощадьЛесов and then
            ' ЛЗПокрытые, and then it does the same for code 42.
            For Each x47 As KeyValuePair(Of String, String) In d47
                For Each x55 As KeyValuePair(Of String, String) In d55
                    mySQL = String.Format(mySQL52(myI), x55.Key, x47.Key)
                    myCmd2DB = New OleDb.OleDbCommand(mySQL, conn2DB)
                    myTxtDB = myCmd2DB.ExecuteReader()

                    While myTxtDB.Read
                        If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                        If Not mySheet = myTxtDB(0).ToString Then
                            mySheet = myTxtDB(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                        End If

                        ' For example, with x47 = ("44", "30") on ОбщаяПлощадьЛесов, a 43 sum of
                        ' 100 and a 44 sum of 120, the line reads "…строка 30 (120 га) должна быть
                        ' МЕНЬШЕ или РАВНА строки 32 (100 га)."
                        WriterTXT(fileErrors, String.Format(myST(myI), x55.Value, myTxtDB(1).ToString, myTxtDB(2).ToString, x47.Value), True)
                        isDirty = True
                    End While
                    myTxtDB.Close()
                Next
                ' The index advances once per d47 entry, after both d55 columns, so each code
                ' keeps the same template for both columns.
                myI += 1
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds the full check log in order. First comes the count of loaded units when "*" is
    ''' selected. Then come region-level sum checks in тыс.га, then the same checks per unit in га,
    ''' then the row 32 comparisons, and last a notice for units with data under КодЦН 50 or 23. It
    ''' shares mySheet, isDirty and fileErrors handling with n_Контроль_1_лесн, so a heading is
    ''' written only when the name changes from the last logged row.
    ''' </summary>
    Private Sub n_Контроль_1()
        ' Each label has a {0} slot for the unit, filled with "тыс.га" for region rows and "га"
        ' for unit rows. A label must contain no other braces, or String.Format throws.
        Dim d50 As New Dictionary(Of String, String) From {
            {"ОбщаяПлощадьЛесов", "Общая площадь лесов, {0}"},
            {"ЛЗПокрытые", "Покрытые, всего, {0}"},
            {"ЛЗПокрытыеЛесКультуры", "в т.ч. лесные культуры, {0}"},
            {"ЛЗННесомкнувшиеся", "несомкнувшиеся лесные культуры, {0}"},
            {"ЛЗНПитомники", "питомники и лесные плантации, {0}"},
            {"ЛЗНРедины", "естественные редины, {0}"},
            {"ЛЗВГари", "гари, {0}"},
            {"ЛЗВПогибшие", "погибшие лесные насаждения, {0}"},
            {"ЛЗВВырубки", "вырубки, {0}"},
            {"ЛЗВПрогалины", "прогалины, пустыри, {0}"},
            {"ЛЗВЛесовосстановлениеИтого", "фонд лесовосстановления, итого, {0}"},
            {"ЛЗВсего", "Лесные земли, всего, {0}"},
            {"НЗПашни", "пашни, {0}"},
            {"НЗСенокосы", "сенокосы, {0}"},
            {"НЗПастбища", "пастбища, {0}"},
            {"НЗВоды", "воды, {0}"},
            {"НЗСады", "сады, тутовники, ягодники, {0}"},
            {"НЗДороги", "дороги, просеки, {0}"},
            {"НЗУсадьбы", "усадьбы, объекты переработки, {0}"},
            {"НЗБолота", "болота, {0}"},
            {"НЗПески", "пески, {0}"},
            {"НЗЛедники", "ледники, {0}"},
            {"НЗПрочие", "прочие земли, {0}"},
            {"НЗВсего", "Нелесные земли, всего, {0}"}
        }


        ' Each caption keeps a {0} slot, which is filled with "га" when it is printed.
        Dim d55 As New Dictionary(Of String, String) From {
            {"ОбщаяПлощадьЛесов", "Общая площадь лесов, {0}"},
            {"ЛЗПокрытые", "Покрытые, всего, {0}"}
        }


        Dim mySQLText As String
        Dim mySheet As String
        Dim mySQLLes As String
        Dim mySQLSub As String
        Dim myCmd2DB As OleDb.OleDbCommand
        Dim myTxtDB As OleDb.OleDbDataReader
        Dim myStr As String

        Using conn2DB As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            conn2DB.Open()
            mySheet = ""
            codeSub = ""

            ' This is the same per-unit template as in n_Контроль_1_лесн. It is used in the unit
            ' pass after the region pass.
            mySQLLes = "SELECT  Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}])) AS 50, " &
                "Sum(IIf([КодЦН]='23',[{0}],0)) AS 23 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств  as Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ)  " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='23',{0},0))-Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}],0)))<>0));"

            ' Region totals are in thousands of hectares, so a gap is logged only when its
            ' absolute value, rounded to one decimal, exceeds 0.3. For example, 0.34 rounds to 0.3
            ' and passes, while 0.36 rounds to 0.4 and is logged. The per-unit queries log any
            ' nonzero difference.
            mySQLSub = "SELECT SL.НаименованиеСубъектаРФ, " &
                "Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}])) AS 50, " &
                "Sum(IIf([КодЦН]='23',[{0}],0)) AS 23 " &
                "FROM Данные_1ГЛР_суб as D1 INNER JOIN Словарь_СубъектовРФ as SL ON D1.КодСубъектаРФ = SL.КодСубъектаРФ " &
                "GROUP BY SL.НаименованиеСубъектаРФ  " &
                "HAVING  (((Round(Abs(Sum(IIf([КодЦН]='23',[{0}],0))-Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54'" &
                " Or [КодЦН]='50',[{0}],0))),1))>0.3));"

            myCmd2DB = New OleDb.OleDbCommand

            ' The log is reset the same way as in n_Контроль_1_лесн: editors showing it are
            ' closed, the dash line is written with False, and isDirty is cleared.
            If System.IO.File.Exists(fileErrors) Then
                Dim processes As Process() = Process.GetProcessesByName("notepad")
                For Each p As Process In processes
                    If p.MainWindowTitle.Contains(System.IO.Path.GetFileNameWithoutExtension(fileErrors)) Then p.Kill()
                Next
            End If

            WriterTXT(fileErrors, "-".PadLeft(30), False)
            isDirty = False

            ' myStr holds the load-count text here and is replaced by the mismatch template before
            ' the sum checks.
            myStr = "Загружено {0} из {1} лесничеств."

            ' Runs only when "*" is selected. Both combo boxes must have a SelectedValue, or
            ' ToString fails.
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' The RIGHT JOIN with Is Null counts the region's dictionary units that have no
                ' data row, which are the units not yet loaded.
                mySQLText = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                    "FROM Данные_1ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_1ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества)" &
                    " AND (Данные_1ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                    "WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_1ГЛР.КодЛесничества) Is Null));"

                myCmd2DB = New OleDb.OleDbCommand(mySQLText, conn2DB)
                ' OleDb binds ? parameters by position, so the name given here does not affect
                ' which placeholder gets the region code.
                myCmd2DB.Parameters.AddWithValue("КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)

                ' Count with no GROUP BY gives one row, so this returns a number: 0 when every
                ' unit of the region has data. The Object result is converted to Integer on
                ' assignment.
                Dim kolLes As Integer = myCmd2DB.ExecuteScalar()

                ' Nothing is logged when every unit is loaded.
                If kolLes > 0 Then
                    ' This gives the region's name and the total number of its units in the
                    ' dictionary. The name becomes the heading and the total becomes the "из"
                    ' figure.
                    mySQLText = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                        "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = " & _
                        "Словарь_Лесничеств.КодСубъектаРФ " &
                        "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"

                    myCmd2DB = New OleDb.OleDbCommand(mySQLText, conn2DB)
                    myCmd2DB.Parameters.AddWithValue("КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                    ' The grouping is by region name for a single region code, so at most one row
                    ' is expected.
                    myTxtDB = myCmd2DB.ExecuteReader()

                    While myTxtDB.Read
                        If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                        If Not mySheet = myTxtDB(0).ToString Then
                            mySheet = myTxtDB(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                        End If

                        ' Loaded equals the total minus the missing. For example, 12 units in the
                        ' dictionary with 3 missing prints "Загружено 9 из 12".
                        WriterTXT(fileErrors, String.Format(myStr, myTxtDB(1) - kolLes, myTxtDB(1).ToString), True)
                        isDirty = True
                    End While
                    myTxtDB.Close()
                End If
            End If

            ' {3} takes the unit, so one message serves region rows in тыс.га and unit rows in га.
            myStr = "В графе '{0}' строка 15 ({2} {3}) НЕ РАВНА сумме строк 16-20 ({1} {3})."

            ' Region pass over all 24 columns of d50, using Данные_1ГЛР_суб grouped by region
            ' name. Column 1 is the 50–54 sum and column 2 is the 23 sum, as in the unit query.
            For Each x50 As KeyValuePair(Of String, String) In d50
                mySQLText = String.Format(mySQLSub, x50.Key)
                myCmd2DB = New OleDb.OleDbCommand(mySQLText, conn2DB)

                myTxtDB = myCmd2DB.ExecuteReader()

                While myTxtDB.Read
                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If Not mySheet = myTxtDB(0).ToString Then
                        mySheet = myTxtDB(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                    End If

                    ' The caption's {0} is filled first. For example, "Покрытые, всего, {0}"
                    ' becomes "Покрытые, всего, тыс.га", and "тыс.га" is then also printed after
                    ' both figures.
                    WriterTXT(fileErrors, String.Format(myStr, String.Format(x50.Value, "тыс.га"), myTxtDB(1).ToString, myTxtDB(2).ToString, "тыс.га"), True)
                    isDirty = True
                End While
                myTxtDB.Close()
            Next

            Dim d47 As New Dictionary(Of String, String) From {
                {"44", "30"},
                {"42", "31"}
                }

            ' Both elements are the same per-unit query. Keeping two elements lets myI index the
            ' array as it does in n_Контроль_1_лесн.
            Dim mySQL52() As String = {
                "SELECT Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " &
                "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств AS Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ) " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));",
                "SELECT Sl.НаименованиеЛесничества, " &
                "Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " &
                "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " &
                "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств AS Sl ON (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) AND (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ) " &
                "GROUP BY Sl.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));"
                }
            ' These are the same messages as in n_Контроль_1_лесн. They print "га" as fixed text
            ' rather than through a slot.
            Dim myST() As String = {
                "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строки 32 ({1} га).",
                "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строке 32 ({1} га)."
                }

            Dim myI As Integer = 0

            ' Unit pass over the same 24 columns. Unlike the region pass, any nonzero difference
            ' is logged here.
            For Each x50 As KeyValuePair(Of String, String) In d50
                mySQLText = String.Format(mySQLLes, x50.Key)
                myCmd2DB = New OleDb.OleDbCommand(mySQLText, conn2DB)
                myTxtDB = myCmd2DB.ExecuteReader()

                While myTxtDB.Read
                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If Not mySheet = myTxtDB(0).ToString Then
                        mySheet = myTxtDB(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                    End If

                    ' Here the caption and the figures are all printed in "га". For example,
                    ' "вырубки, {0}" becomes "вырубки, га".
                    WriterTXT(fileErrors, String.Format(myStr, String.Format(x50.Value, "га"), myTxtDB(1).ToString, myTxtDB(2).ToString, "га"), True)
                    isDirty = True
                End While
                myTxtDB.Close()
            Next

            ' myI restarts at 0 so the first d47 entry uses the first template and message.
            myI = 0
            For Each x47 As KeyValuePair(Of String, String) In d47
                For Each x55 As KeyValuePair(Of String, String) In d55
                    ' The query text is stored in L_program.mySQL, not in a local variable, so it
                    ' stays there after this method returns.
                    L_program.mySQL = String.Format(mySQL52(myI), x55.Key, x47.Key)

                    myCmd2DB = New OleDb.OleDbCommand(L_program.mySQL, conn2DB)
                    myTxtDB = myCmd2DB.ExecuteReader()

                    While myTxtDB.Read
                        If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                        If Not mySheet = myTxtDB(0).ToString Then
                            mySheet = myTxtDB(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                        End If

                        ' x55.Value gets "га" in its {0} slot. x47.Value, "30" or "31", has no
                        ' slot, so Format returns it unchanged as the row number.
                        WriterTXT(fileErrors, String.Format(myST(myI), String.Format(x55.Value, "га"), myTxtDB(1).ToString, myTxtDB(2).ToString, String.Format(x47.Value, "га")), True)
                        isDirty = True
                    End While
                    myTxtDB.Close()
                Next
                myI += 1
            Next

            ' This message is fixed text with no placeholders, so it is written as it stands.
            myStr = "В строке «леса, расположенные в пустынных, полупустынных, лесостепных, лесотундровых зонах, степях, горах» есть данные. В ФГИС ЛК строка отсутствует, поэтому в выгрузку для ФГИС эти данные не попадут."
            ' A unit is reported when КодЦН 50 and 23 together have a positive ОбщаяПлощадьЛесов.
            ' The message is fixed text with no figures.
            L_program.mySQL = "SELECT Sl.НаименованиеЛесничества,  Sum(IIf([КодЦН]='50',[ОбщаяПлощадьЛесов],0))+Sum(IIf([КодЦН]='23',[ОбщаяПлощадьЛесов],0)) AS Пуст " &
            "FROM Данные_1ГЛР INNER JOIN Словарь_Лесничеств AS Sl ON (Данные_1ГЛР.КодСубъектаРФ = Sl.КодСубъектаРФ) AND (Данные_1ГЛР.КодЛесничества = Sl.КодЛесничества) " &
            "GROUP BY Sl.НаименованиеЛесничества " &
            "HAVING (((Sum(IIf([КодЦН]='50',[ОбщаяПлощадьЛесов],0))+Sum(IIf([КодЦН]='23',[ОбщаяПлощадьЛесов],0)))>0));"
            ' This is the last query of the run. Its result column, Пуст, is filtered in HAVING
            ' but not printed.
            myCmd2DB = New OleDb.OleDbCommand(L_program.mySQL, conn2DB)
            myTxtDB = myCmd2DB.ExecuteReader()

            While myTxtDB.Read
                If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                If Not mySheet = myTxtDB(0).ToString Then
                    mySheet = myTxtDB(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, myTxtDB(0).ToString.ToUpper, True)
                End If

                WriterTXT(fileErrors, myStr, True)
                isDirty = True
            End While
            myTxtDB.Close()


            ' The explicit Close happens only after every query has succeeded. On an exception,
            ' Using still closes the connection.
            conn2DB.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a status text for the selected region, or an empty string when "*" is not selected.
    ''' </summary>
    Private Function n_strMsq() As String
        ' The connection is opened for every call and closed when the Using block ends, including
        ' through any of the Return statements.
        Using conn2DB As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            conn2DB.Open()
            Dim myCmd2DB As New OleDb.OleDbCommand

            Dim myTxtDB As OleDb.OleDbDataReader
            Dim mySQL As String
            Dim myStr As String = "Загружено {0} из {1} лесничеств."
            ' myStr1 is the optional first line of the result. It stays empty when the region has
            ' qualifying rows in Данные_13ГЛР_суб.
            Dim myStr1 As String = ""
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' Rows are counted for the selected region whose КодЛесКультуры is not in the
                ' listed codes. A region with only listed codes counts as having none.
                mySQL = "SELECT D.КодСубъектаРФ, D.КодЛесКультуры FROM Данные_13ГЛР_суб as D WHERE (((D.КодСубъектаРФ)=?) AND ((D.КодЛесКультуры) Not In ('130','160','230','330','500','510','520','530')));"
                myCmd2DB = New OleDb.OleDbCommand(mySQL, conn2DB)
                myCmd2DB.Parameters.AddWithValue("КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                myTxtDB = myCmd2DB.ExecuteReader()

                Dim kolPPL As Integer = 0

                ' Only whether kolPPL is zero is used later, not its size.
                While myTxtDB.Read
                    kolPPL += 1
                End While
                myTxtDB.Close()

                If kolPPL = 0 Then
                    ' vbCrLf puts the load-count text, when it is added, on its own line after
                    ' this notice.
                    myStr1 = "Не загружены данные PPP_lesfond." & vbCrLf
                End If

                ' номерГЛР_безООПТ names the data table, so the missing-unit count comes from
                ' Данные_{номерГЛР_безООПТ}ГЛР.
                mySQL = String.Format("SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " & _
                      "FROM Данные_{0}ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_{0}ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества)" & _
                      " AND (Данные_{0}ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                      "WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_{0}ГЛР.КодЛесничества) Is Null));", номерГЛР_безООПТ)

                myCmd2DB = New OleDb.OleDbCommand(mySQL, conn2DB)
                myCmd2DB.Parameters.AddWithValue("КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                ' As in n_Контроль_1, the count of units with no data row comes back as one
                ' number, 0 when every unit is loaded.
                Dim kolLes As Integer = myCmd2DB.ExecuteScalar()
                ' There are three outcomes. Missing units give the notice (if any) followed by the
                ' count line. No missing units and no qualifying rows give only the notice. No
                ' missing units and qualifying rows present give "".
                If kolLes > 0 Then
                    mySQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " & _
                      "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = " & _
                      "Словарь_Лесничеств.КодСубъектаРФ " & _
                      "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"
                    myCmd2DB = New OleDb.OleDbCommand(mySQL, conn2DB)
                    myCmd2DB.Parameters.AddWithValue("КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                    myTxtDB = myCmd2DB.ExecuteReader()

                    ' Returns on the first row. If the region has no row in Словарь_СубъектовРФ,
                    ' the loop never runs and the function ends returning Nothing rather than "".
                    While myTxtDB.Read
                        ' myStr1 is joined to myStr before formatting, so it must contain no
                        ' braces. For example, no qualifying rows and 12 units with 3 missing give
                        ' "Не загружены данные PPP_lesfond." then "Загружено 9 из 12 лесничеств."
                        Return String.Format(myStr1 & myStr, myTxtDB(1) - kolLes, myTxtDB(1).ToString)
                    End While
                    myTxtDB.Close()
                ElseIf kolPPL = 0 And kolLes = 0 Then
                    Return myStr1
                Else
                    Return ""
                End If
            Else : Return ""
            End If
            ' Control reaches this line only when the name query returns no row, because every
            ' other path has already returned.
            conn2DB.Close()
        End Using
    End Function

End Class
