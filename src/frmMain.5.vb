' Runs a set of consistency checks on form 13 reforestation data in an OLE DB database and writes
' every violation it finds to a text log file. n_Контроль_13 first starts a new log. Only when the
' forestry selector is "*", it then reports how many forestries of the selected region have data
' and whether region rows exist outside a fixed code list. After that it runs row-sum and column
' checks at region level, then the same checks at forestry level. All messages share one layout
' through WriterTXT: a timestamp before the first message of the run, then an upper-cased region
' or forestry name each time it differs from the previous one. The isDirty, lesName and msgSL
' values carry this state from check to check, and the last template stored in msgSL decides
' isKolLes at the end.
Imports System.Text.RegularExpressions
Imports System.Resources
Imports System.Data.OleDb
Imports System.Transactions
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Методы - Контроли (Разное)"
    ''' <summary>
    ''' Reads the two combo boxes and the class fields strConnBD, strBD, fileErrors, ds and mySQL,
    ''' and sets isKolLes, isDirty and codeSub. Each check builds a query, reads every violating row
    ''' and appends one line per row, so the log is rebuilt from scratch on every call.
    ''' </summary>
    Private Sub n_Контроль_13()
        ' Keys are column names of Данные_13ГЛР and Данные_13ГЛР_суб that are pasted into the {0}
        ' slots of the check queries, so every key must match a real column or the command fails
        ' when it runs. Values are labels whose own {0} receives the unit: "тыс.га" in the region
        ' checks and "га" in the forestry checks.
        Dim tblLesKult As New Dictionary(Of String, String) From {
            {"ЛесНасажденияВсегоПО", "Всего площадь лесных культур по данным предыдущего отчёта, {0}"},
            {"НесомкнувшиесяВсегоПО", "несомкнувшиеся культуры, {0}"},
            {"ЛесНасажденияПГ", "отнесенные к землям, занятым лесными насаждениями, {0}"},
            {"ПогиблоПГ", "погибло, {0}"},
            {"ВырубленоПГ", "вырублено, {0}"},
            {"ЛесНасажденияПринято", "принято, отнесенные к землям, занятым лесными насаждениями, {0}"},
            {"НесомкнувшиесяПринято", "принято, несомкнувшихся, {0}"},
            {"ЛесНасажденияПередано", "передано, отнесенные к землям, занятым лесными насаждениями, {0}"},
            {"НесомкнувшиесяПередано", "передано, несомкнувшихся, {0}"},
            {"ПроведеноЛВМероприятий", "проведено лесовосстановительных мероприятий, {0}"},
            {"ЛесНасаждения", "отнесенные к землям, занятым лесными насаждениями, {0}"},
            {"НесомкнувшиесяВсего", "несомкнувшиеся, всего, {0}"},
            {"НесомкнувшиесяНеуд", "несомкнувшиеся, в том числе неудовлетворительные, {0}"},
            {"Списано", "списано, {0}"}
         }

        ' Cleared first so that a run which logs nothing, or logs only the loaded-count message,
        ' leaves it False; only the test at the end can set it again.
        isKolLes = False
        ' One connection serves every command in the method, and the Using block disposes it even
        ' if a query throws partway through.
        Using cnErr = New OleDbConnection(String.Format(strConnBD, strBD))
            cnErr.Open()

            ' Holds the last header name written to the log. A header is written only when a row's
            ' name differs from it, so consecutive violations for the same region or forestry
            ' share one header, even when they come from different checks.
            Dim lesName As String = ""
            Dim strSQL, textMsgLes, textMsgPPP, stxsep As String
            ' Cleared here and not used again in this method.
            codeSub = "" 'старая переменная для вывода сообщений по лесничествам


            Dim comErr As New OleDbCommand
            Dim rdrErr As OleDbDataReader
            ' Reused: first as the number of forestries without data, later as a row count for the
            ' PPP_lesfond check.
            Dim CountEntry As Integer

            ' This closes running Notepad processes whose window title shows the log file name.
            ' It runs only when the log file already exists.
            If IO.File.Exists(fileErrors) Then
                Dim processes() As Process
                processes = System.Diagnostics.Process.GetProcessesByName("notepad")
                For Each proc In processes
                    ' Matches any Notepad window whose title contains the log file name without
                    ' extension, so other Notepad windows with that text in their title are closed
                    ' as well.
                    If proc.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(fileErrors)) Then proc.Kill()
                Next
            End If
            ' Starts a new log. This is the only WriterTXT call here that passes False, it runs
            ' before every other write, and all later calls pass True. "-".PadLeft(30) yields 29
            ' spaces followed by one dash.
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            ' False means nothing has been logged yet in this run, so the first message will be
            ' preceded by a timestamp.
            isDirty = False
            textMsgLes = "Загружено {0} из {1} лесничеств."
            ' Keeps the template of the most recent message; its final value decides isKolLes at
            ' the end of the method.
            Dim msgSL As String = ""          'переменная для сообщений по регионам
            '----------------------1--------------------------------------
            '-------------------------------------------------------------
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' The RIGHT JOIN keeps every forestry of the selected region from
                ' Словарь_Лесничеств, and the Is Null filter keeps those that have no row in
                ' Данные_13ГЛР. The count is therefore the number of forestries without loaded
                ' data; for example, 3 of 12 forestries without rows gives 3.
                strSQL = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                                   "FROM Данные_13ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                                   "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_13ГЛР.КодЛесничества) Is Null));"
                comErr = New OleDbCommand(strSQL, cnErr)
                ' OLE DB binds positional ? markers by order, so the parameter name is not
                ' matched; only the order of the AddWithValue calls matters.
                comErr.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                ' Count always returns one row, so ExecuteScalar yields a number here, 0 when
                ' every forestry has data.
                CountEntry = CInt(comErr.ExecuteScalar)
                ' A message is written only when at least one forestry lacks data. The next query
                ' fetches the region name and the total forestry count, and with the region filter
                ' and GROUP BY it returns at most one row.
                If CountEntry > 0 Then
                    strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                                               "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " &
                                           "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"
                    comErr = New OleDbCommand(strSQL, cnErr)
                    comErr.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                    rdrErr = comErr.ExecuteReader
                    While rdrErr.Read
                        If Not isDirty Then
                            ' "HH" is the 24-hour clock, so 14:05 is logged as 14:05.
                            ' The timestamp is written only once, before the
                            ' first message of the run, because isDirty is then set.
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        End If
                        If lesName <> rdrErr.Item(0).ToString Then
                            lesName = rdrErr.Item(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                        End If
                        ' Loaded equals total minus missing: with 12 forestries and CountEntry 3
                        ' the line reads "Загружено 9 из 12 лесничеств.". The subtraction works on
                        ' the reader's Object value through late binding.
                        WriterTXT(fileErrors, String.Format(textMsgLes, rdrErr.Item(1) - CountEntry, rdrErr.Item(1).ToString), True)
                        msgSL = textMsgLes
                        isDirty = True
                    End While
                    rdrErr.Close()
                End If
            End If
            '-------------------------------------------------------------
            '-------------------------------------------------------------
            textMsgPPP = "Не загружены данные PPP_lesfond."
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' Counts the selected region's rows whose culture code is outside the eight listed
                ' codes; the rows are only counted, not used. If there are none, the log reports
                ' that PPP_lesfond data are not loaded.
                strSQL = "SELECT D.КодСубъектаРФ, D.КодЛесКультуры FROM Данные_13ГЛР_суб as D WHERE (((D.КодСубъектаРФ)=?) AND ((D.КодЛесКультуры) Not In ('130', '160','230','330','500','510','520','530')));"
                comErr = New OleDbCommand(strSQL, cnErr)
                comErr.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                rdrErr = comErr.ExecuteReader
                ' Reset because CountEntry still holds the forestry count from the block above.
                CountEntry = 0
                While rdrErr.Read
                    CountEntry += 1
                End While
                rdrErr.Close()
                If CountEntry = 0 Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    ' Takes the first region name matching the selected code from the in-memory
                    ' table in ds. The code must be present there, since indexing (0) on an empty
                    ' list raises an exception.
                    Dim regName = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = cmbox_СубъектРФ.SelectedValue.ToString
                                   Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList()(0)
                    ' Same header rule as for query rows, so a region already named by the
                    ' loaded-count message gets no second header.
                    If lesName <> regName Then
                        lesName = regName
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, regName.ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, textMsgPPP, True)
                    msgSL = textMsgPPP
                    isDirty = True
                End If
            End If
            '-------------------------------------------------------------

            '-------------------------------------------------------------
            '-------------------------------------------------------------
            '------------------2------- Старт подготовки запроса ----------
            '-------------------------------------------------------------
            '-------------------------------------------------------------
            '------ Строка 10/Графа 1 >= Строки 11+12+13+14+15+16/Графа 1 -- субъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                          "Sum(IIf([КодСтроки]='10',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                          "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                     "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                     "HAVING (((Sum(IIf([КодСтроки]='10',[{0}],0)))+ 0.3<Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0))));"
            ' The query above sums one column per region: res1 over row code 10 and res2 over
            ' codes 11 to 16. HAVING keeps only regions where res1 + 0.3 < res2, so a shortfall of
            ' up to 0.3 is tolerated. For example, res1 5.0 with res2 5.2 gives 5.3 < 5.2, which
            ' is false, so nothing is logged; res2 5.4 gives 5.3 < 5.4 and is logged. In the
            ' template, {0} is the column label, {1} res1, {2} res2 and {3} the unit.
            stxsep = " В графе '{0}' строка 10 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 11+12+13+14+15+16 ({2} {3})."
            ' Runs the same query once per dictionary key with that column substituted. Because of
            ' the GROUP BY, a region yields at most one row per column, so at most 14 messages
            ' from this check.
            For Each item In tblLesKult
                ' A column name cannot be passed as an OLE DB parameter, so the key is inserted
                ' with String.Format. These region queries have no WHERE clause, so they cover
                ' every region in Данные_13ГЛР_суб, not only the selected one.
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    ' The label is formatted with the unit first and then nested as {0} of the
                    ' outer template. The sums are written in the reader's string form, without
                    ' rounding.
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "тыс.га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 20/Графа 1 >= Строки 21+22+23+24/Графа 1 -- субъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                          "Sum(IIf([КодСтроки]='20',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                          "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                     "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                     "HAVING (((Sum(IIf([КодСтроки]='20',[{0}],0)))+ 0.3<Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))));"
            ' Same pattern and the same 0.3 tolerance: row 20 against rows 21 to 24.
            stxsep = " В графе '{0}' строка 20 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "тыс.га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 30/Графа 1 >= Строки 31+32+33+34/Графа 1 -- субъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                          "Sum(IIf([КодСтроки]='30',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                          "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                     "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                     "HAVING (((Sum(IIf([КодСтроки]='30',[{0}],0)))+ 0.3<Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))));"
            ' Row 30 against rows 31 to 34, again with the 0.3 tolerance.
            stxsep = " В графе '{0}' строка 30 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "тыс.га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 50/Графа 1 >= Строки 51+52+53/Графа 1 -- суъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                          "Sum(IIf([КодСтроки]='50',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                          "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                     "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                     "HAVING (((Sum(IIf([КодСтроки]='50',[{0}],0)))+ 0.3<Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0))));"
            ' Row 50 against rows 51 to 53, again with the 0.3 tolerance.
            stxsep = " В графе '{0}' строка 50 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "тыс.га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 13/Графа 1 >= Строки 23/Графа 1 -- субъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                          "Sum(IIf([КодСтроки]='13',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='23',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                          "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                     "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                     "HAVING (((Sum(IIf([КодСтроки]='13',[{0}],0)))+ 0.3<Sum(IIf([КодСтроки]='23' ,[{0}],0))));"
            ' Compares row 13 alone with row 23 rather than with a sum, which is why the wording
            ' differs from the earlier templates.
            stxsep = " В графе '{0}' строка 13 ({1} {3}) должна быть БОЛЬШЕ или РАВНА строки 23 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "тыс.га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------Графа 8"проведено лесовосст. меропр., тыс. га" >= сумме граф 3 + 4 + 7 субъекты-------
            strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Сп_ЛесКультуры_13.КодСтроки, Данные_13ГЛР_суб.ПроведеноЛВМероприятий, [ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано] AS сумма " &
                     "FROM (Сп_ЛесКультуры_13 INNER JOIN Данные_13ГЛР_суб ON Сп_ЛесКультуры_13.КодЛесКультуры = Данные_13ГЛР_суб.КодЛесКультуры) " &
                    "INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                    "WHERE ((([ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано])>[ПроведеноЛВМероприятий]));"
            ' The query above checks single data rows, not sums per region. It returns each region
            ' row where ЛесНасаждения + НесомкнувшиесяВсего + Списано exceeds
            ' ПроведеноЛВМероприятий, with no tolerance. For example, 2 + 3 + 1 = 6 against 5 is
            ' logged with the row code, 5 and 6. In Access SQL, a Null in any of the four columns
            ' makes the comparison Null, so that row is not returned. In the template, {0} is the
            ' row code, {1} the measured value, {2} the sum and {3} the unit.
            stxsep = "Графа 'проведено лесовосст. меропр,' в  строке {0}  ({1} {3}) должна быть БОЛЬШЕ или РАВНА равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} {3})."
            ' A single command with no loop over the dictionary, because the columns are fixed in
            ' the query text.
            comErr = New OleDbCommand(strSQL, cnErr)
            rdrErr = comErr.ExecuteReader
            While rdrErr.Read
                '--------
                If Not isDirty Then
                    WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                End If
                If lesName <> rdrErr.Item(0).ToString Then
                    lesName = rdrErr.Item(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                End If
                WriterTXT(fileErrors, String.Format(stxsep, rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, rdrErr.Item(3).ToString, "тыс.га"), True)
                msgSL = stxsep
                isDirty = True
            End While
            rdrErr.Close()
            '------------------------------------------------
            '------------------------------------------------
            stxsep = "Строка «иные древесные породы»  сформировалась неправильно из-за округления." & vbCrLf &
                     "Для правильного формирования этой строки загрузите данные по кнопкам  «Импорт транспортного файла» и «Импорт PPP_LesFond»."
            ' mySQL is a class-level string reused as the query template here. It returns the
            ' region name and one column's value for rows with culture code 160 where that column
            ' is negative.
            mySQL = "SELECT Sl.НаименованиеСубъектаРФ, D.{0} FROM Данные_13ГЛР_суб AS D INNER JOIN Словарь_СубъектовРФ as Sl ON D.КодСубъектаРФ = Sl.КодСубъектаРФ WHERE (((D.{0})<0) AND ((D.КодЛесКультуры)='160'));"
            ' Counts negative values across all columns together and is never reset inside the
            ' loop. Only the first negative value found is logged, once for the whole table; later
            ' ones are only counted. For example, negatives in both ПогиблоПГ and Списано produce
            ' a single message.
            Dim CountErrorsStr As Integer = 0
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(mySQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    If CountErrorsStr = 0 Then
                        If Not isDirty Then
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        End If
                        If lesName <> rdrErr.Item(0).ToString Then
                            lesName = rdrErr.Item(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                        End If
                        ' The template has no placeholders, so String.Format ignores the extra
                        ' arguments and writes the fixed text. msgSL is not updated here, so this
                        ' message alone does not make isKolLes True.
                        WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "тыс.га"), rdrErr.Item(1).ToString), True)
                        isDirty = True
                    End If
                    CountErrorsStr += 1
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '-------------------------------------------------------------
            '------------------5-------  Старт подготовки запроса-------
            '-------------------------------------------------------------
            '-------------------------------------------------------------
            '------ Строка 10/Графа 1 >= Строки 11+12+13+14+15+16/Графа 1 -- лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                          "Sum(IIf([КодСтроки]='10',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                           "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 " &
                          "ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " &
                     "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                     "HAVING (((Sum(IIf([КодСтроки]='10',[{0}],0))-Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0)))<0));"
            ' From here on the checks are per forestry. They join Данные_13ГЛР to
            ' Словарь_Лесничеств on both forestry and region code but group only by forestry name,
            ' so forestries of different regions that share a name are summed together. HAVING
            ' res1 - res2 < 0 has no tolerance: 100 against 101 gives -1 and is logged.
            stxsep = " В графе '{0}' строка 10 ({1} {3}) должна быть РАВНА сумме строк 11+12+13+14+15+16 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    ' Forestry figures are reported in "га", not "тыс.га".
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 20/Графа 1 >= Строки 21+22+23+24/Графа 1 -- лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                          "Sum(IIf([КодСтроки]='20',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                           "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 " &
                          "ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " &
                     "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                     "HAVING (((Sum(IIf([КодСтроки]='20',[{0}],0))-Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0)))<0));"
            ' Row 20 against rows 21 to 24 per forestry, with no tolerance.
            stxsep = " В графе '{0}' строка 20 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 30/Графа 1 >= Строки 31+32+33+34/Графа 1 -- лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                          "Sum(IIf([КодСтроки]='30',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                           "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 " &
                          "ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " &
                     "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                     "HAVING (((Sum(IIf([КодСтроки]='30',[{0}],0))-Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0)))<0));"
            ' Row 30 against rows 31 to 34 per forestry, with no tolerance.
            stxsep = " В графе '{0}' строка 30 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------ Строка 50/Графа 1 >= Строки 51+52+53/Графа 1 -- лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                          "Sum(IIf([КодСтроки]='50',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53' ,[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                           "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 " &
                          "ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " &
                     "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                     "HAVING (((Sum(IIf([КодСтроки]='50',[{0}],0))-Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0)))<0));"
            ' Row 50 against rows 51 to 53 per forestry, with no tolerance.
            stxsep = " В графе '{0}' строка 50 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            ''------ Строка 13/Графа 1 >= Строки 23/Графа 1 -- лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                          "Sum(IIf([КодСтроки]='13',[{0}],0)) AS res1, " &
                          "Sum(IIf([КодСтроки]='23',[{0}],0))  AS res2 " &
                     "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                           "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 " &
                          "ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " &
                     "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                     "HAVING (((Sum(IIf([КодСтроки]='13',[{0}],0))-Sum(IIf([КодСтроки]='23' ,[{0}],0)))<0));"
            ' Row 13 against row 23 per forestry, with no tolerance.
            stxsep = " В графе '{0}' строка 13 ({1} {3}) должна быть БОЛЬШЕ или РАВНА строкb 23 ({2} {3})."
            For Each item In tblLesKult
                comErr = New OleDbCommand(String.Format(strSQL, item.Key), cnErr)
                rdrErr = comErr.ExecuteReader
                While rdrErr.Read
                    '--------
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If lesName <> rdrErr.Item(0).ToString Then
                        lesName = rdrErr.Item(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(stxsep, String.Format(item.Value, "га"), rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, "га"), True)
                    msgSL = stxsep
                    isDirty = True
                End While
                rdrErr.Close()
            Next
            '-------------------------------------------------------------
            '------Графа 8"проведено лесовосст. меропр., га" >= сумме граф 3 + 4 + 7 лесничества-------
            strSQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сп_ЛесКультуры_13.КодСтроки, Данные_13ГЛР.ПроведеноЛВМероприятий, [ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано] AS сумма " &
                     "FROM (Данные_13ГЛР INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) " &
                    "INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " &
                    "AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                    "WHERE ((([ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано])>[ПроведеноЛВМероприятий]));"
            ' Same per-row column check as at region level, read from Данные_13ГЛР and headed by
            ' forestry name. It also has no region filter, so forestries of all regions in the
            ' table are checked.
            stxsep = "Графа 'проведено лесовосст. меропр,' в  строке {0}  ({1} {3}) должна быть БОЛЬШЕ или РАВНА равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} {3})."
            comErr = New OleDbCommand(strSQL, cnErr)
            rdrErr = comErr.ExecuteReader
            While rdrErr.Read
                '--------
                If Not isDirty Then
                    WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                End If
                If lesName <> rdrErr.Item(0).ToString Then
                    lesName = rdrErr.Item(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, rdrErr.Item(0).ToString.ToUpper, True)
                End If
                ' The unit here is "га", matching the forestry data.
                WriterTXT(fileErrors, String.Format(stxsep, rdrErr.Item(1).ToString, rdrErr.Item(2).ToString, rdrErr.Item(3).ToString, "га"), True)
                msgSL = stxsep
                isDirty = True
            End While
            rdrErr.Close()
            ' isKolLes becomes True when msgSL is neither empty nor the loaded-count template,
            ' that is, when a PPP_lesfond message or a row or column check wrote something. If
            ' only "Загружено 9 из 12 лесничеств." was logged, msgSL equals textMsgLes and
            ' isKolLes stays False; any later violation makes it True. The negative-value check
            ' for code 160 does not change msgSL.
            If msgSL <> textMsgLes And msgSL <> "" Then isKolLes = True
            ' Closes explicitly before End Using, which would also dispose the connection.
            cnErr.Close()
        End Using
    End Sub
#End Region 'Контроли Разное
End Class
