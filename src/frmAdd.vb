' Provides a dialog that adds or edits one record, either a seed object (modeF "1") or a plus tree
' (modeF "2"), against the row selected in the main form's grid. On load it collapses the layout
' rows and hides the combo boxes that do not belong to the mode. It binds three combo boxes to
' dictionary tables in the shared DataSet ds, one of them a per-forestry selection it builds and
' drops again on close. In edit mode it copies the selected grid row into the controls. Saving
' validates, then in one OleDb transaction either updates only the non-key columns or checks for a
' duplicate, deletes the old row when re-keying, and inserts the new one. After committing it
' makes the main form reload, refilter, restyle and reselect the saved record.
Imports System.Data.OleDb 'пространство имен

Public Class frmAdd

    ''' <summary>
    ''' Shown as-is in txtbox_НазвЛесво on load; the form never reads it back.
    ''' </summary>
    Public nameLes As String = ""
    ''' <summary>
    ''' Only "1" and "2" let the form open; any other value makes Load report an error and close. It
    ''' also picks the target table and the fifth key column used by the save.
    ''' </summary>
    Public modeF As String = "" ' Режим работы формы (1-ОСС 2-плюсовые деревья)
    ''' <summary>
    ''' False means edit the row currently selected in refMain's grid, so that grid must have a
    ''' selected row before the form loads.
    ''' </summary>
    Public modeSave As Boolean = True ' Режим сохранения данных (добавить/изменить)
    Private refMain_ As frmContracts
    ''' <summary>
    ''' Forestry code used both to filter the district dictionary and as the КодЛесничества value in
    ''' every WHERE and INSERT built by the save.
    ''' </summary>
    Private cd_Les_ As String = "" ' текущий код лесничества
    Public editIndex As Integer = 0 ' индекс записи для редактирования

#Region "Properties"

    ''' <summary>
    ''' Must be assigned before the form is shown: closing and saving both call methods on it, and
    ''' edit mode reads its grid's first selected row.
    ''' </summary>
    Public Property refMain As frmContracts
        Get
            Return refMain_
        End Get
        Set(ByVal value As frmContracts)
            refMain_ = value
        End Set
    End Property

    Public Property cd_Les As String
        Get
            Return cd_Les_
        End Get
        Set(ByVal value As String)
            cd_Les_ = value
        End Set
    End Property

#End Region

    Private Sub frmAdd_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If {"1", "2"}.Contains(modeF) Then
                ' For example, modeSave False with modeF "2" gives the title "Редактировать
                ' плюсовое дерево".
                Me.Text = IIf(modeSave, "Добавить ", "Редактировать ") & IIf(modeF = "1", "объект лесного семеноводства", "плюсовое дерево")
                m_ВидФормы()
                m_ЗагрузитьСписки()
                ' Lists must already be bound here, because m_ЗаполПоля selects combo items by
                ' their displayed text, which exists only once a DataSource is set.
                If modeSave = False Then m_ЗаполПоля()
                txtbox_НазвЛесво.Text = nameLes
            Else
                MsgBox("Не могу открыть форму!", 48, "Ошибки")
                Me.Close()
            End If
        Catch ex As Exception
            MsgBox("Load: " & ex.Message, 48, "Ошибки")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every close, including the one triggered by a save in edit mode. It drops the
    ''' temporary district table from ds, then asks the main form to select the record described by
    ''' the values still in the controls.
    ''' </summary>
    Private Sub frmAdd_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' удаление таблицы (перед закрытием формы)
        If ds.Tables.Contains("Словарь_УчЛесничествВыборка") Then ds.Tables.Remove("Словарь_УчЛесничествВыборка")
        If modeF = "1" Then
            refMain_.m_найтиИндекс(modeF, cd_Les_, cmbox_Объект.SelectedItem(0).ToString, "", cmbox_УчЛесво.SelectedItem(3).ToString, txtbox_Урочище.Text.ToString, txtbox_Квартал.Text.ToString, txtbox_Выдел.Text.ToString)
        Else
            refMain_.m_найтиИндекс(modeF, cd_Les_, "", cmbox_Порода.SelectedItem(0).ToString, cmbox_УчЛесво.SelectedItem(3).ToString, txtbox_Урочище.Text.ToString, txtbox_Квартал.Text.ToString, txtbox_Выдел.Text.ToString)
        End If
    End Sub

    ' Ввод площади (ввод только цифр и запятой)
    Private Sub txtbox_Площадь_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtbox_Количество.KeyPress, txtbox_Площадь.KeyPress
        ' Asc codes 44, 13 and 8 are the comma, Enter and Backspace. Since txtbox_Количество is
        ' also handled by the next handler, which rejects the comma, only the area box accepts
        ' one.
        Select Case Asc(e.KeyChar)
            Case 44, 13, 8 'комма
            Case Else
                ' For a single character IsNumeric is true for the digits 0–9, so letters and
                ' signs are dropped by setting Handled.
                If Not IsNumeric(e.KeyChar) Then
                    e.Handled = True
                End If
        End Select
    End Sub

    ' Ввод количества (ввод только цифр)
    Private Sub txtbox_Количество_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtbox_Количество.KeyPress
        ' Same filter without the comma. KeyPress does not see pasted text, so pasted input is not
        ' filtered.
        Select Case Asc(e.KeyChar)
            Case 13, 8
            Case Else
                If Not IsNumeric(e.KeyChar) Then
                    e.Handled = True
                End If
        End Select
    End Sub

    ' форматирование чисел
    Private Sub txtbox_Площадь_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtbox_Площадь.Validated
        ' Empty or non-numeric text is left as it is, so m_ПроверкаДанных can still reject it.
        ' With a comma decimal separator, "12" becomes "12,00" and "3,456" becomes "3,46".
        If sender.text.ToString <> "" AndAlso IsNumeric(sender.text) Then
            sender.text = FormatNumber(sender.text, 2)
        End If
    End Sub

#Region "Private methods"

    ' Настройка видимости объектов в зависимости от типа/режима работы
    ' Показываем только то что нужно
    Private Function m_ВидФормы() As Boolean
        Try
            ' Indices are rows of Tbl_Panel_Main; rows are collapsed rather than removed, so the
            ' remaining rows keep their indices.
            Dim lstRowStyles_NO_V As New List(Of Integer) ' список индексов элементов в RowStyles, которые надо скрыть
            Dim lstControl_NO_V As New List(Of ComboBox) ' список элементов управления, которые надо скрыть
            If modeF = "1" Then 'ОСС
                lstRowStyles_NO_V.AddRange({10, 11, 12, 13})
                lstControl_NO_V.AddRange({cmbox_Порода, cmbox_Аттестация, cmbox_Сенокошение})
            Else 'ПД
                lstRowStyles_NO_V.AddRange({2, 3, 9})
                lstControl_NO_V.AddRange({cmbox_Объект})
            End If

            ' головоломка с элементами
            For Each ind As Integer In lstRowStyles_NO_V
                Tbl_Panel_Main.RowStyles(ind).Height = 0 ' скрываем строку в таблице
                ' A Height alone does not apply to Percent or AutoSize rows, so SizeType is
                ' switched to Absolute for the zero height to take effect.
                Tbl_Panel_Main.RowStyles(ind).SizeType = SizeType.Absolute
            Next

            For Each cb As ComboBox In lstControl_NO_V
                cb.Visible = False
            Next

            ' The save calls ToString on these combos' SelectedItem, so in plus-tree mode they
            ' start on their first item. In edit mode m_ЗаполПоля may change that later.
            If modeF = "2" Then
                cmbox_Аттестация.SelectedIndex = 0
                cmbox_Сенокошение.SelectedIndex = 0
            End If
            ' The result only reports whether the layout changes threw.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ' находит список участковых лесничеств по переданному коду лесничества и добавляет эту временную таблицу в ds
    Private Sub m_УчЛесничество()
        Try
            ' список участковых лесничеств для текущего лесничества
            Dim tmpTableQuery As DataTable = ds.Tables("Словарь_УчЛесничеств").Select(String.Format("КодСубъектаРФ = '{0}' AND КодЛесничества='{1}'", КодСубъекта, cd_Les_)).CopyToDataTable()
            ' m_ЗагрузитьСписки and FormClosed look this table up by this fixed name. An older
            ' copy is removed first because adding a second table with the same name to a DataSet
            ' throws.
            tmpTableQuery.TableName = "Словарь_УчЛесничествВыборка"
            '   delete table
            If ds.Tables.Contains("Словарь_УчЛесничествВыборка") Then ds.Tables.Remove("Словарь_УчЛесничествВыборка")
            '   add table
            ds.Tables.Add(tmpTableQuery)
        Catch ex As Exception
            MsgBox("m_УчЛесничество: " & ex.Message, 48, "Ошибки")
        End Try
    End Sub

    Private Sub m_ЗагрузитьСписки()
        Try
            Dim lstCombo As New List(Of ComboBox) ' список коллекций
            Dim lstTable As List(Of String) ' список таблиц БД (словарей)
            Dim DictValueMember As Dictionary(Of String, String) ' связь полей (код-наименование)
            Dim dv As DataView

            ' заполнение списков и коллекций
            lstCombo.AddRange({cmbox_Объект, cmbox_УчЛесво, cmbox_Порода}) ' коллекции (combobox)
            ' Position i ties together the combo, its source table and the i-th display/value pair
            ' of the dictionary, which is read by insertion order. All three lists must keep the
            ' same order.
            lstTable = New List(Of String)({"Сп_ОбъектЛС_14", "Словарь_УчЛесничествВыборка", "Сп_Порода"}) ' имена таблиц в БД
            DictValueMember = New Dictionary(Of String, String) From {{"КодОбъектаЛС", "Наименование"}, _
                                                                      {"КодУчЛесничества", "НаименованиеУчЛесничества"}, _
                                                                      {"КодПороды", "Наименование"}}

            ' находим список участковых лесничеств
            m_УчЛесничество()

            '----- list
            For i As Integer = 0 To lstCombo.Count - 1
                '   загрузка данных в combobox
                dv = ds.Tables(lstTable(i)).DefaultView
                ' The second table exists only after m_УчЛесничество has run, so that call has to
                ' stay before this loop.
                With lstCombo(i)
                    ' DefaultView belongs to the table, so clearing RowFilter removes any filter
                    ' other code left on it before binding.
                    dv.RowFilter = "" 'фильтр
                    .DisplayMember = DictValueMember.Values(i)
                    .ValueMember = DictValueMember.Keys(i)
                    .DataSource = dv
                    ' Each SelectedItem becomes a DataRowView whose columns the save reads by
                    ' position; column 3 of a district row is what gets stored as
                    ' НаименованиеУчЛесничества. An empty table makes this line throw, and the
                    ' message below is shown.
                    .SelectedIndex = 0
                End With
            Next
        Catch ex As Exception
            MsgBox("m_ЗагрузитьСписки: " & ex.Message, 48, "Ошибки")
        End Try
    End Sub

    ' метод заполняет поля (если это метод редактирования)
    Private Sub m_ЗаполПоля()
        Try
            '   заполняем поля
            cmbox_УчЛесво.SelectedIndex = cmbox_УчЛесво.FindStringExact(refMain_.dtGrid.SelectedRows(0).Cells(6).Value.ToString)
            ' These cell positions must match the grid layout that m_ИзмТолькоНеВажныеЧасти also
            ' compares against: cells 6 to 9, plus 5 or 11.
            txtbox_Урочище.Text = refMain_.dtGrid.SelectedRows(0).Cells(7).Value.ToString
            txtbox_Квартал.Text = refMain_.dtGrid.SelectedRows(0).Cells(8).Value.ToString
            txtbox_Выдел.Text = refMain_.dtGrid.SelectedRows(0).Cells(9).Value.ToString

            If modeF = "1" Then ' ОСС
                cmbox_Объект.SelectedIndex = cmbox_Объект.FindStringExact(refMain_.dtGrid.SelectedRows(0).Cells(5).Value.ToString)
                txtbox_Площадь.Text = refMain_.dtGrid.SelectedRows(0).Cells(10).Value.ToString
            ElseIf modeF = "2" Then
                cmbox_Порода.SelectedIndex = cmbox_Порода.FindStringExact(refMain_.dtGrid.SelectedRows(0).Cells(11).Value.ToString)
                ' Cells 12 and 13 must hold the same wording as the combo items, since the save
                ' stores True only for "да".
                cmbox_Аттестация.SelectedIndex = cmbox_Аттестация.FindStringExact(refMain_.dtGrid.SelectedRows(0).Cells(12).Value.ToString)
                cmbox_Сенокошение.SelectedIndex = cmbox_Сенокошение.FindStringExact(refMain_.dtGrid.SelectedRows(0).Cells(13).Value.ToString)
                txtbox_Количество.Text = refMain_.dtGrid.SelectedRows(0).Cells(14).Value.ToString
            End If
        Catch ex As Exception
            MsgBox("m_ЗаполПоля: " & ex.Message, 48, "Ошибки")
        End Try
    End Sub

    ' Проверка заполнения обязательных полей
    Private Function m_ПроверкаДанных() As Boolean
        Try
            Dim strMsg_tmp As String = ""
            Dim dec_tmp_f As Decimal = 0

            ' Checks stop at the first failure, so the user sees one message at a time. Text made
            ' only of spaces is not "" and passes.
            If txtbox_Выдел.Text = "" Then
                MsgBox("Поле Выдел не может быть пустым!")
                Return False
            End If
            If txtbox_Квартал.Text = "" Then
                MsgBox("Поле Квартал не может быть пустым!")
                Return False
            End If

            If modeF = "1" Then
                ' TryParse uses the current culture and leaves 0 on failure, so empty, unparsable
                ' and zero areas all get the same message; "0,00", for example, parses to 0 and is
                ' rejected.
                Decimal.TryParse(txtbox_Площадь.Text.ToString, dec_tmp_f)
                If dec_tmp_f = 0 Then
                    MsgBox("Поле Площадь не может быть пустым или нулевым!")
                    Return False
                End If
            ElseIf modeF = "2" Then
                ' A failed parse leaves int_tmp at 0, so text that is not a whole number gets the
                ' same message as an empty field.
                Dim int_tmp As Integer = 0
                Integer.TryParse(txtbox_Количество.Text.ToString, int_tmp)
                If int_tmp = 0 Then
                    MsgBox("Поле Количество не может быть пустым или нулевым!")
                    Return False
                End If
            Else

            End If
            Return True

        Catch ex As Exception
            ' An unexpected exception blocks the save without any message.
            Return False
        End Try

    End Function


    '   Сравнение значений элементов с реальными данными в таблице (выделенная запись)
    Private Function m_ИзмТолькоНеВажныеЧасти(ByVal md As Boolean) As Boolean
        ' In add mode the answer decides nothing, because the save's UPDATE branch also requires
        ' modeSave to be False.
        If md Then Return True

        ' Cell 6 is compared with column 3 of the district row, and cell 5 or 11 with column 1 of
        ' the object or species row. Those columns must therefore hold the same text the grid
        ' shows.
        Dim dict As New Dictionary(Of Integer, String) From {{6, cmbox_УчЛесво.SelectedItem(3).ToString}, _
                                                             {7, txtbox_Урочище.Text}, _
                                                             {8, txtbox_Квартал.Text}, _
                                                             {9, txtbox_Выдел.Text}}
        Try
            If modeF = "1" Then
                dict.Add(5, cmbox_Объект.SelectedItem(1).ToString)
            ElseIf modeF = "2" Then
                dict.Add(11, cmbox_Порода.SelectedItem(1).ToString)
            End If

            ' The first difference, for example a changed Квартал, returns False and sends the
            ' save down the delete-and-insert path instead of an UPDATE.
            For Each d In dict
                If d.Value <> refMain_.dtGrid.SelectedRows(0).Cells(d.Key).Value.ToString Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ' Any failure, such as no selected row, is treated as a key change.
            Return False
        End Try
    End Function

    ' передача значений параметров команде (по порядку знаков ? в запросе)
    Private Sub m_Параметры(ByVal cmd As OleDbCommand, ByVal values As IEnumerable(Of Object))
        ' OleDb binds parameters by position and ignores the "?" name, so values must follow
        ' placeholder order. Clearing matters because one save reuses the same command for up to
        ' three statements.
        cmd.Parameters.Clear()
        For Each v As Object In values
            cmd.Parameters.AddWithValue("?", v)
        Next
    End Sub

    ' Сохраняем данные после проверки на валидацию
    Private Function m_СохранитьДанные() As Boolean
        Dim strSQL As String = "Данные_14ГЛР" & IIf(modeF = "2", "_Плюс", "") ' название таблицы
        Dim str_MODE As String = "" ' строка запроса к БД (режим работы)
        Dim str_WHERE As String = "" 'where
        Dim str_field As String ' поле для insert
        Dim str_value As String ' значение для поля(ей) insert

        ' True means add mode, or an edit that left every key field as it was; only the second
        ' case leads to the in-place UPDATE below.
        Dim blnMdl_NotImp As Boolean = m_ИзмТолькоНеВажныеЧасти(modeSave) ' проверка на изменение данных (кроме ключевых)
        Dim lstParWhere As New List(Of Object) ' значения параметров для where
        Dim lstParValue As New List(Of Object) ' значения параметров для insert

        ' создаем подключение к БД
        Using CN As New OleDbConnection(String.Format(strConnBD, strBD))
            ' словарь для ключевых параметров (справочные таблицы + кВ+выд)
            Dim dictKeyElement As New Dictionary(Of String, String)
            ' Insertion order matters: the loop below reads keys and values by index, building the
            ' WHERE placeholders, INSERT columns and both parameter lists in this order.
            With dictKeyElement
                .Add("НаименованиеУчЛесничества", cmbox_УчЛесво.SelectedItem(3).ToString)
                .Add("Урочище", txtbox_Урочище.Text.ToString)
                .Add("Квартал", txtbox_Квартал.Text.ToString)
                .Add("Выделы", txtbox_Выдел.Text.ToString)
                If modeF = "1" Then  '      объект семеноводства
                    .Add("КодОбъектаЛС", cmbox_Объект.SelectedItem(0).ToString)
                ElseIf modeF = "2" Then ' плюсовое дерево
                    .Add("КодПороды", cmbox_Порода.SelectedItem(0).ToString)
                End If
            End With

            ' список таблиц, в которые обращаемся через path (сопоставление таблицы с modeF)
            Dim lstNameTable_ModeF As New List(Of String)({"12", "12", "12", "12", modeF})

            CN.Open()
            ' The transaction spans the duplicate check, the delete of the old row and the insert,
            ' so a failure in any of them rolls the whole save back.
            Dim trans As OleDbTransaction = CN.BeginTransaction(IsolationLevel.ReadCommitted) ' начало транзакции вставки записей
            ' Set only after Commit, so the Catch below never rolls back a finished transaction
            ' when refreshing the main form fails.
            Dim blnCommitted As Boolean = False
            Dim cmd As New OleDbCommand()
            cmd.Connection = CN
            cmd.Transaction = trans

            Try
                '   - формируем текст запроса к сведениям
                str_MODE = "SELECT Count(*) FROM " & strSQL ' режим выборки
                str_WHERE = " WHERE КодСубъектаРФ=? AND КодЛесничества=?" ' where
                lstParWhere.Add(КодСубъекта)
                lstParWhere.Add(cd_Les_)
                ' формирование запроса для сохранения данных (Insert into)
                str_field = "КодСубъектаРФ, КодЛесничества"
                str_value = "?, ?"
                lstParValue.Add(КодСубъекта)
                lstParValue.Add(cd_Les_)
                ' Key i is used when entry i of lstNameTable_ModeF contains modeF. The first four
                ' entries are "12", which contains both "1" and "2", and the fifth is modeF
                ' itself. For either mode all five keys are used: mode "2" ends the WHERE with
                ' "AND Выделы=? AND КодПороды=?" and has seven parameters.
                For i = 0 To dictKeyElement.Keys.Count - 1 ' циклом проверяем наличие записей-повторов (хар-ки подходящие под конкр режим)
                    If lstNameTable_ModeF.Item(i).Contains(modeF) Then
                        str_WHERE &= String.Format(" AND {0}=?", dictKeyElement.Keys(i))
                        lstParWhere.Add(dictKeyElement.Values(i))
                        str_field &= ", " & dictKeyElement.Keys(i)
                        str_value &= ", ?"
                        lstParValue.Add(dictKeyElement.Values(i))
                    End If
                Next

                ' The keys still identify the original row, so it is updated in place with the
                ' same WHERE that the duplicate check would use.
                If Not (modeSave) And blnMdl_NotImp Then ' Режим Редактирования/проверка на изменения в полях-не ключах '---------------------------------------------------------------------------------------------------------------- update
                    Dim dict_TMP As New Dictionary(Of String, Object)
                    If modeF = "1" Then
                        dict_TMP.Add("Площадь", txtbox_Площадь.Text.ToString)
                    ElseIf modeF = "2" Then
                        ' Only the item text "да" stores True; any other item stores False.
                        dict_TMP.Add("Аттестация", cmbox_Аттестация.SelectedItem.ToString = "да")
                        dict_TMP.Add("Семеношение", cmbox_Сенокошение.SelectedItem.ToString = "да")
                        dict_TMP.Add("Количество", txtbox_Количество.Text.ToString)
                    End If

                    '   формируем строку запроса
                    str_MODE = String.Join(", ", dict_TMP.Select(Function(obj) String.Format("{0}=?", obj.Key)).ToList)
                    str_MODE = String.Format("UPDATE {0} SET {1} {2}", strSQL, str_MODE, str_WHERE)
                    cmd.CommandText = str_MODE
                    m_Параметры(cmd, dict_TMP.Values.Concat(lstParWhere))
                    cmd.ExecuteNonQuery()
                    trans.Commit()
                Else ' Insert
                    str_MODE &= str_WHERE ' сборка строки запроса
                    cmd.CommandText = str_MODE
                    m_Параметры(cmd, lstParWhere)
                    ' Counts rows that already carry the new key combination; ExecuteScalar's
                    ' result is converted to Integer.
                    Dim col As Integer = cmd.ExecuteScalar
                    ' A match blocks both adding and re-keying. Only a SELECT has run so far, so
                    ' returning needs no undo.
                    If col > 0 Then
                        MsgBox("Такая запись уже существует!", 48, "НЕ сохранено")
                        Return False
                    End If

                    ' при обновлении записи обновляем поля справочных таблиц
                    If Not (modeSave) Then
                        ' The old row is found by its original key values taken from the selected
                        ' grid row and deleted. The insert below then replaces it in the same
                        ' transaction, so a failed insert also undoes the delete.
                        Dim lstParDelete As New List(Of Object) ' значения параметров для delete
                        Dim _dictKeyElement As New Dictionary(Of String, Integer) ' справочные таблицы грида (значения полей Like Dictionary, Integer) +кВ+выд
                        With _dictKeyElement
                            '   дополняем запрос where
                            .Add("НаименованиеУчЛесничества", 6)
                            .Add("Урочище", 7)
                            .Add("Квартал", 8)
                            .Add("Выделы", 9)
                            str_WHERE = " WHERE КодСубъектаРФ=? AND КодЛесничества=?"
                            lstParDelete.Add(КодСубъекта)
                            lstParDelete.Add(cd_Les_)
                            If modeF = "1" Then  '      объект семеноводства
                                ' Codes come from grid cells 2 and 4 here, while m_ЗаполПоля and
                                ' m_ИзмТолькоНеВажныеЧасти use cells 5 and 11.
                                .Add("КодОбъектаЛС", 2)
                            ElseIf modeF = "2" Then ' плюсовое дерево
                                .Add("КодПороды", 4)
                            End If
                            For Each d In .Keys
                                str_WHERE &= String.Format(" AND {0}=?", d)
                                lstParDelete.Add(refMain_.dtGrid.SelectedRows(0).Cells(.Item(d)).Value.ToString)
                            Next
                        End With

                        '       запрос
                        str_MODE = String.Format("DELETE FROM {0} {1}", strSQL, str_WHERE)
                        cmd.CommandText = str_MODE
                        m_Параметры(cmd, lstParDelete)
                        cmd.ExecuteNonQuery()
                    End If ' / при обновлении записи обновляем поля справочных таблиц

                    ' обновляем таблицу (insert)
                    If modeF = "1" Then
                        ' Non-key values are appended after the key columns, keeping str_field,
                        ' str_value and lstParValue in step. Area and quantity are passed as the
                        ' boxes' text.
                        str_field &= ", Площадь"
                        str_value &= ", ?"
                        lstParValue.Add(txtbox_Площадь.Text.ToString)
                    ElseIf modeF = "2" Then
                        str_field &= ", Аттестация, Семеношение, Количество"
                        str_value &= ", ?, ?, ?"
                        lstParValue.Add(cmbox_Аттестация.SelectedItem.ToString = "да")
                        lstParValue.Add(cmbox_Сенокошение.SelectedItem.ToString = "да")
                        lstParValue.Add(txtbox_Количество.Text.ToString)
                    End If

                    ' For a seed object this yields INSERT INTO Данные_14ГЛР with eight columns,
                    ' ending in КодОбъектаЛС and Площадь, and eight placeholders.
                    str_MODE = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", strSQL, str_field, str_value)
                    '   обновление записи (удаляем старую запись, добавляем новую)
                    cmd.CommandText = str_MODE
                    m_Параметры(cmd, lstParValue)
                    cmd.ExecuteNonQuery()
                    trans.Commit()
                End If
                ' From here on an exception only reports the error and returns False, since the
                ' changes are already committed.
                blnCommitted = True

                '   обновляем таблицу 
                refMain_.m_ДаннВТаблицу()
                ' применение фильтров
                refMain_.m_Фильтры(0)
                ' оформление таблицы
                refMain_.m_ОформлениеТаблицы()
                ' выделение добавленной записи в таблице
                If modeF = "1" Then
                    ' Runs after the grid has been reloaded, refiltered and restyled. It passes
                    ' column 0 of the object or species row plus the current key fields so the
                    ' main form can select the saved row.
                    refMain_.m_найтиИндекс(modeF, cd_Les_, cmbox_Объект.SelectedItem(0).ToString, "", cmbox_УчЛесво.SelectedItem(3).ToString, txtbox_Урочище.Text.ToString, txtbox_Квартал.Text.ToString, txtbox_Выдел.Text.ToString)
                Else
                    refMain_.m_найтиИндекс(modeF, cd_Les_, "", cmbox_Порода.SelectedItem(0).ToString, cmbox_УчЛесво.SelectedItem(3).ToString, txtbox_Урочище.Text.ToString, txtbox_Квартал.Text.ToString, txtbox_Выдел.Text.ToString)
                End If
                ' Closing runs FormClosed, which repeats this reselection; add mode keeps the form
                ' open for the next entry.
                If modeSave = False Then Me.Close()
            Catch ex As Exception
                ' Undoes uncommitted work, including a delete that preceded a failed insert.
                If Not blnCommitted Then trans.Rollback()
                MsgBox("Ошибка при обновлении данных: " & vbNewLine & ex.Message.ToString(), 48, "Ошибка")
                Return False
            Finally
            End Try
        End Using ' / создаем подключение к БД

        Return True
    End Function

#End Region

    ' поиск и возврат списка элементов с применением фильтра по типу
    Public Shared Function m_НайтиВсеControl(ByVal list As List(Of Control), ByVal parent As Control, ByVal ctrlType As System.Type) As List(Of Control)

        ' Depth-first walk that appends to the caller's list and returns that same list; a Nothing
        ' parent leaves the list unchanged.
        If parent Is Nothing Then Return list

        ' Compares exact runtime types with Is, so a control of a class derived from ctrlType is
        ' not collected.
        If parent.[GetType]() Is ctrlType Then
            list.Add(parent)
        End If

        ' Every level of children is visited, so controls inside nested containers are included.
        For Each child As Control In parent.Controls
            m_НайтиВсеControl(list, child, ctrlType)
        Next

        Return list
    End Function

#Region "UI events"

    Private Sub btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Exit.Click
        Me.Close()
    End Sub

    Private Sub btn_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Save.Click
        ' Validation and saving each show their own error messages, so only success is reported
        ' here.
        If m_ПроверкаДанных() Then
            If m_СохранитьДанные() = True Then
                ' In edit mode the save has already called Close before this message appears.
                MsgBox("Сведения о " & IIf(modeF = "1", "объекте семеноводства", "плюсовом дереве") & " " & IIf(modeSave, "добавлены", "отредактированы"), 64, "Сохранение")
            End If
        End If
    End Sub


#End Region

End Class
