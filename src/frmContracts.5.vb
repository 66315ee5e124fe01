' Controls the look and locking of the data grid on this form, and guards switching and closing
' against unsaved or faulty data. m_ОформлениеТаблицы reads the section numbers номерГЛР and
' номерГЛР_безООПТ, the selected forestry and tab, then marks cells, rows or columns read-only
' with a Gainsboro background. When a combo selection is committed, the section's check routine
' runs first. If the isDirty flag is set afterwards, the switch is blocked and the error protocol
' file is opened; otherwise the data is saved, filters are reapplied, labels are refreshed and the
' layout is redone. Closing the form follows the same check-then-save order, and grid data errors
' roll back the pending edit.
Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only ever sets ReadOnly to True and greys the background, so nothing here unlocks a cell
    ''' that an earlier call locked. The section blocks test номерГЛР one value at a time, so at
    ''' most one of them applies per call, apart from the access-column pass at the top.
    ''' </summary>
    Public Sub m_ОформлениеТаблицы()
        Try
            ' For section 4, the ИТОГО row locks the ListPloshadColumn columns and every other row
            ' locks the ListAreaColumn columns.
            Dim ListAreaColumn As New List(Of String) From {"РеквизитМатНомер", "РеквизитМатДата", "РеквизитКоНомер", "РеквизитКоДата", "ПлощадьКроме"}
            Dim ListPloshadColumn As New List(Of String) From {"Площадь", "КолКвартал", "КолВыдел"}
            ' In section 14 these two lists are shown and hidden in opposite ways, so exactly one
            ' group is visible at a time.
            Dim listGrid_2 As New List(Of String) From {"НаимПороды", "Аттестация", "Семеношение", "Количество"}
            Dim listGrid_14Общий As New List(Of String) From {"Площадь", "Наименование"}
            'список ЦН для Разд1
            Dim ListCN1 As New List(Of String) From {"01", "02", "10", "20", "23", "43"}
            'список укупнен-ых строк для разд1
            Dim listCN2 As New List(Of String) From {"51", "52", "53", "05", "54", "55", "56", "57", "58", "59", "60", "61", "62", "63"}
            'список серверных лесных культур для Разд13
            Dim listCN3 As New List(Of String) From {"130", "230", "330", "500", "510", "520", "530"}

            ' Inside the With block, dtGrid and the leading dot refer to the same grid.
            With dtGrid
                ' For these sections a row whose Доступ value is False gets every column from
                ' indColStart onward locked. Columns before indColStart are left untouched.
                If {"15", "16", "8", "17", "2"}.Contains(номерГЛР_безООПТ) Then
                    For i As Integer = 0 To dtGrid.Rows.Count - 1
                        If dtGrid.Columns.Contains("Доступ") Then
                            If .Rows(i).Cells("Доступ").Value = False Then
                                ' indColStart marks the first data column. If it is larger than
                                ' the last column index, the loop does not run.
                                For col As Integer = indColStart To .Columns.Count - 1
                                    .Rows(i).Cells(col).ReadOnly = True
                                    .Rows(i).Cells(col).Style.BackColor = Color.Gainsboro
                                Next
                            End If
                        End If
                    Next
                End If

                'для раздела 4 подсветка строк
                If номерГЛР = "4" Then
                    For j As Integer = 0 To dtGrid.Rows.Count - 1
                        Dim iter As List(Of String)
                        ' The match is exact and includes the leading space, so a row named
                        ' "ИТОГО" without the space gets the ListAreaColumn treatment.
                        If .Rows(j).Cells("НаименованиеУчЛесничества").Value.ToString = " ИТОГО" Then
                            iter = ListPloshadColumn
                        Else : iter = ListAreaColumn
                        End If
                        For Each txt In iter
                            .Rows(j).Cells(txt).ReadOnly = True
                            .Rows(j).Cells(txt).Style.BackColor = Color.Gainsboro

                        Next
                    Next
                End If

                If номерГЛР = "1" Then 'Раздел1
                    ' "*" in the forestry combo means all forestries. The whole grid is locked and
                    ' the method returns at once, skipping the per-row rules for this section.
                    If frmMain.cmbox_Лесничество.SelectedValue.ToString = "*" Then
                        For j As Integer = 0 To .Columns.Count - 1
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        Next
                        Exit Sub
                    End If

                    'все строки по всем ЦН: столбцы Всего и Итого не доступны для редактирования
                    For j As Integer = 0 To .Columns.Count - 1
                        ' Contains matches a substring, so any column whose name includes Всего or
                        ' Итого anywhere is locked, not only columns named exactly that.
                        If dtGrid.Columns(j).Name.Contains("Всего") Or dtGrid.Columns(j).Name.Contains("Итого") Then
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next
                    'Для ЦН газаются все строки
                    For j As Integer = 0 To .Rows.Count - 1
                        ' Codes are compared as text, so "01" locks the row but "1" would not. A
                        ' matched row is fully locked regardless of the column rules below.
                        If ListCN1.Contains(.Rows(j).Cells("КодЦН").Value.ToString) Then
                            .Rows(j).ReadOnly = True
                            .Rows(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                        ' On rows 30 and 31 only ЛЗПокрытые and ОбщаяПлощадьЛесов stay editable.
                        ' On every other row ОбщаяПлощадьЛесов is locked, so that column can only
                        ' be typed into on rows 30 and 31.
                        If .Rows(j).Cells("КодСтроки").Value.ToString = "30" Or .Rows(j).Cells("КодСтроки").Value.ToString = "31" Then
                            For Col As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(Col).Name <> "ЛЗПокрытые" And dtGrid.Columns(Col).Name <> "ОбщаяПлощадьЛесов" Then
                                    .Rows(j).Cells(Col).ReadOnly = True
                                    .Rows(j).Cells(Col).Style.BackColor = Color.Gainsboro
                                End If
                            Next
                        Else
                            .Rows(j).Cells("ОбщаяПлощадьЛесов").ReadOnly = True
                            .Rows(j).Cells("ОбщаяПлощадьЛесов").Style.BackColor = Color.Gainsboro
                        End If
                    Next

                End If

                If номерГЛР = "2" Then 'Раздел2
                    If frmMain.cmbox_Лесничество.SelectedValue.ToString = "*" Then
                        For j As Integer = 0 To .Columns.Count - 1
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        Next
                        Exit Sub
                    End If
                    'Для заголовков  газаются столбцы
                    For j As Integer = 0 To .Columns.Count - 1
                        ' Section 2 locks only the total columns. Rows stay editable unless the
                        ' Доступ pass above locked them.
                        If dtGrid.Columns(j).Name.Contains("ПлощадьВсего") Or dtGrid.Columns(j).Name.Contains("ЗапасВсего") Then
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next
                End If

                If номерГЛР = "12" Then 'Раздел12
                    If frmMain.cmbox_Лесничество.SelectedValue.ToString = "*" Then
                        For j As Integer = 0 To .Columns.Count - 1
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        Next
                        Exit Sub
                    End If

                    'Столбцы с итогами недоступны для редактирования
                    For j As Integer = 0 To .Columns.Count - 1
                        ' Section 12 locks every column whose name contains Итого.
                        If dtGrid.Columns(j).Name.Contains("Итого") Then
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next

                    'Все строки, не входящие в listCN2, заблокировать
                    For j As Integer = 0 To .Rows.Count - 1
                        ' Only rows whose КодСЛ is listed in listCN2 stay editable. For example,
                        ' "05" passes but "5" is locked because the comparison is textual.
                        If Not listCN2.Contains(.Rows(j).Cells("КодСЛ").Value.ToString) Then
                            .Rows(j).ReadOnly = True
                            .Rows(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next
                End If

                If номерГЛР = "13" Then 'Раздел13
                    If frmMain.cmbox_Лесничество.SelectedValue.ToString = "*" Then
                        For j As Integer = 0 To .Columns.Count - 1
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        Next
                        Exit Sub
                    End If
                    'все строки по всем ЦН
                    For j As Integer = 0 To .Rows.Count - 1
                        'все строки, не входящие в listCN3, газаются для редактирования
                        If Not listCN3.Contains(.Rows(j).Cells("КодЛесКультуры").Value.ToString) Then
                            ' A row whose culture code is outside listCN3 is locked as a whole.
                            ' The cell rules that follow only narrow editing on rows that are
                            ' still open.
                            .Rows(j).ReadOnly = True
                            .Rows(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                        ' Rows 50 to 53 keep just five columns editable: ПроведеноЛВМероприятий,
                        ' ЛесНасаждения, НесомкнувшиесяВсего, НесомкнувшиесяНеуд and Списано.
                        If .Rows(j).Cells("КодСтроки").Value.ToString = "50" Or .Rows(j).Cells("КодСтроки").Value.ToString = "51" Or .Rows(j).Cells("КодСтроки").Value.ToString = "52" Or .Rows(j).Cells("КодСтроки").Value.ToString = "53" Then
                            For Col As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(Col).Name <> "ПроведеноЛВМероприятий" And dtGrid.Columns(Col).Name <> "ЛесНасаждения" And dtGrid.Columns(Col).Name <> "НесомкнувшиесяВсего" And dtGrid.Columns(Col).Name <> "НесомкнувшиесяНеуд" And dtGrid.Columns(Col).Name <> "Списано" Then
                                    .Rows(j).Cells(Col).ReadOnly = True
                                    .Rows(j).Cells(Col).Style.BackColor = Color.Gainsboro
                                End If
                            Next
                        ' Row 33 is handled the other way round: only the six listed columns are
                        ' locked, and all the rest stay editable.
                        ElseIf .Rows(j).Cells("КодСтроки").Value.ToString = "33" Then
                            For Col As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(Col).Name = "ЛесНасажденияВсегоПО" Or dtGrid.Columns(Col).Name = "ЛесНасажденияПГ" Or dtGrid.Columns(Col).Name = "ВырубленоПГ" Or dtGrid.Columns(Col).Name = "ЛесНасажденияПринято" Or dtGrid.Columns(Col).Name = "ЛесНасажденияПередано" Or dtGrid.Columns(Col).Name = "ЛесНасаждения" Then
                                    .Rows(j).Cells(Col).ReadOnly = True
                                    .Rows(j).Cells(Col).Style.BackColor = Color.Gainsboro
                                End If
                            Next
                        End If
                    Next
                End If

                If номерГЛР = "8" Then 'Раздел8
                    'Столбцы с Итого и Всего газаны
                    For j As Integer = 0 To .Columns.Count - 1
                        ' In section 8, total columns are locked first. The loop below then locks
                        ' individual cells.
                        If dtGrid.Columns(j).Name.Contains("Итого") Or dtGrid.Columns(j).Name.Contains("Всего") Then
                            .Columns(j).ReadOnly = True
                            .Columns(j).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next
                    For j As Integer = indColStart To dtGrid.Columns.Count - 1
                        For i As Integer = 0 To dtGrid.Rows.Count - 1

                            ' On rows whose КодКЛ is "4", every column from indColStart whose name
                            ' contains РЛОбъём is locked.
                            If dtGrid.Rows(i).Cells("КодКЛ").Value = "4" Then
                                If dtGrid.Columns(j).Name.Contains("РЛОбъём") Then
                                    .Rows(i).Cells(j).ReadOnly = True
                                    .Rows(i).Cells(j).Style.BackColor = Color.Gainsboro
                                End If
                            End If
                        Next
                    Next
                End If

                If номерГЛР = "14" Then ' Общий
                    ' Section 14 is view-only: the whole grid is read-only. The tab code only
                    ' decides which column group is shown.
                    .ReadOnly = True
                    ' c is True unless the tab code is "20". With tab "20", the side columns in
                    ' listGrid_2 are shown and the main columns are hidden; with any other tab it
                    ' is the reverse.
                    Dim c As Boolean = (cmbox_Вкладки_14.SelectedItem(0).ToString <> "20")
                    'боковая
                    For Each txt As String In listGrid_2
                        .Columns(txt).Visible = Not c
                    Next
                    'основная
                    For Each txt As String In listGrid_14Общий
                        .Columns(txt).Visible = c
                    Next
                End If

            End With
        Catch ex As Exception
            ' A missing column name or a null cell value lands here. Styling stops part way, and
            ' locks applied before the error remain.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка при оформлении таблицы!")
        End Try
    End Sub

    ''' <summary>
    ''' Shared by six combo boxes. cmbox_Вкладки_14 also triggers the handler below, so both run for
    ''' that combo.
    ''' </summary>
    Private Sub cmbox_Лесничество_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cmbox_Вкладки_2.SelectionChangeCommitted, cmbox_ПравоПользования.SelectionChangeCommitted, cmbox_Лесничество.SelectionChangeCommitted, cmbox_Вкладки_16.SelectionChangeCommitted, cmbox_Вкладки_8.SelectionChangeCommitted, cmbox_Вкладки_14.SelectionChangeCommitted

        Me.Cursor = Cursors.WaitCursor

        ' Sections 4 and 14 skip validation. Section 9 uses its own check, and every other section
        ' uses checkData. These checks drive isDirty.
        If Not {"9", "4", "14"}.Contains(номерГЛР_безООПТ) Then
            checkData()
        End If
        If номерГЛР_безООПТ = "9" Then checkData_9()
        ' For section 8, choosing the summary tab recomputes it through m_8_ГЛР(False) before the
        ' error flag is tested.
        If номерГЛР = "8" Then
            If sender.Name.ToString = "cmbox_Вкладки_8" Then
                If cmbox_Вкладки_8.SelectedItem(1).ToString = "итого по защитным и эксплуатационным лесам и резервным лесам" Then m_8_ГЛР(False)
            End If
        End If

        ' isDirty is evaluated after the checks above, so it reflects the data as just validated.
        If isDirty Then 'ошибки!
            MsgBox("На странице в данных есть ошибки!" & vbCrLf & vbCrLf &
"Вы не можете осуществить переход в другой раздел, пока не отредактируете данные согласно ПротоколОшибок.txt!" & vbCrLf & vbCrLf & vbCrLf &
"Выход на форму Главная по кнопке ЗАКРЫТЬ.", MsgBoxStyle.Exclamation, "Ошибки")

            ' Section 9 puts the forestry combo back to the entry whose third field equals
            ' lbl_Lesn. That label still holds the previously shown forestry, because it is only
            ' updated on the success path.
            If номерГЛР_безООПТ = "9" Then
                For idx As Integer = 0 To cmbox_Лесничество.Items.Count - 1
                    If cmbox_Лесничество.Items(idx)(2).ToString = lbl_Lesn.Text Then
                        cmbox_Лесничество.SelectedIndex = idx
                        Exit For
                    End If
                Next
            End If

            ' The protocol file is opened with its associated program so the user can see the
            ' listed errors.
            If IO.File.Exists(fileErrors) Then
                Process.Start(fileErrors)
            Else : MsgBox("Очень странно: ошибки есть, а файла ПротоколОшибок.txt нет. Вы ничего не делали?")
            End If

        Else
            'все хорошо, данные записаны без ошибок
            If Not m_ОбновитьДанные(Me) Then MsgBox("Почему-то изменения не удалось сохранить", MsgBoxStyle.Exclamation, "Ошибки")

            ' If saving fails, only a warning is shown, and filtering and relayout still go ahead.
            ' The labels are filled from the second field of the selected tab or right item for
            ' each section.
            m_Фильтры(0)
            If номерГЛР_безООПТ = "9" Then
                lbl_Explation.Text = cmbox_ПравоПользования.SelectedItem(1).ToString
            ElseIf номерГЛР_безООПТ = "16" Then
                lbl_Explation.Text = cmbox_Вкладки_16.SelectedItem(1).ToString
            ElseIf номерГЛР_безООПТ = "4" Then
                ToolStripLabel1.Text = ""
            ElseIf номерГЛР_безООПТ = "8" Then
                lbl_Explation.Text = cmbox_Вкладки_8.SelectedItem(1).ToString
            ElseIf номерГЛР_безООПТ = "14" Then
                lbl_Explation.Text = cmbox_Вкладки_14.SelectedItem(1).ToString
            ElseIf номерГЛР_безООПТ = "2" Then
                lbl_Explation.Text = cmbox_Вкладки_2.SelectedItem(1).ToString
            End If
            ' Records which forestry is now shown, so a later failed switch in section 9 can
            ' restore it.
            lbl_Lesn.Text = cmbox_Лесничество.SelectedItem(2).ToString

            ' Styling is reapplied after m_Фильтры(0), so the locks match the rows now in the
            ' grid.
            m_ОформлениеТаблицы()
            ' The guard skips selection when filtering leaves the grid empty.
            If dtGrid.RowCount > 0 Then dtGrid.Rows(0).Selected = True

        End If

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub cmbox_Вкладки_14_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cmbox_Вкладки_14.SelectionChangeCommitted
        ' Tab code "30" hides the add, edit and delete buttons; any other code shows them.
        btn_Добавить.Visible = cmbox_Вкладки_14.SelectedItem(0).ToString <> "30"
        btn_Редактировать.Visible = cmbox_Вкладки_14.SelectedItem(0).ToString <> "30"
        btn_УдалитьЗапись.Visible = cmbox_Вкладки_14.SelectedItem(0).ToString <> "30"
    End Sub

    ''' <summary>
    ''' Headers are assigned by position from nameColumns(), and then the service columns in listEnd
    ''' are hidden.
    ''' </summary>
    Public Sub ИменКолонок()   ' Присвоение названий столбцов
        Try
            Dim listStart As List(Of String) = nameColumns().ToList
            Dim listEnd As New List(Of String) From {"КодСубъектаРФ", "КодЛесничества", "НаименованиеЛесничества", "КодВидПраваПользования", "КодВидыМероприятий", "Доступ", "Вкладки", "Сумма", "Сумма2", "Меньше", "БольшеСуммы", "КодВидаРубок", "КодКЛ", "КодОбъектаЛС", "ПризнакИтога", "PRT", "КодПороды", "КодТипаДороги", "КодЦН", "КодСЛ", "КодЛесКультуры", "КодПороды"}

            With dtGrid
                ' Names are applied only if their count equals the column count. For example, 12
                ' names and 12 columns set header i to name i, while 11 names leave every header
                ' unchanged and show an error.
                If listStart.Count = .Columns.Count Then
                    For i As Integer = 0 To .ColumnCount - 1
                        .Columns(i).HeaderText = listStart.Item(i)
                    Next
                    For Each nameColEnd As String In listEnd
                        ' Names in listEnd that are absent from the grid are skipped rather than
                        ' raising an error.
                        If .Columns.Contains(nameColEnd) Then
                            .Columns(nameColEnd).Visible = False
                        End If
                    Next
                Else : MsgBox("Ошибка при наименовании столбцов в таблице: не совпадает количество столбцов в таблице!", MsgBoxStyle.Exclamation, "Ошибка")
                End If
            End With
        Catch ex As Exception
            MsgBox("Ошибка при наименовании столбцов в таблице: " + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

    Private Sub DataGridView_Sorted(ByVal sender As Object, ByVal e As EventArgs) Handles dtGrid.Sorted
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
    End Sub

    Private Sub frmContracts_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) _
        Handles Me.FormClosing
        Me.Cursor = Cursors.WaitCursor

        Try
            ' Only sections 1, 12 and 13 are re-checked on close. The other sections rely on
            ' isDirty as last set by the checks run when switching.
            If номерГЛР_безООПТ = "1" Then
                checkData_1()
            End If
            If номерГЛР_безООПТ = "12" Then
                checkData_12()
            End If
            If номерГЛР_безООПТ = "13" Then
                checkData_13()
            End If

            If isDirty Then
                Dim ошибки As Integer
                ошибки = MessageBox.Show("На странице в данных есть ошибки!" & vbCrLf & vbCrLf & _
                "Если вы выйдете сейчас, то потеряете ВСЕ изменения, которые внесли за текущий сеанс работы с программой!" & vbCrLf & vbCrLf & _
                "При нажатии кнопки НЕТ будет сформирован протокол контроля." & vbCrLf & vbCrLf & _
                "Вы точно хотите выйти?", "Ошибки", MessageBoxButtons.YesNo, _
                MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

                ' Yes closes without saving, because e.Cancel stays False. Finally still restores
                ' the cursor. The default button is No.
                If ошибки = Windows.Forms.DialogResult.Yes Then
                    Exit Sub
                End If

                ' Choosing No keeps the form open and shows the error protocol instead.
                e.Cancel = True
                If IO.File.Exists(fileErrors) Then
                    Process.Start(fileErrors)
                Else : MsgBox("Очень странно: ошибки есть, а файла ПротоколОшибок.txt нет. Вы ничего не делали?")
                End If
            Else
                ' With no errors, the data is saved. If saving fails, Yes keeps the form open and
                ' No lets it close anyway.
                If Not m_ОбновитьДанные(Me) Then
                    If MsgBox("Ошибка в введённых данных" & vbCrLf & _
"Если вы сейчас закроете форму, часть введенных данных не будет сохранена." & vbCrLf & _
"Если хотите остаться, чтобы проверить введенную информацию, нажмите ДА." & vbCrLf & _
"Если вы хотите уйти, несмотря ни на что, нажмите НЕТ.", MsgBoxStyle.YesNo, "Есть ошибки") = MsgBoxResult.Yes Then e.Cancel = True
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub btn_Close_Click(sender As System.Object, e As System.EventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' DataGridView
    ''' Потеря введеных символов при веведении некорректных данных.
    ''' </summary>
    Private Sub DataGridView_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dtGrid.DataError

        ' The first test needs the context to equal Parsing and Commit combined, not either one
        ' alone. The message appears only for these contexts, but the rollback below runs for
        ' every data error.
        If (e.Context = (DataGridViewDataErrorContexts.Parsing Or _
        DataGridViewDataErrorContexts.Commit)) _
            Or e.Context = DataGridViewDataErrorContexts.PreferredSize _
            Or (e.Context = DataGridViewDataErrorContexts.CurrentCellChange) _
        Then
            MsgBox("Введенное значение не соответствует типу поля!" & vbCrLf & vbCrLf & "Введите правильное значение.", MsgBoxStyle.Exclamation, "Ошибка ввода")
        End If

        ' Cancelling the pending edit on the binding source and then refreshing the editing cell
        ' puts back the stored value. This is why the typed characters are lost.
        bsGrid.CancelEdit()
        dtGrid.RefreshEdit()

        ' For a constraint violation, the row and the cell are marked with error text, and
        ' ThrowException is cleared so the exception is not raised again.
        If TypeOf e.Exception Is ConstraintException Then
            Dim view = DirectCast(sender, DataGridView)
            view.Rows(e.RowIndex).ErrorText = "an error"
            view.Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = "an error"
            e.ThrowException = False
        End If
    End Sub

    Private Sub DataGridView_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dtGrid.RowValidating

        Dim message As String = ""

        Try
        Catch ex As Exception
            MsgBox("Ошибка в данных: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Ошибка при проверке данных")
        Finally
            ' The check sits in Finally, so it also runs after an exception. A non-empty message
            ' cancels validation and keeps the user on the row.
            If message.Length > 0 Then
                MsgBox(message + vbCrLf + "Исправьте данные или отмените изменения, нажав Esc", MsgBoxStyle.Exclamation, "Ошибка ввода")
                e.Cancel = True
            End If
        End Try

    End Sub
End Class
