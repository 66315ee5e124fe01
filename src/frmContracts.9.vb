Imports System.IO

Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks section "1" column by column. Row 15 must equal the sum of rows 16-20. In two
    ''' columns, rows 30 and 31 must not exceed row 32. The grid needs columns КодСубъектаРФ,
    ''' КодЛесничества and КодСтроки. A cell in them whose Value is Nothing throws and ends the
    ''' check with a message box.
    ''' </summary>
    Public Sub checkData_1()

        Try

            Dim stolb_err_15 As String = "В графе '{0}' строка 15 ({1} га) НЕ РАВНА сумме строк 16-20 ({2} га)."
            Dim stolb_err_32_le_30 As String = "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строки 32 ({1} га)."

            Dim groups_ColNames As New Dictionary(Of String, String)

            ' The file is created even when the section check below exits. The stream is closed at
            ' once so no handle stays open.
            If Not System.IO.File.Exists(mdlПараметры.fileErrors) Then
                Dim var_FS_fileErrors As FileStream = System.IO.File.Create(mdlПараметры.fileErrors)
                var_FS_fileErrors.Close()
            End If

            Dim sumCol_05_1 As Decimal = 0 ' Строка 15 - ВСЕГО - должна быть равна СУММЕ строк 16-20
            Dim sumCol_05_2 As Decimal = 0 ' Строки 16-20
            Dim sumCol_30_Subject As Decimal = 0 ' Строка 30
            Dim sumCol_31_subject As Decimal = 0 ' Строка 31
            Dim sumCol_44_subject As Decimal = 0 ' Строка 32

            Dim nameCol As String = ""
            Dim headerCol As String = ""
            Dim sumCol_15_Subject As Decimal = 0

            Dim KodSubject As String = ""
            Dim KodLES As String = ""
            Dim kod_str As String = ""
            Dim err_str As String = ""
            Dim sumCol_all As Decimal = 0
            Dim listErrors As New List(Of String)

            Dim koliestvo As Integer = 0

            ' Reset before the section check, so every call starts with no header written.
            Me.isDirty = False

            ' Only section "1" is checked here. For any other number the method leaves after
            ' creating the file.
            If Not ({"1"}).Contains(mdlПараметры.номерГЛР_безООПТ) Then Exit Sub

            '1.2 Если файл с ошибками открыт делаем Kill
            If System.IO.File.Exists(mdlПараметры.fileErrors) Then
                ' Every process named notepad whose window title shows the error file is ended. This happens
                ' whenever the error file exists, which it does after the lines above.
                Dim clsProcess() As System.Diagnostics.Process
                clsProcess = System.Diagnostics.Process.GetProcessesByName("notepad")
                For Each procNotepad As System.Diagnostics.Process In clsProcess
                    If procNotepad.MainWindowTitle.IndexOf(Path.GetFileNameWithoutExtension(mdlПараметры.fileErrors), StringComparison.OrdinalIgnoreCase) >= 0 Then
                        procNotepad.Kill()
                    End If
                Next
            End If

            ' This first write passes False. All later writes pass True, except the final one when
            ' no error was found.
            Call mdlOption.WriterTXT(mdlПараметры.fileErrors, "-".PadLeft(30), False)

            For col_iter As Integer = indColStart To dtGrid.Columns.Count - 1
                nameCol = dtGrid.Columns(col_iter).Name.ToString
                ' Removes every "- " from the header text, e.g. "- Покрытые" becomes "Покрытые".
                headerCol = Replace(dtGrid.Columns(col_iter).HeaderText.ToString, "- ", "")

                ' Totals are reset for each column, so values never carry over from the previous
                ' column.
                sumCol_05_1 = 0
                sumCol_05_2 = 0

                sumCol_30_Subject = 0
                sumCol_31_subject = 0
                sumCol_44_subject = 0

                'Строка 15=16...+20
                For stroki_iter As Integer = 0 To dtGrid.Rows.Count - 1

                    ' After the row loop these hold the codes of the last grid row, and the
                    ' district lookup below uses them.
                    KodSubject = dtGrid.Rows(stroki_iter).Cells("КодСубъектаРФ").Value.ToString
                    KodLES = dtGrid.Rows(stroki_iter).Cells("КодЛесничества").Value.ToString
                    kod_str = dtGrid.Rows(stroki_iter).Cells("КодСтроки").Value.ToString
                    ' ************
                    If ({"ОбщаяПлощадьЛесов", "ЛЗПокрытые"}).Contains(nameCol) Then
                        ' Rows 30-32 are read only in these two columns. Elsewhere the three
                        ' values stay 0, so the two checks against row 32 cannot report.
                        If ({"30"}).Contains(kod_str) Then
                            'строка 30
                            sumCol_30_Subject = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                        ElseIf ({"31"}).Contains(kod_str) Then
                            'строка 31
                            sumCol_31_subject = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                        ElseIf ({"32"}).Contains(kod_str) Then
                            'строка 32
                            sumCol_44_subject = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                        End If
                    End If

                    ' Row 15 is assigned and rows 16-20 are added, so if code 15 appears more than
                    ' once the last one wins. Each cell is rounded before adding, and Math.Round
                    ' rounds halves to even. Rows of 2.5 and 2.5 thus give 2 + 2 = 4, while a row
                    ' 15 of 5.0 stays 5 and is reported as a mismatch.
                    If ({"15"}).Contains(kod_str) Then
                        'строка 15
                        sumCol_05_1 = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    ElseIf ({"16", "17", "18", "19", "20"}).Contains(kod_str) Then
                        'строки 16-20
                        sumCol_05_2 += Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    End If

                Next

                ' 1.2
                ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                Dim tmpStr As Object = (From rstr In mdlПараметры.ds.Tables("Словарь_Лесничеств_БезВсе")
                          Where rstr.Field(Of String)("КодСубъектаРФ") = KodSubject And rstr.Field(Of String)("КодЛесничества") = KodLES
                          Select rstr.Field(Of String)("НаименованиеЛесничества")).ToList()(0)

                ' The lookup above throws if the dictionary table has no row for these codes, and
                ' the check then ends in the Catch.
                If sumCol_05_1 <> sumCol_05_2 Then
                    ' 1.2
                    ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                    If Not isDirty Then
                        ' "HH" is the 24-hour clock.
                        Call WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                        Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                    End If

                    ' {0} is the cleaned header, {1} row 15, {2} the rounded sum of rows 16-20.
                    Call mdlOption.WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_15, headerCol, sumCol_05_1, sumCol_05_2), True)
                    '1.2
                    Me.isDirty = True
                End If

                'Строка 30 должна быть меньше или равна строки 32
                If sumCol_44_subject < sumCol_30_Subject Then
                    ' 1.2
                    ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                    If Not isDirty Then
                        Call mdlOption.WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                        Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                    End If

                    ' {1} takes row 32 and {2} the compared row, whose code is passed as {3}.
                    Call mdlOption.WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_32_le_30, headerCol, sumCol_44_subject, sumCol_30_Subject, "30"), True)
                    '1.2
                    Me.isDirty = True
                End If

                'Строка 31 должна быть меньше или равна строки 32
                If sumCol_44_subject < sumCol_31_subject Then
                    ' 1.2
                    ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                    If Not isDirty Then
                        Call WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                        Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                    End If

                    Call mdlOption.WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_32_le_30, headerCol,
                                                                                    sumCol_44_subject, sumCol_31_subject, "31"), True)
                    '1.2
                    Me.isDirty = True
                End If

            Next

            ' 2.2
            If Me.isDirty = False Then
                'Записываем пустую строку о том что ошибок нет
                Call mdlOption.WriterTXT(mdlПараметры.fileErrors, "", False)
            End If

        Catch ex As Exception

            ' Any exception ends the whole check, and the remaining columns are not examined.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")

        End Try

    End Sub

    ''' <summary>
    ''' Checks section "12" in two passes over the columns. The first checks each row pair in
    ''' groups_Rows. The second checks row 110 against 112+114+116 and row 111 against 113+115+117.
    ''' </summary>
    Public Sub checkData_12()

        Try

            Dim stolb_err_32_le_30 As String = "В графе '{0}' строка {1} ({2} га) должна быть МЕНЬШЕ или РАВНА строки {3} ({4} га)."
            Dim stolb_err_111_ge_112 As String = "В графе '{0}' строка 111 ({1} га) должна быть БОЛЬШЕ или РАВНА сумме строк 113+115+117 ({2} га)."
            Dim stolb_err_110_ge_113 As String = "В графе '{0}' строка 110 ({1} га) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 ({2} га)."

            'Группы строк относятся к одному разделу сводной таблицы (строки 110 111 112 ..., 120 121 122 ...)
            Dim groups_Rows As New Dictionary(Of String, String) From {{"100", "101"},
                                                                       {"110", "111"}, {"112", "113"}, {"114", "115"}, {"116", "117"},
                                                                       {"120", "121"}, {"122", "123"}, {"124", "125"}, {"130", "131"}, {"132", "133"}, {"140", "141"}, {"142", "143"},
                                                                       {"200", "201"},
                                                                       {"300", "301"}}
            Dim groups_ColNames As New Dictionary(Of String, String)

            ' As in checkData_1, the file is created before the section check and closed at once.
            If Not System.IO.File.Exists(mdlПараметры.fileErrors) Then
                Dim var_FS_fileErrors As FileStream = System.IO.File.Create(mdlПараметры.fileErrors)
                var_FS_fileErrors.Close()
            End If

            Dim sumCol_30_Subject As Decimal = 0
            Dim sumCol_31_subject As Decimal = 0
            Dim sumCol_111 As Decimal = 0
            Dim sumCol_19_Subject As Decimal = 0
            Dim sumCol_110_all As Decimal = 0
            Dim sumCol_110 As Decimal = 0

            Dim nameCol As String = ""
            Dim headerCol As String = ""

            Dim KodSubject As String = ""
            Dim KodLES As String = ""
            Dim kod_str As String = ""
            Dim sumCol_23_Subject As Decimal = 0

            Dim koliestvo As Integer = 0

            ' Reset before the section check, so every call starts with no header written.
            Me.isDirty = False

            ' Only section "12" is checked here.
            If Not ({"12"}).Contains(mdlПараметры.номерГЛР_безООПТ) Then Exit Sub


            If System.IO.File.Exists(mdlПараметры.fileErrors) Then
                Dim clsProcess() As System.Diagnostics.Process
                clsProcess = System.Diagnostics.Process.GetProcessesByName("notepad")
                For Each procNotepad As System.Diagnostics.Process In clsProcess
                    If procNotepad.MainWindowTitle.IndexOf(Path.GetFileNameWithoutExtension(mdlПараметры.fileErrors), StringComparison.OrdinalIgnoreCase) >= 0 Then
                        procNotepad.Kill()
                    End If
                Next
            End If


            Call mdlOption.WriterTXT(mdlПараметры.fileErrors, "-".PadLeft(30), False)

            ' First pass: the upper row of each pair must be at least its lower row.
            For col_iter As Integer = indColStart To dtGrid.Columns.Count - 1

                sumCol_111 = 0
                sumCol_19_Subject = 0

                nameCol = dtGrid.Columns(col_iter).Name.ToString
                headerCol = Replace(dtGrid.Columns(col_iter).HeaderText.ToString, "- ", "")

                ' Keys are the upper rows and values the rows that must not exceed them. For
                ' example, row 110 = 50 with row 111 = 60 is reported.
                For Each grRows In groups_Rows

                    sumCol_30_Subject = 0
                    sumCol_31_subject = 0

                    For stroki_iter As Integer = 0 To dtGrid.Rows.Count - 1

                        KodSubject = dtGrid.Rows(stroki_iter).Cells("КодСубъектаРФ").Value.ToString
                        KodLES = dtGrid.Rows(stroki_iter).Cells("КодЛесничества").Value.ToString
                        kod_str = dtGrid.Rows(stroki_iter).Cells("КодСтроки").Value.ToString

                        'значение строк 100,110,120,130,140 должно быть больше строк 101,111,121,131,141 соответственно

                        If grRows.Key = kod_str Then
                            'Строка is 100 or 110 or 120 or ... 140
                            sumCol_30_Subject = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                        ElseIf grRows.Value = kod_str Then
                            'Строка is 101 or 111 or 121 or ... 141
                            sumCol_31_subject = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                        End If

                    Next ' Цикл по строкам формы ГЛР

                    ' The lookup runs once per group, always with the codes of the last grid row.
                    ' ToList()(0) throws if no dictionary row matches.
                    Dim tmpStr As Object = (From rstr In mdlПараметры.ds.Tables("Словарь_Лесничеств_БезВсе")
                        Where rstr.Field(Of String)("КодСубъектаРФ") = KodSubject And rstr.Field(Of String)("КодЛесничества") = KodLES
                        Select rstr.Field(Of String)("НаименованиеЛесничества")).ToList()(0) 'Или Наименование субъекта или наименование лесничества

                    ' Groups 200 and 300 are checked only in the listed columns. All other groups
                    ' are checked in every column.
                    If Not (grRows.Key = "200" Or grRows.Key = "300") Or
                       (grRows.Key = "200" And (nameCol = "ЛЗВПрогалины" Or nameCol = "ЛЗВЛесовосстановлениеИтого" Or nameCol = "НЗИтого")) Or
                       (grRows.Key = "300" And (nameCol = "ЛЗВЛесовосстановлениеИтого" Or nameCol = "НЗИтого")) Then
                        If sumCol_30_Subject < sumCol_31_subject Then
                            ' 1.2
                            ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                            If Not isDirty Then
                                Call mdlOption.WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                                Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                                Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                            End If

                            ' Here {1} and {2} are the lower row and its value, and {3} and {4}
                            ' the upper row and its value.
                            Call WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_32_le_30, headerCol, grRows.Value, sumCol_31_subject, grRows.Key, sumCol_30_Subject), True)

                            '1.2
                            Me.isDirty = True
                        End If
                    End If

                    If sumCol_111 < sumCol_19_Subject Then
                        ' 1.2
                        ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                        If Not isDirty Then
                            Call mdlOption.WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                            Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                        End If

                        Call WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_111_ge_112, headerCol, sumCol_111, sumCol_19_Subject), True)

                        '1.2
                        Me.isDirty = True
                    End If

                Next

            Next 'Цикл по колонкам

            ' Second pass: each parent row must be at least the sum of its detail rows. All four
            ' totals are reset per column.
            For col_iter As Integer = indColStart To dtGrid.Columns.Count - 1

                sumCol_111 = 0
                sumCol_19_Subject = 0
                sumCol_110_all = 0
                sumCol_110 = 0

                nameCol = dtGrid.Columns(col_iter).Name.ToString
                headerCol = Replace(dtGrid.Columns(col_iter).HeaderText.ToString, "- ", "")

                For stroki_iter As Integer = 0 To dtGrid.Rows.Count - 1

                    KodSubject = dtGrid.Rows(stroki_iter).Cells("КодСубъектаРФ").Value.ToString
                    KodLES = dtGrid.Rows(stroki_iter).Cells("КодЛесничества").Value.ToString
                    kod_str = dtGrid.Rows(stroki_iter).Cells("КодСтроки").Value.ToString
                    ' ************
                    If ({"110"}).Contains(kod_str) Then
                        'строка 110 - Покрытая лесной растительностью земельная площадь не дающих древесины лесных земель, га для всех лесничеств
                        sumCol_110_all = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    ElseIf ({"112", "114", "116"}).Contains(kod_str) Then
                        'строка 112 - Покрытая лесной растительностью земельная площадь не дающих древесины лесных земель, га из нее гари, редины, пустыри, пески, прогалины и дру
                        'строка 114 - Покрытая лесной растительностью земельная площадь не дающих древесины лесных земель, га: Ядровая зона государственных природных заповедников, национальных парков и природных парков (далее - природных парков)
                        'строка 116 - Покрытая лесной растительностью земельная площадь не дающих древесины лесных земель, га: из нее гари, редины, пустыри, пески, прогалины и другие
                        sumCol_110 += Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    End If

                    ' Row 111 is assigned and rows 113, 115 and 117 are added, each rounded first
                    ' as in checkData_1.
                    If ({"111"}).Contains(kod_str) Then
                        'строка 111 - Покрытая лесной растительностью земельная площадь нетехнической мелиорации древесных насаждений лесных земель, га
                        sumCol_111 = Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    ElseIf ({"113", "115", "117"}).Contains(kod_str) Then
                        'строка 113 - Покрытая лесной растительностью земельная площадь нетехнической мелиорации древесных насаждений лесных земель, га: Из нее не дающих древесины земельных участков, га
                        'строка 115 - Покрытая лесной растительностью земельная площадь нетехнической мелиорации древесных насаждений лесных земель, га: Ядровая зона природных парков, га
                        'строка 117 - Покрытая лесной растительностью земельная площадь нетехнической мелиорации древесных насаждений лесных земель, га: Ядровая зона природных парков, га
                        sumCol_19_Subject += Math.Round(dtGrid.Rows(stroki_iter).Cells(col_iter).Value, 0)
                    End If

                Next

                Dim tmpStr As Object = (From rstr In mdlПараметры.ds.Tables("Словарь_Лесничеств_БезВсе")
                      Where rstr.Field(Of String)("КодСубъектаРФ") = KodSubject And rstr.Field(Of String)("КодЛесничества") = KodLES
                      Select rstr.Field(Of String)("НаименованиеЛесничества")).ToList()(0)

                ' For example, 110 = 100 with 112 = 40, 114 = 35 and 116 = 30 sums to 105, which
                ' exceeds 100 and is reported.
                If sumCol_110_all < sumCol_110 Then 'Условие проверки
                    ' 1.2
                    ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                    If Not isDirty Then
                        Call mdlOption.WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                        Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                    End If

                    Call WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_110_ge_113, headerCol, sumCol_110_all, sumCol_110), True)

                    '1.2
                    Me.isDirty = True
                End If

                ' For example, 111 = 20 with 113 = 8, 115 = 7 and 117 = 6 sums to 21, which
                ' exceeds 20 and is reported.
                If sumCol_111 < sumCol_19_Subject Then 'Условие проверки
                    ' 1.2
                    ' Если обрабатывается лесничество, то ошибки пишем в файл (предварительно записав в файл название лесничества в верхний регистр "РЯМСОЕ")
                    If Not isDirty Then
                        Call mdlOption.WriterTXT(mdlПараметры.fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        Call WriterTXT(mdlПараметры.fileErrors, tmpStr.ToString.ToUpper, True)
                        Call WriterTXT(mdlПараметры.fileErrors, "".PadLeft(30, " "), True)
                    End If

                    Call WriterTXT(mdlПараметры.fileErrors, String.Format(stolb_err_111_ge_112, headerCol, sumCol_111, sumCol_19_Subject), True)

                    '1.2
                    Me.isDirty = True
                End If

            Next

            ' 2.2
            If Me.isDirty = False Then
                'Записываем пустую строку о том что ошибок нет
                Call mdlOption.WriterTXT(mdlПараметры.fileErrors, "", False)
            End If

        Catch ex As Exception

            ' Any exception ends both passes, and the remaining columns are not examined.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")


        End Try

    End Sub


End Class
