' Reacts to each committed edit in dtGrid. It first turns a cleared cell into zero, or into DBNull
' for date columns, then calls m_setValue and enforces "part must not exceed total" rules picked
' by the form numbers номерГЛР and номерГЛР_безООПТ. For most forms it then refreshes totals in
' two places: the code-keyed total rows of the shared table ds.Tables("Данные") for the edited
' row's subject and forestry, and the total columns inside the edited grid row. Writing a grid
' cell raises CellValueChanged again, so a detail edit cascades through this same handler into its
' subtotal and from there into the grand total. Any failure, including the missing-code check,
' ends in the Catch, which shows the message and keeps whatever was already written.
Partial Public Class frmContracts
    Inherits Form

    ''' <summary>
    ''' Runs after the grid has committed the new value, so every read of the edited cell below sees
    ''' it. indColStart, номерГЛР, номерГЛР_безООПТ and ds are class-level state that this handler
    ''' reads but never assigns. It changes ds only through rows of the Данные table.
    ''' </summary>
    Private Sub dtGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dtGrid.CellValueChanged
        Try
            ' Mono also raises this event when the current cell is left unedited (the hidden key
            ' column at load among them); key columns before indColStart are never edited.
            If e.RowIndex >= 0 And e.ColumnIndex >= indColStart Then
                ' Running total for the Данные sums below; it is reset before each total is taken.
                Dim r_sum As Decimal = 0
                ' Name of the edited column; the form branches further down reload it and match
                ' column groups by substrings of it.
                Dim col As String = dtGrid.Columns(e.ColumnIndex).Name.ToString
                ' A DBNull code converts to an empty string, which the check below turns into an
                ' error; a cell holding Nothing throws here and lands in the Catch as well.
                Dim субъект As String = dtGrid.Rows(e.RowIndex).Cells("КодСубъектаРФ").Value.ToString
                Dim лесничество As String = dtGrid.Rows(e.RowIndex).Cells("КодЛесничества").Value.ToString
                ' Filter template for finding a total row in Данные: {0} is the code, {1} and {2}
                ' the subject and forestry. The code column depends on the form. номерГЛР "8"
                ' gives КодВидаРубок; otherwise номерГЛР_безООПТ "17" gives КодТипаДороги, "12"
                ' КодСЛ, "2" КодПороды, and any other value КодВидыМероприятий. For "12" the
                ' template is "КодСЛ='{0}' AND КодСубъектаРФ='{1}' AND КодЛесничества='{2}'". The
                ' same choice is repeated below when the grid's code column is picked, so the two
                ' must stay in step.
                Dim sql As String = IIf(номерГЛР = "8", "КодВидаРубок='{0}'", IIf(номерГЛР_безООПТ = "17", "КодТипаДороги='{0}'", IIf(номерГЛР_безООПТ = "12", "КодСЛ='{0}'", IIf(номерГЛР_безООПТ = "2", "КодПороды='{0}'", "КодВидыМероприятий='{0}'")))) & " AND КодСубъектаРФ='{1}' AND КодЛесничества='{2}'" 'В зависимости от ГЛР
                ' Checked before any cell or table is written, so a row lacking either code
                ' changes nothing; the exception is shown by the Catch.
                If (субъект = "" Or лесничество = "") Then Throw New MyException("Не могу взять коды субъекта и лесничества!")

                ' Column-name prefixes filled by the form branches below; only one branch runs per
                ' call and each call starts them empty.
                Dim строка_с_колонками_СУММ As String = ""
                Dim строка_с_колонками_ЛВ As String = ""
                Dim строка_с_колонками_ЛХ As String = ""
                Dim строка_с_колонками_ЛС As String = ""
                Dim строка_итого As String = ""
                ' Holds the Сумма/Сумма2 entry being totalled, so the LINQ queries below can
                ' capture it.
                Dim con As KeyValuePair(Of String, String)



                ' A cleared numeric cell becomes 0.0 and the handler stops. That assignment raises
                ' this event again, and the second pass, now seeing 0, runs the checks and totals.
                ' Whether the column counts as a date is judged by the name of the grid's current
                ' cell column.
                If sender.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString = "" And (dtGrid.Columns(dtGrid.CurrentCell.ColumnIndex).Name.ToString.Contains("Дата") = False) Then
                    dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0.0
                    Exit Sub
                End If

                ' A cleared date column gets DBNull instead of zero, and nothing further is
                ' computed for it.
                If sender.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString = "" And dtGrid.Columns(dtGrid.CurrentCell.ColumnIndex).Name.ToString.Contains("Дата") Then
                    dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
                    Exit Sub
                End If

                ' Called only once the empty-cell cases are out of the way, and before the checks
                ' below read the row.
                Call m_setValue(e.RowIndex, e.ColumnIndex)

                ' Each form requires that a "part" column not exceed its "total" column in the
                ' edited row. On a breach the user is told and the part is set to 0, which raises
                ' this event again for that column. For example, ОбъёмВыполнение 5 with
                ' ОбъёмВыполнениеЛица 7 shows the message, and ОбъёмВыполнениеЛица becomes 0. The
                ' cell values are compared as Objects through late binding.
                If номерГЛР_безООПТ = "16" Or номерГЛР_безООПТ = "15" Then
                    If dtGrid.Rows(e.RowIndex).Cells("ОбъёмВыполнение").Value < dtGrid.Rows(e.RowIndex).Cells("ОбъёмВыполнениеЛица").Value Then
                        MsgBox("Значение графы 'в т.ч. лицами, использующими леса' (" & dtGrid.Rows(e.RowIndex).Cells("ОбъёмВыполнениеЛица").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'выполненный, всего' (" & dtGrid.Rows(e.RowIndex).Cells("ОбъёмВыполнение").Value.ToString & ")")
                        dtGrid.Rows(e.RowIndex).Cells("ОбъёмВыполнениеЛица").Value = 0
                    End If
                ElseIf номерГЛР_безООПТ = "17" Then
                    ' Form 17: АрендаОП is the part of ВсегоОП.
                    If dtGrid.Rows(e.RowIndex).Cells("ВсегоОП").Value < dtGrid.Rows(e.RowIndex).Cells("АрендаОП").Value Then
                        MsgBox("Значение графы 'Общего пользования, в т.ч. на лесных участках' (" & dtGrid.Rows(e.RowIndex).Cells("АрендаОП").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'Общего пользования, всего' (" & dtGrid.Rows(e.RowIndex).Cells("ВсегоОП").Value.ToString & ")")
                        dtGrid.Rows(e.RowIndex).Cells("АрендаОП").Value = 0
                    End If
                ElseIf номерГЛР_безООПТ = "1" Then
                    If dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value < dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value Then
                        ' The IIf prints a zero total as 0 rather than its stored text. CDbl
                        ' parses that text with the current culture, so a total that does not
                        ' parse throws into the Catch before the message appears and before the
                        ' part is reset.
                        MsgBox("Значение графы 'покрытые, в т.ч. лесные культуры, га' (" & dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'покрытые, всего, га' (" & IIf(CDbl(dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString) = 0, 0, dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString) & ")")
                        dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value = 0
                    End If

                    ' Rows with КодСтроки 30 or 31 carry one more bound: ЛЗПокрытые must not
                    ' exceed ОбщаяПлощадьЛесов. The ЛЗП branch further down does not recompute
                    ' ОбщаяПлощадьЛесов for these two rows, so here it acts as a fixed limit.
                    If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString = "30" Or dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString = "31" Then
                        If dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value > dtGrid.Rows(e.RowIndex).Cells("ОбщаяПлощадьЛесов").Value Then
                            MsgBox("Значение графы 'покрытые, всего, га' (" & dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'Общая площадь лесов, га' (" & dtGrid.Rows(e.RowIndex).Cells("ОбщаяПлощадьЛесов").Value.ToString & ")")
                            dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value = 0
                        End If
                    End If

                ElseIf номерГЛР_безООПТ = "13" Then
                    ' Form 13: НесомкнувшиесяНеуд is the part of НесомкнувшиесяВсего.
                    If dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяВсего").Value < dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяНеуд").Value Then
                        MsgBox("Значение графы 'в т.ч. перестойные, га' (" & dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяНеуд").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'несомкнувшиеся, всего, га' (" & IIf(CDbl(dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяВсего").Value.ToString) = 0, 0, dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяВсего").Value.ToString) & ")")
                        dtGrid.Rows(e.RowIndex).Cells("НесомкнувшиесяНеуд").Value = 0
                    End If
                ElseIf номерГЛР_безООПТ = "2" Then
                    ' Form 2 checks two independent pairs, area and stock. Both checks always run,
                    ' so one edit can reset both Перестойные cells if the other pair was already
                    ' out of order.
                    If dtGrid.Rows(e.RowIndex).Cells("ПлощадьСпелыеПерестойные").Value < dtGrid.Rows(e.RowIndex).Cells("ПлощадьПерестойные").Value Then
                        MsgBox("Значение графы 'в т.ч. перестойные, га' (" & dtGrid.Rows(e.RowIndex).Cells("ПлощадьПерестойные").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'в т.ч. спелые и перестойные, га' (" & IIf(CDbl(dtGrid.Rows(e.RowIndex).Cells("ПлощадьСпелыеПерестойные").Value.ToString) = 0, 0, dtGrid.Rows(e.RowIndex).Cells("ПлощадьСпелыеПерестойные").Value.ToString) & ")")
                        dtGrid.Rows(e.RowIndex).Cells("ПлощадьПерестойные").Value = 0
                    End If

                    If dtGrid.Rows(e.RowIndex).Cells("ЗапасСпелыеПерестойные").Value < dtGrid.Rows(e.RowIndex).Cells("ЗапасПерестойные").Value Then
                        MsgBox("Значение графы 'Общий запас, в т.ч. перестойные, млн куб. м' (" & dtGrid.Rows(e.RowIndex).Cells("ЗапасПерестойные").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'Общий запас, спелые и перестойные, млн куб. м' (" & IIf(CDbl(dtGrid.Rows(e.RowIndex).Cells("ЗапасСпелыеПерестойные").Value.ToString) = 0, 0, dtGrid.Rows(e.RowIndex).Cells("ЗапасСпелыеПерестойные").Value.ToString) & ")")
                        dtGrid.Rows(e.RowIndex).Cells("ЗапасПерестойные").Value = 0
                    End If
                End If

                ' Forms 9, 16 and 14 only validate; no totals are computed for them.
                If {"9", "16", "14"}.Contains(номерГЛР_безООПТ) Then Exit Sub
                'Вычисляем итоговые значения***

                If номерГЛР <> "4" And номерГЛР <> "1" And номерГЛР <> "13" Then
                    ' For forms other than 4, 1 and 13, tested on номерГЛР here while the later
                    ' branches test номерГЛР_безООПТ. The row's Сумма and Сумма2 cells may each
                    ' name one code. Each non-empty one is used twice: as a column name of Данные
                    ' whose values are summed over all rows of this subject and forestry, and as
                    ' the code that finds the total row receiving that sum.
                    Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                            {"Сумма", dtGrid.Rows(e.RowIndex).Cells("Сумма").Value.ToString},
                            {"Сумма2", dtGrid.Rows(e.RowIndex).Cells("Сумма2").Value.ToString}
                        }
                    ' Empty entries are skipped, so a row with neither Сумма nor Сумма2 feeds no
                    ' total.
                    For Each total As KeyValuePair(Of String, String) In dic
                        If total.Value <> "" Then
                            con = total
                            ' CDec below needs every value in that column of the matching rows to
                            ' be numeric text; an empty or non-numeric value throws into the
                            ' Catch.
                            r_sum = 0
                            'find sum
                            r_sum = (From row In ds.Tables("Данные")
                                     Let value = row(con.Value).ToString
                                     Let cdS = row.Field(Of String)("КодСубъектаРФ")
                                     Let cdL = row.Field(Of String)("КодЛесничества")
                                     Where cdS = субъект And cdL = лесничество
                                     Select CDec(value)).Sum
                            'вставка в датагрид


                            Dim фильтр As String = String.Format(sql, con.Value, субъект, лесничество)

                            ' If the filter matches several rows, only the first is used as the
                            ' target.
                            Dim строка_таблицы As DataRow() = ds.Tables("Данные").Select(фильтр)
                            If строка_таблицы.Count > 0 Then
                                ' Position of that row in Данные, used below to write into it by
                                ' index.
                                Dim index As Integer = ds.Tables("Данные").Rows.IndexOf(строка_таблицы(0))
                                строка_с_колонками_СУММ = IIf(номерГЛР = "8", "КодВидаРубок", IIf(номерГЛР_безООПТ = "17", "КодТипаДороги", IIf(номерГЛР_безООПТ = "12", "КодСЛ", IIf(номерГЛР_безООПТ = "2", "КодПороды", "КодВидыМероприятий"))))

                                ' Selects the grid rows of the same subject and forestry whose
                                ' code column holds the code. The query is lazy: Count runs it and
                                ' the For Each runs it again, and each run reads the grid as it is
                                ' at that moment.
                                Dim строки = From r In dtGrid.Rows
                                             Let код = CType(r, DataGridViewRow).Cells(строка_с_колонками_СУММ).Value.ToString
                                             Let cdS = CType(r, DataGridViewRow).Cells("КодСубъектаРФ").Value.ToString
                                             Let cdL = CType(r, DataGridViewRow).Cells("КодЛесничества").Value.ToString
                                             Where cdS = субъект And cdL = лесничество And код = con.Value
                                             Select r

                                ' Nothing is written unless both the table row and at least one
                                ' grid row exist.
                                If index <> -1 And строки.Count > 0 Then

                                    ' If the target row itself has a Сумма entry, the sum goes
                                    ' into column col of its grid rows. Each such write raises
                                    ' this event for that row, so totals can roll up further.
                                    ' Otherwise the sum goes straight into the table at the edited
                                    ' column's position, which relies on grid and table columns
                                    ' sharing indexes.
                                    If ds.Tables("Данные").Rows(index).Item("Сумма").ToString <> "" Then
                                        For Each row As Object In строки
                                            ' Math.Round to 7 places rounds half to even:
                                            ' 0.12345675 becomes 0.1234568 and 0.12345665 becomes
                                            ' 0.1234566.
                                            CType(row, DataGridViewRow).Cells(col).Value = Math.Round(r_sum, 7)
                                        Next
                                    Else
                                        ds.Tables("Данные").Rows(index).Item(e.ColumnIndex) = Math.Round(r_sum, 7)

                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf номерГЛР = "4" Then
                    ' Form 4: for each of three columns, the values of this subject's and
                    ' forestry's rows named " ИТОГО", with the leading space, are summed. The sum
                    ' is stored in the first such row of Данные.
                    Dim столбец As String = ""
                    For Each item As String In {"Площадь", "КолКвартал", "КолВыдел"}
                        столбец = item
                        ' CInt rounds half to even, so 2.5 counts as 2 and 3.5 as 4; DBNull or
                        ' text it cannot parse throws into the Catch.
                        r_sum = 0
                        'find sum
                        r_sum = (From row In ds.Tables("Данные")
                                 Let cdS = row.Field(Of String)("КодСубъектаРФ")
                                 Let cdL = row.Field(Of String)("КодЛесничества")
                                 Let sUL = row.Field(Of String)("НаименованиеУчЛесничества")
                                 Where cdS = субъект And cdL = лесничество And sUL = " ИТОГО"
                                 Select CInt(row(столбец))).Sum
                        'вставка в датагрид
                        Dim строка_таблицы As DataRow() = ds.Tables("Данные").Select("КодСубъектаРФ='" & субъект & "' AND КодЛесничества='" & лесничество & "' AND НаименованиеУчЛесничества=' ИТОГО'")
                        ' Stays -1 when no ИТОГО row exists, and the write is then skipped.
                        Dim index As Integer = -1
                        If строка_таблицы.Count > 0 Then index = ds.Tables("Данные").Rows.IndexOf(строка_таблицы(0))

                        If index <> -1 Then ds.Tables("Данные").Rows(index).Item(столбец) = r_sum
                    Next
                End If

                'строка с суммированием - Охрана
                If номерГЛР = "8" Then
                    ' Form 8: columns are grouped by the part of their name up to and including
                    ' the first of "Хв", "Тв" or "Мя" found in col.
                    Dim i_start_на_ЗС As Integer = -1
                    Dim g_ОС_Суммарно As Decimal = 0
                    ' Defaults to 0, so the target total column must exist; without it the sum is
                    ' written into the grid's first column.
                    Dim i_ОС_Суммарно As Integer = 0
                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    строка_с_колонками_ЛВ = ""
                    Dim r As Decimal = 0

                    Dim lst_все As New List(Of String) From {"Хв", "Тв", "Мя"}

                    For Each s_start_на_зс In lst_все
                        ' For a column named "АХвБ", IndexOf gives 1 and Substring(0, 3) gives the
                        ' prefix "АХв".
                        i_start_на_ЗС = col.IndexOf(s_start_на_зс)
                        If i_start_на_ЗС <> -1 Then
                            строка_с_колонками_ЛВ = col.Substring(0, i_start_на_ЗС + 2)
                            Exit For
                        End If
                    Next

                    If строка_с_колонками_ЛВ <> "" Then
                        ' A detail column, naming neither Всего nor Итого: every column containing
                        ' the prefix but not "Итого", the edited one included, is summed into
                        ' prefix + "Итого". Writing that cell raises this event for the Итого
                        ' column, which takes the branch below. A column with "Всего" but no
                        ' "Итого" matches neither branch and changes nothing.
                        If col.Contains("Всего") = False And col.Contains("Итого") = False Then
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки
                                If dtGrid.Columns(i).Name = строка_с_колонками_ЛВ + "Итого" Then i_ОС_Суммарно = i

                                If dtGrid.Columns(i).Name.Contains(строка_с_колонками_ЛВ) And dtGrid.Columns(i).Name.Contains("Итого") = False Then
                                    ' Cells that do not parse as Decimal add nothing instead of
                                    ' failing.
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОС_Суммарно = g_ОС_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОС_Суммарно).Value = g_ОС_Суммарно
                        ElseIf col.Contains("Итого") Then 'в случае, если меняем данные колонки ОС 
                            строка_с_колонками_ЛВ = Mid(dtGrid.Columns(e.ColumnIndex).Name.ToString, 1, Len(dtGrid.Columns(e.ColumnIndex).Name.ToString) - 5)
                            Dim строка_с_суммарным_значением As String = Mid(строка_с_колонками_ЛВ, 1, Len(строка_с_колонками_ЛВ) - 2)
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки
                                If dtGrid.Columns(i).Name = строка_с_суммарным_значением + "Всего" Then i_ОС_Суммарно = i

                                If dtGrid.Columns(i).Name.Contains(строка_с_суммарным_значением) And dtGrid.Columns(i).Name.Contains("Итого") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОС_Суммарно = g_ОС_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОС_Суммарно).Value = g_ОС_Суммарно
                        End If
                    End If
                ElseIf номерГЛР_безООПТ = "17" Then
                    ' Form 17: columns are grouped by the first of "ЛВ" or "ЛХ" found in col; the
                    ' prefix itself is only tested for being non-empty.
                    Dim i_start_на_ЗС As Integer = -1
                    Dim g_ОЗС_ВСЕГО_Суммарно As Decimal = 0
                    Dim i_ОЗС_ВСЕГО_Суммарно As Integer = 0
                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    строка_с_колонками_ЛХ = ""
                    Dim r As Decimal = 0

                    Dim list_ЛХ_ЛВ As New List(Of String) From {"ЛВ", "ЛХ"}

                    For Each s_start_на_зс In list_ЛХ_ЛВ
                        i_start_на_ЗС = col.IndexOf(s_start_на_зс)
                        If i_start_на_ЗС <> -1 Then
                            строка_с_колонками_ЛХ = col.Substring(0, i_start_на_ЗС + 2)
                            Exit For
                        End If
                    Next

                    If строка_с_колонками_ЛХ <> "" Then
                        ' An ЛВ column without ОП: all ЛВ columns except ВсегоЛВ are summed into
                        ' ВсегоЛВ. Editing ВсегоЛВ itself lands here too, and the typed value is
                        ' replaced by the sum of its parts.
                        If col.Contains("ОП") = False And col.Contains("ЛХ") = False Then 'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки

                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ВсегоЛВ" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛВ") And dtGrid.Columns(i).Name.Contains("ВсегоЛВ") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        ElseIf col.Contains("ОП") = False And col.Contains("ЛВ") = False Then
                            'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки

                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                ' The same rule for ЛХ columns without ОП, summed into ВсегоЛХ.
                                If dtGrid.Columns(i).Name = "ВсегоЛХ" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛХ") And dtGrid.Columns(i).Name.Contains("ВсегоЛХ") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        End If
                    End If

                    'а тут таже сума, но только по столбцам ВСЕГО (которые относятся к ЛВ, ОП и ЛХ для строк 100-320

                    g_ОЗС_ВСЕГО_Суммарно = 0
                    строка_с_колонками_ЛХ = ""
                    ' Runs on every form-17 edit, ОП columns included. Всего is rebuilt from
                    ' ВсегоЛВ plus every column containing ВсегоЛХ or ВсегоОП, reading the
                    ' subtotal just written above. With ВсегоЛВ 3, ВсегоЛХ 2 and ВсегоОП 4, Всего
                    ' becomes 9.
                    For i As Integer = 0 To dtGrid.Columns.Count - 1
                        If dtGrid.Columns(i).Name = "Всего" Then i_ОЗС_ВСЕГО_Суммарно = i 'Индекс суммируемой таблицы
                        'В данном случае это "Всего" - Всего по ЛВ+Всего по ЛХ ... - это для строки 10
                        If dtGrid.Columns(i).Name = "ВсегоЛВ" Or dtGrid.Columns(i).Name.Contains("ВсегоЛХ") Or dtGrid.Columns(i).Name.Contains("ВсегоОП") Then
                            If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                            End If
                        End If
                    Next

                    dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                ElseIf номерГЛР_безООПТ = "2" Then
                    ' Form 2: two separate sums, one over the area columns into ПлощадьВсего and
                    ' one over the stock columns into ЗапасВсего, chosen by which word col
                    ' contains.
                    Dim i_start_на_ЗС As Integer = -1
                    Dim g_ОЗС_ВСЕГО_Суммарно As Decimal = 0
                    Dim i_ОЗС_ВСЕГО_Суммарно As Integer = 0
                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    Dim r As Decimal = 0
                    g_ОЗС_ВСЕГО_Суммарно = 0
                    'Поиск начала суммирования
                    Dim список_фильтров As New List(Of String) From {"Площадь", "Запас"}
                    ' Only whether a two-character prefix was found matters below; its text is not
                    ' used.
                    For Each фильтр In список_фильтров
                        i_start_на_ЗС = col.IndexOf(фильтр)
                        If i_start_на_ЗС <> -1 Then
                            строка_с_колонками_ЛС = col.Substring(0, i_start_на_ЗС + 2)
                            Exit For
                        End If
                    Next

                    If строка_с_колонками_ЛС <> "" Then
                        ' Editing ПлощадьВсего lands here too, and the typed value is replaced by
                        ' the sum.
                        If col.Contains("Площадь") Then 'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ПлощадьВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                ' ПлощадьПерестойные is left out because the check above treats it
                                ' as part of ПлощадьСпелыеПерестойные, which is summed.
                                ' ЗапасПерестойные is left out of the stock sum below for the same
                                ' reason.
                                If dtGrid.Columns(i).Name.Contains("Площадь") And dtGrid.Columns(i).Name.Contains("ПлощадьВсего") = False And dtGrid.Columns(i).Name.Contains("ПлощадьПерестойные") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        ElseIf col.Contains("Запас") Then
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ЗапасВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("Запас") And dtGrid.Columns(i).Name.Contains("ЗапасВсего") = False And dtGrid.Columns(i).Name.Contains("ЗапасПерестойные") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        End If
                    End If
                ElseIf номерГЛР_безООПТ = "1" Then

                    ' Form 1: an edit is routed by the group col belongs to. Each route rebuilds
                    ' its own subtotal and then the totals above it, ending with ОбщаяПлощадьЛесов
                    ' = ЛЗВсего + НЗВсего.
                    Dim i_start_на_ЗС As Integer = -1
                    Dim g_ОЗС_ВСЕГО_Суммарно As Decimal = 0
                    Dim i_ОЗС_ВСЕГО_Суммарно As Integer = 0
                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    Dim r As Decimal = 0
                    Dim lst_все As New List(Of String) From {"НЗ", "ЛЗ"}

                    For Each s_start_на_зс In lst_все
                        i_start_на_ЗС = col.IndexOf(s_start_на_зс)
                        If i_start_на_ЗС <> -1 Then
                            строка_с_колонками_ЛС = col.Substring(0, i_start_на_ЗС + 2)
                            Exit For
                        End If
                    Next

                    If строка_с_колонками_ЛС <> "" Then
                        ' An НЗ detail: НЗВсего is rebuilt from the other НЗ columns, then
                        ' ОбщаяПлощадьЛесов from ЛЗВсего and НЗВсего. With ЛЗВсего 38 and НЗВсего
                        ' 12 it becomes 50.
                        If col.Contains("НЗ") And col.Contains("НЗВсего") = False Then 'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "НЗВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("НЗ") And dtGrid.Columns(i).Name.Contains("НЗВсего") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ОбщаяПлощадьЛесов" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗВсего") Or dtGrid.Columns(i).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                        ElseIf col.Contains("ЛЗВ") And col.Contains("Всего") = False And col.Contains("ЛЗВЛесовосстановлениеИтого") = False Then
                            ' An ЛЗВ detail. "Всего" must be excluded because "ЛЗВсего" itself
                            ' begins with "ЛЗВ" and would otherwise be counted.
                            ' ЛЗВЛесовосстановлениеИтого is rebuilt first, then ЛЗВсего, then
                            ' ОбщаяПлощадьЛесов, each reading the value just written.
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ЛЗВЛесовосстановлениеИтого" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗВ") And dtGrid.Columns(i).Name.Contains("ЛЗВЛесовосстановлениеИтого") = False And dtGrid.Columns(i).Name.Contains("Всего") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ЛЗВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                ' ЛЗВсего is the sum of every ЛЗН column,
                                ' ЛЗВЛесовосстановлениеИтого and ЛЗПокрытые. With ЛЗН columns of
                                ' 10 and 5, Лесовосстановление 3 and Покрытые 20, it is 38.
                                If dtGrid.Columns(i).Name.Contains("ЛЗН") Or dtGrid.Columns(i).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(i).Name = "ЛЗПокрытые" Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ОбщаяПлощадьЛесов" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗВсего") Or dtGrid.Columns(i).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                        ElseIf col.Contains("ЛЗН") Then
                            ' An ЛЗН detail skips the ЛЗВ subtotal and rebuilds only ЛЗВсего and
                            ' ОбщаяПлощадьЛесов.
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ЛЗВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗН") Or dtGrid.Columns(i).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(i).Name = "ЛЗПокрытые" Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ОбщаяПлощадьЛесов" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗВсего") Or dtGrid.Columns(i).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        ElseIf col.Contains("ЛЗП") And col.Contains("ЛесКультуры") = False Then
                            ' ЛЗПокрытые, as opposed to ЛЗПокрытыеЛесКультуры, feeds ЛЗВсего and
                            ' ОбщаяПлощадьЛесов. In rows coded 30 and 31 neither total is touched,
                            ' and only the limit checked above applies.
                            If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "30" And dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "31" Then 'Если бы эти строки (30 и 31), то суммировали бы не через столбец через сумму строк, а подругому
                                g_ОЗС_ВСЕГО_Суммарно = 0
                                For i As Integer = 0 To dtGrid.Columns.Count - 1
                                    If dtGrid.Columns(i).Name = "ЛЗВсего" Then i_ОЗС_ВСЕГО_Суммарно = i
                                    If dtGrid.Columns(i).Name.Contains("ЛЗН") Or dtGrid.Columns(i).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(i).Name = "ЛЗПокрытые" Then
                                        If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                            g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                        End If
                                    End If
                                Next

                                dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно

                            End If

                            g_ОЗС_ВСЕГО_Суммарно = 0
                            If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "30" And dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "31" Then 'Если бы эти строки (30 и 31), то суммировали бы не через столбец через сумму строк, а подругому
                                For i As Integer = 0 To dtGrid.Columns.Count - 1
                                    If dtGrid.Columns(i).Name = "ОбщаяПлощадьЛесов" Then i_ОЗС_ВСЕГО_Суммарно = i
                                    If dtGrid.Columns(i).Name.Contains("ЛЗВсего") Or dtGrid.Columns(i).Name.Contains("НЗВсего") Then
                                        If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                            g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                        End If
                                    End If
                                Next

                                dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                            End If
                        End If
                    End If
                ElseIf номерГЛР_безООПТ = "12" Then

                    ' Form 12: like form 1, but only the two subtotals НЗИтого and
                    ' ЛЗВЛесовосстановлениеИтого are rebuilt; there is no higher total.
                    Dim i_start_на_ЗС As Integer = -1
                    Dim g_ОЗС_ВСЕГО_Суммарно As Decimal = 0
                    Dim i_ОЗС_ВСЕГО_Суммарно As Integer = 0
                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    Dim r As Decimal = 0
                    Dim lst_все As New List(Of String) From {"ЛЗВ", "НЗ"}

                    For Each s_start_на_зс In lst_все
                        i_start_на_ЗС = col.IndexOf(s_start_на_зс)
                        If i_start_на_ЗС <> -1 Then
                            строка_с_колонками_ЛС = col.Substring(0, i_start_на_ЗС + 2)
                            Exit For
                        End If
                    Next

                    If строка_с_колонками_ЛС <> "" Then
                        ' Editing НЗИтого itself matches neither branch, since it lacks ЛЗВ too,
                        ' so the typed value stays.
                        If col.Contains("НЗ") And col.Contains("НЗИтого") = False Then 'в случае, если в этой колонке ВСЕГО то отмечаем индекс этой колонки
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "НЗИтого" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("НЗ") And dtGrid.Columns(i).Name.Contains("НЗИтого") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next

                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        ElseIf col.Contains("ЛЗВ") And col.Contains("ЛЗВЛесовосстановлениеИтого") = False Then
                            ' Editing ЛЗВЛесовосстановлениеИтого is excluded above, so its typed
                            ' value stays as well.
                            g_ОЗС_ВСЕГО_Суммарно = 0
                            For i As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(i).Name = "ЛЗВЛесовосстановлениеИтого" Then i_ОЗС_ВСЕГО_Суммарно = i
                                If dtGrid.Columns(i).Name.Contains("ЛЗВ") And dtGrid.Columns(i).Name.Contains("ЛЗВЛесовосстановлениеИтого") = False And dtGrid.Columns(i).Name.Contains("Всего") = False Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(i).Value.ToString, r) Then
                                        g_ОЗС_ВСЕГО_Суммарно = g_ОЗС_ВСЕГО_Суммарно + r
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(i_ОЗС_ВСЕГО_Суммарно).Value = g_ОЗС_ВСЕГО_Суммарно
                        End If
                    End If

                ElseIf номерГЛР_безООПТ = "13" Then
                    ' Form 13: works down the edited column across every grid row, not only this
                    ' subject and forestry. It groups rows by КодЛесКультуры and rounds each value
                    ' to a whole number.
                    Dim колонка As String = ""
                    Dim cel20 As New Decimal : cel20 = 0
                    Dim cel21_24 As New Decimal : cel21_24 = 0
                    Dim cel30 As New Decimal : cel30 = 0
                    Dim cel31_34 As New Decimal : cel31_34 = 0
                    Dim lesostan As New Decimal : lesostan = 0
                    Dim lesrub As New Decimal : lesrub = 0
                    ' Stays 0 if no row carries code 160, and the computed value then goes into
                    ' the grid's first row.
                    Dim i_20 As Integer = 0

                    col = dtGrid.Columns(e.ColumnIndex).Name.ToString


                    cel20 = 0
                    cel21_24 = 0
                    cel30 = 0
                    cel31_34 = 0
                    lesostan = 0
                    lesrub = 0


                    ' Rows 110–150 add into cel20, 210–240 into cel21_24 and 310–340 into
                    ' cel31_34. Rows 100, 200 and 300 give the totals these are checked against.
                    ' The row coded 160 is only located, not summed, so its own value never feeds
                    ' cel20.
                    For i As Integer = 0 To dtGrid.Rows.Count - 1
                        колонка = dtGrid.Rows(i).Cells("КодЛесКультуры").Value.ToString
                        If dtGrid.Rows(i).Cells("КодЛесКультуры").Value.ToString = "160" Then i_20 = i
                        If {"100"}.Contains(колонка) Then
                            ' Math.Round(x, 0) rounds half to even: 2.5 gives 2 and 3.5 gives 4.
                            lesostan = Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        ElseIf {"110", "120", "130", "140", "150"}.Contains(колонка) Then
                            cel20 = cel20 + Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        ElseIf {"200"}.Contains(колонка) Then
                            lesrub = Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        ElseIf {"210", "220", "230", "240"}.Contains(колонка) Then
                            cel21_24 = cel21_24 + Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        ElseIf {"300"}.Contains(колонка) Then
                            cel30 = Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        ElseIf {"310", "320", "330", "340"}.Contains(колонка) Then
                            cel31_34 = cel31_34 + Math.Round(dtGrid.Rows(i).Cells(e.ColumnIndex).Value, 0)
                        End If
                    Next

                    ' Row 160 receives row 100 minus rows 110–150, so 50 with 30 below it gives
                    ' 20. A negative difference writes nothing there. The edited cell is zeroed
                    ' instead, which raises this event again and recomputes with the zero.
                    If lesostan - cel20 >= 0 Then
                        ' Written only when it differs: on Mono every write raises this event again.
                        If dtGrid.Rows(i_20).Cells(e.ColumnIndex).Value <> lesostan - cel20 Then dtGrid.Rows(i_20).Cells(e.ColumnIndex).Value = lesostan - cel20
                    Else
                        MsgBox("Площадь лиственницы должна быть меньше или равна площади иных древесных пород!!!")
                        dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0
                    End If

                    ' Rows 200 and 300 are only checked against their parts; no row is filled from
                    ' them. Each breach zeroes the edited cell, so one edit can show more than one
                    ' message.
                    If lesrub - cel21_24 < 0 Then
                        MsgBox("строка 20 (" & lesrub & ") должна быть больше или равна сумме строк 21-24 (" & cel21_24 & ")")
                        dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0
                    End If

                    If cel30 - cel31_34 < 0 Then
                        MsgBox("строка 30 (" & cel30 & ") должна быть больше или равна сумме строк 31-34 (" & cel31_34 & ")")
                        dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0
                    End If

                End If

            End If

        Catch ex As Exception
            ' Conversion errors, missing columns and the missing-code exception all end here. The
            ' committed edit and any writes made before the failure are kept.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка!")
        End Try


    End Sub


End Class
