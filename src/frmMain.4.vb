' Runs consistency checks on form 12 data and writes every rule break to the text log named by
' fileErrors. The single method opens one OleDb connection and clears the log. It can then report
' forestries of the selected subject that have no loaded rows. After that it runs families of
' aggregate checks: row-pair checks and row-sum checks, first per subject (thousands of hectares)
' and then per forestry (hectares). Each query returns only the groups that break a rule, so every
' row read becomes one log line, and the state isDirty and codeLes, shared by all blocks, gives
' the log one timestamp and a heading per group.
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Only the missing-forestry count has a WHERE. The pair and sum checks cover every subject and
    ''' forestry in the tables, not only the ones chosen in the combo boxes.
    ''' </summary>
    Private Sub n_Контроль_12()
        ' Maps each checked column name to its log description. The name is spliced into the SQL
        ' as [{0}] or [{2}]. The description's own {0} later receives the unit, so "гари, {0}"
        ' becomes "гари, тыс. га".
        Dim dctGrp As New Dictionary(Of String, String) From {
                {"ЛЗВГари", "гари, {0}"},
                {"ЛЗВПогибшие", "погибшие лесные насаждения, {0}"},
                {"ЛЗВВырубки", "вырубки, {0}"},
                {"ЛЗВПрогалины", "прогалины, пустыри, {0}"},
                {"ЛЗВЛесовосстановлениеИтого", "фонд лесовосстановления, итого, {0}"},
                {"НЗБолота", "болота, {0}"},
                {"НЗПески", "пески, {0}"},
                {"НЗПрочие", "прочие земли, {0}"},
                {"НЗИтого", "Нелесные земли, всего, {0}"}}
        ' Holds the group name whose heading was written last. It is shared by all blocks, so a
        ' heading is written only when consecutive findings come from a different group, and the
        ' same name can appear again after another group's rows.
        Dim codeLes As String
        Dim sSQL As String
        ' Forestry-level template: {0} and {1} are row codes and {2} is the column. res1 sums {2}
        ' over row {0}, res2 sums it over row {1}, and HAVING keeps forestries where res2 exceeds
        ' res1 by more than 0.3. It is reassigned later for the row-sum checks, which fill only
        ' {0}.
        Dim книга201_300 As String
        ' Same comparison grouped by subject over Данные_12ГЛР_суб. Example with {0}=100 and
        ' {1}=101: row 100 = 5.0 and row 101 = 5.4 gives 0.4 > 0.3, so the subject is reported;
        ' 5.2 gives 0.2, so it is not.
        Dim книгаПлощадь As String
        Dim dctCompare As Dictionary(Of String, String)
        Dim cmd As OleDbCommand
        Dim rdr As OleDbDataReader
        Dim sMsg As String
        Dim prcss As Process

        Using cn As New OleDbConnection(String.Format(strConnBD, strBD))
            cn.Open()

            codeLes = "" : codeSub = ""

            книга201_300 = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                "Sum(IIf([КодСтроки]='{0}',[{2}],0)) AS res1, " &
                "Sum(IIf([КодСтроки]='{1}',[{2}],0)) AS res2 " &
                "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON " &
                "(Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " &
                "(Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) " &
                "INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " &
                "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодСтроки]='{1}',[{2}],0))-Sum(IIf([КодСтроки]='{0}',[{2}],0)))>0.3));"
            книгаПлощадь = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                "Sum(IIf([КодСтроки]='{0}',[{2}],0)) AS res1, " &
                "Sum(IIf([КодСтроки]='{1}',[{2}],0)) AS res2 " &
                "FROM (Словарь_СубъектовРФ INNER JOIN Данные_12ГЛР_суб ON " &
                "Словарь_СубъектовРФ.КодСубъектаРФ = Данные_12ГЛР_суб.КодСубъектаРФ) " &
                "INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ " &
                "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                "HAVING (((Sum(IIf([КодСтроки]='{1}',[{2}],0))-" &
                    "Sum(IIf([КодСтроки]='{0}',[{2}],0)))>0.3));"

            ' Each pair means the Key row must be at least the Value row in the same column. The
            ' pairs 200/201 and 300/301 are limited to some columns by the condition inside the
            ' loops.
            dctCompare = New Dictionary(Of String, String) From {
                {"100", "101"}, {"110", "111"}, {"112", "113"}, {"114", "115"}, {"116", "117"},
                {"120", "121"}, {"122", "123"}, {"124", "125"}, {"130", "131"}, {"132", "133"},
                {"140", "141"}, {"142", "143"}, {"200", "201"}, {"300", "301"}}
            cmd = New OleDbCommand
            ' If the log already exists, every notepad process whose window title shows the log
            ' file name is killed.
            If IO.File.Exists(fileErrors) Then
                ' Before the log is rewritten, any Notepad process whose window title contains the
                ' log's file name without extension (case-insensitive) is killed.
                For Each prcss In Process.GetProcessesByName("notepad")
                    If prcss.MainWindowTitle.IndexOf(IO.Path.GetFileNameWithoutExtension(fileErrors), StringComparison.OrdinalIgnoreCase) >= 0 Then
                        prcss.Kill()
                    End If
                Next
            End If
            ' This is the first write of the run and the only one passing False; every later write
            ' passes True. PadLeft(30) turns "-" into 29 spaces followed by the dash.
            WriterTXT(fileErrors, "-".PadLeft(30), False)
            ' Cleared so that the first finding of this run writes the timestamp line first. Every
            ' block sets it to True after writing a finding.
            isDirty = False

            ' {0} is the number of forestries that have data and {1} is the subject's total number
            ' of forestries.
            sMsg = "Загружено {0} из {1} лесничеств."
            ' The missing-forestry count runs only when the forestry combo shows "*". It is
            ' limited to the subject chosen in cmbox_СубъектРФ through the ? parameter.
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                'Поиск пропущенных лесничеств
                sSQL = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                    "FROM Данные_12ГЛР RIGHT JOIN Словарь_Лесничеств ON " &
                    "(Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " &
                    "(Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                    "WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND " &
                    "((Данные_12ГЛР.КодЛесничества) Is Null));"
                ' OleDb binds ? placeholders by position, so the parameter name added below serves
                ' only as a label.
                cmd = New OleDbCommand(sSQL, cn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                ' The RIGHT JOIN keeps the subject's dictionary forestries even when they have no
                ' data row. The Is Null filter then leaves only those, so the scalar is the count
                ' of forestries not loaded.
                Dim cntLes As Integer = cmd.ExecuteScalar
                If cntLes > 0 Then
                    ' Returns the subject name and its total forestry count. Example: 12
                    ' forestries with 3 missing logs "Загружено 9 из 12 лесничеств."
                    sSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                        "Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                    "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON " &
                        "Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " &
                    "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) " &
                    "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"
                    cmd = New OleDbCommand(sSQL, cn)
                    cmd.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                    rdr = cmd.ExecuteReader
                    While rdr.Read
                        ' Every block follows the same pattern. It writes the timestamp before the
                        ' run's first finding, then a blank line and the upper-cased group name
                        ' when the group changes, then the message.
                        If Not isDirty Then
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        End If
                        If codeLes <> rdr(0).ToString Then
                            codeLes = rdr(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                        End If
                        WriterTXT(fileErrors, String.Format(sMsg, rdr(1) - cntLes, rdr(1).ToString), True)
                        isDirty = True
                    End While
                    ' An OleDbConnection serves one open reader at a time, so each reader is
                    ' closed before the next command runs on cn.
                    rdr.Close()
                End If
            End If

            '!!!КОНТРОЛЬ ДАННЫХ DORRERA мест ******************************************************************************************************************
            sMsg = " В графе '{0}' строка {1} ({2} тыс. га) должна быть БОЛЬШЕ или РАВНА строки {3} ({4} тыс. га)."
            ' Subject-level pair checks: each column of dctGrp is tested against each allowed pair
            ' of dctCompare, using the unit "тыс. га".
            For Each kvplive As KeyValuePair(Of String, String) In dctGrp
                For Each kvp As KeyValuePair(Of String, String) In dctCompare
                    ' Pairs other than 200 and 300 apply to every column. 200/201 applies only to
                    ' ЛЗВПрогалины, ЛЗВЛесовосстановлениеИтого and НЗИтого, and 300/301 only to
                    ' ЛЗВЛесовосстановлениеИтого and НЗИтого. For example, ("300","301") with
                    ' ЛЗВГари is skipped.
                    If Not (kvp.Key = "200" Or kvp.Key = "300") _
                        Or (kvp.Key = "200" And (kvplive.Key = "ЛЗВПрогалины" _
                        Or kvplive.Key = "ЛЗВЛесовосстановлениеИтого" Or kvplive.Key = "НЗИтого")) _
                        Or (kvp.Key = "300" And (kvplive.Key = "ЛЗВЛесовосстановлениеИтого" _
                        Or kvplive.Key = "НЗИтого")) Then
                        ' The column name goes into the SQL text instead of a parameter because
                        ' OleDb parameters bind values, not column names.
                        sSQL = String.Format(книгаПлощадь, kvp.Key, kvp.Value, kvplive.Key)
                        cmd = New OleDbCommand(sSQL, cn)
                        rdr = cmd.ExecuteReader
                        While rdr.Read
                            If Not isDirty Then
                                WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            End If
                            If codeLes <> rdr(0).ToString Then
                                codeLes = rdr(0).ToString
                                WriterTXT(fileErrors, "", True)
                                WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                            End If
                            ' rdr(1) is the Key row's sum and rdr(2) is the Value row's sum. The
                            ' column description gets the unit through its own {0}.
                            WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvplive.Value, "тыс. га"),
                                                                kvp.Key, rdr(1).ToString, kvp.Value, rdr(2).ToString,
                                                                "тыс. га"), True)
                            isDirty = True
                        End While
                        rdr.Close()
                    End If
                Next
            Next

            ' Placeholder {3} is the unit, filled with "тыс.га" in the write below.
            sMsg = " В графе '{0}' строка 110 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 ({2} {3})."
            For Each kvplive As KeyValuePair(Of String, String) In dctGrp
                ' Subject-level check that row 110 is not less than rows 112+114+116 in the
                ' column. Like the pair checks, it reports only when the sum exceeds row 110 by
                ' more than 0.3.
                sSQL = String.Format(
                        "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                            "Sum(IIf([КодСтроки]='110',[{0}],0)) AS res1, " &
                            "Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0))  AS res2 " &
                        "FROM (Данные_12ГЛР_суб INNER JOIN Сп_СпособЛВ_12 ON " &
                            "Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ) INNER JOIN Словарь_СубъектовРФ ON " &
                            "Данные_12ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                        "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                        "HAVING (((Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0))-" &
                            "Sum(IIf([КодСтроки]='110',[{0}],0)))>0.3));", kvplive.Key)
                cmd = New OleDbCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If codeLes <> rdr(0).ToString Then
                        codeLes = rdr(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvplive.Value, "тыс.га"), rdr(1).ToString,
                                                        rdr(2).ToString, "тыс.га"), True)
                    isDirty = True
                End While
                ' Closed before the next column's query so that the shared connection is free.
                rdr.Close()
            Next

            ' The row 111 check reuses the same message layout, with 113+115+117 as the parts.
            sMsg = " В графе '{0}' строка 111 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 113+115+117 ({2} {3})."
            For Each kvplive As KeyValuePair(Of String, String) In dctGrp
                ' For row 111 against 113+115+117, HAVING tests a difference below 0 with no 0.3
                ' margin. Row 111 = 4.0 against a sum of 4.05 is already reported.
                sSQL = String.Format(
                    "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " &
                        "Sum(IIf([КодСтроки]='111',[{0}],0)) AS res1, " &
                        "Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0))  AS res2 " &
                    "FROM (Данные_12ГЛР_суб INNER JOIN Сп_СпособЛВ_12 ON " &
                        "Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ) INNER JOIN Словарь_СубъектовРФ ON " &
                        "Данные_12ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                    "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                    "HAVING (((Sum(IIf([КодСтроки]='111',[{0}],0))-" &
                        "Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0)))<0));", kvplive.Key)
                cmd = New OleDbCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If codeLes <> rdr(0).ToString Then
                        codeLes = rdr(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)

                    End If
                    WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvplive.Value, "тыс.га"), rdr(1).ToString,
                                                        rdr(2).ToString, "тыс.га"), True)
                    isDirty = True
                End While
                rdr.Close()
            Next
            '!!!КОНТРОЛЬ ДАННЫХ DORRERA (кол-во) ******************************************************************************************************************
            sMsg = " В графе '{0}' строка {1} ({2} га) должна быть БОЛЬШЕ или РАВНА строки {3} ({4} га)."
            ' Forestry-level repeat of the pair checks with the same column and pair filter. It
            ' uses the forestry template and the unit "га".
            For Each kvplive As KeyValuePair(Of String, String) In dctGrp
                For Each kvp As KeyValuePair(Of String, String) In dctCompare
                    If Not (kvp.Key = "200" Or kvp.Key = "300") _
                        Or (kvp.Key = "200" And (kvplive.Key = "ЛЗВПрогалины" _
                        Or kvplive.Key = "ЛЗВЛесовосстановлениеИтого" Or kvplive.Key = "НЗИтого")) _
                        Or (kvp.Key = "300" And (kvplive.Key = "ЛЗВЛесовосстановлениеИтого" _
                        Or kvplive.Key = "НЗИтого")) Then
                        ' At this point книга201_300 still holds the pair template, so the three
                        ' arguments fill {0}, {1} and {2} as in the subject-level loop.
                        sSQL = String.Format(книга201_300, kvp.Key, kvp.Value, kvplive.Key)
                        cmd = New OleDbCommand(sSQL, cn)
                        rdr = cmd.ExecuteReader
                        While rdr.Read
                            If Not isDirty Then
                                WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            End If
                            If codeLes <> rdr(0).ToString Then
                                codeLes = rdr(0).ToString
                                WriterTXT(fileErrors, "", True)
                                WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                            End If
                            ' The unit "га" goes both into the column description and into each
                            ' value, because forestry rows are reported in hectares.
                            WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvplive.Value, "га"),
                                                                kvp.Key, rdr(1).ToString, kvp.Value, rdr(2).ToString,
                                                                "га"), True)
                            isDirty = True
                        End While
                        rdr.Close()
                    End If
                Next
            Next

            книга201_300 = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                    "Sum(IIf([КодСтроки]='110',[{0}],0)) AS res1, " &
                    "Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0))  AS res2 " &
                "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON " &
                    "(Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " &
                    "(Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) " &
                    "INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " &
                "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодСтроки]='110',[{0}],0))-" &
                    "Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0)))<0));"
            ' By now the forestry template holds the 110 versus 112+114+116 query. Its HAVING
            ' tests a difference below 0 with no margin, unlike the subject-level 110 check.
            sMsg = " В графе '{0}' строка 110 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In dctGrp
                ' Only the column is substituted; this template's only placeholder is {0}.
                sSQL = String.Format(книга201_300, kvp.Key)
                cmd = New OleDbCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If codeLes <> rdr(0).ToString Then
                        codeLes = rdr(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvp.Value, "га"), rdr(1).ToString,
                                                        rdr(2).ToString, "га"), True)
                    isDirty = True
                End While
                rdr.Close()
            Next

            книга201_300 = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " &
                    "Sum(IIf([КодСтроки]='111',[{0}],0)) AS res1, " &
                   "Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0))  AS res2 " &
                "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON " &
                   "(Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND " &
                   "(Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) " &
                   "INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " &
                "GROUP BY Словарь_Лесничеств.НаименованиеЛесничества " &
                "HAVING (((Sum(IIf([КодСтроки]='111',[{0}],0))-" &
                   "Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0)))<0));"
            ' Forestry-level check of row 111 against 113+115+117, also with no margin, using the
            ' template reassigned just above.
            sMsg = " В графе '{0}' строка 111 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 113+115+117 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In dctGrp
                ' The template must be reassigned before this loop, or it would repeat the 110
                ' check under the 111 message.
                sSQL = String.Format(книга201_300, kvp.Key)
                cmd = New OleDbCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If codeLes <> rdr(0).ToString Then
                        codeLes = rdr(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, rdr(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(sMsg, String.Format(kvp.Value, "га"), rdr(1).ToString,
                                                        rdr(2).ToString, "га"), True)
                    isDirty = True
                End While
                rdr.Close()
            Next
            ' The Using block disposes the connection anyway. No reader is open here because each
            ' block closes its own.
            cn.Close()
        End Using
    End Sub
End Class
