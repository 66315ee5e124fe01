' Hosts a form that shows one report's data for the selected subject and forestry in an editable
' grid, sharing module-level state from mdlПараметры (ds, номерГЛР, номерГЛР_безООПТ,
' КодЛесничества and others). On load the main form is hidden and a fixed set of setup methods is
' invoked by name; each returns True on success, and any False aborts the load with that method's
' message. m_ДаннВТаблицу loads the OleDb query result into the shared DataSet table "Данные" and
' binds it to the grid and navigator through one BindingSource. It then freezes, sizes, formats
' and aligns the columns according to the report number. Closing the form shows the main form
' again and drops "Данные".
Imports _0_ГЛР_DORRERA_24.mdlПараметры

Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restores the main form on any failure because it is hidden at the very start.
    ''' </summary>
    Private Sub frmContracts_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        frmMain.Visible = False
        Cursor = Cursors.WaitCursor

        ' Изменение текста заголовка формы просмотра
        If frmMain.cmbox_Лесничество.SelectedValue = "*" Then
            ' "*" in the main form's forestry list means all forestries are selected, which this
            ' title treats as view-only; a single forestry gets the editing title.
            Me.Text = appProject & " - Просмотр данных"
        Else
            Me.Text = appProject & " - Редактирование данных"
        End If

        ' Список процедур
        Try
            ' Maps each setup method's name to the message shown if that method returns False.
            ' m_ДаннВТаблицу comes first, so the grid is bound before the tab-list and layout
            ' methods run.
            Dim v_МетодОбработки As New Dictionary(Of String, String) From {
                {NameOf(m_ДаннВТаблицу), "Ошибки в данных! Попробуйте очистить бд и снова ввести информацию"},
                {NameOf(m_СлПравоПользования), "Ошибка при заполнении списка право пользования"},
                {"m_СлВкладки_16ГЛР", "Ошибка при заполнении списка вкладки"},
                {"m_СлВкладки_8ГЛР", "Ошибка при заполнении списка вкладки"},
                {"m_СлВкладки_14ГЛР", "Ошибка при заполнении списка вкладки"},
                {"m_ВидФормыВвода", "Ошибка при отрисовке интерфейса формы"},
                {"m_СлВкладки_2ГЛР", "Ошибка при заполнении списка вкладки"}
            }

            For Each keyValue In v_МетодОбработки
                ' CallByName invokes the method late-bound, and its result is coerced to Boolean.
                ' The first False throws, which skips the remaining methods and goes straight to
                ' the Catch below.
                If Not CallByName(Me, keyValue.Key, CallType.Method) Then
                    Throw New MyException(keyValue.Value.ToString)
                End If
            Next
            ' Refreshes the subject and forestry lists after the setup methods, passing this
            ' form's forestry combo as the target and modeForm as the mode.
            m_ОбновлениеСписковСубЛесн(frmMain.cmbox_СубъектРФ, Me.cmbox_Лесничество, frmMain.cmbox_ПериодОтчета, 1, modeForm)

            Dim v_Controls = New List(Of Control)
            ' Records a starting index of 0 for every ComboBox found on the form. Add throws if a
            ' name is already present, and the Catch then ends the load.
            For Each v_cmb As ComboBox In m_НайтиВсеComboBox(v_Controls, Me, GetType(ComboBox))
                dict_cmbIndCur.Add(v_cmb.Name, 0)
            Next

            ' The checks use substring tests, so order decides the branch. "9" and "15"/"16" are
            ' tested before "8", "14", "2" and "1". For example, "14" reaches the Contains("14")
            ' branch because the "4" test is an exact comparison. The explanatory label takes
            ' column 1 of the selected item in the matching tab combo.
            If номерГЛР.Contains("9") Then
                lbl_Explation.Text = cmbox_ПравоПользования.SelectedItem(1).ToString
                cmbox_ПравоПользования.Enabled = False
            ElseIf номерГЛР.Contains("15") Then
                lbl_Explation.Text = cmbox_Вкладки_2.SelectedItem(1).ToString
                Label4.Text = "Внимание! " & vbNewLine & "При вводе данных количество цифр после запятой должно быть не больше двух," & vbNewLine & _
                "иначе данные сохранятся некорректно!" & vbNewLine & _
                "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР.Contains("16") Then
                lbl_Explation.Text = cmbox_Вкладки_16.SelectedItem(1).ToString
                Label4.Text = "Внимание! " & vbNewLine & "При вводе данных количество цифр после запятой должно быть не больше четырёх," & vbNewLine & _
                "иначе данные сохранятся некорректно!" & vbNewLine & _
                "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР = "4" Then
                ToolStripLabel1.Text = ""
                Label4.Text = "Внимание! " & vbNewLine & "Данные вводятся в целых числах!" & vbNewLine & _
            "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР.Contains("8") Then
                lbl_Explation.Text = cmbox_Вкладки_8.SelectedItem(1).ToString
                Label4.Text = "Внимание! " & vbNewLine & "Данные вводятся в целых числах!" & vbNewLine & _
      "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР.Contains("14") Then
                lbl_Explation.Text = cmbox_Вкладки_14.SelectedItem(1).ToString
                Label4.Text = "Внимание! " & vbNewLine & "При вводе данных количество цифр после запятой должно быть не больше двух," & vbNewLine & _
                "иначе данные сохранятся некорректно!" & vbNewLine & _
         "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР_безООПТ.Contains("17") Then
                Label4.Text = "Внимание! " & vbNewLine & "При вводе данных количество знаков после запятой должно быть не больше одного," & vbNewLine & _
               "иначе данные сохранятся некорректно!"
            ElseIf номерГЛР_безООПТ.Contains("12") Then
                Label4.Text = "Внимание! " & vbNewLine & "Данные вводятся в целых числах!" & vbNewLine & _
"Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР.Contains("2") Then
                lbl_Explation.Text = cmbox_Вкладки_2.SelectedItem(1).ToString
                Label4.Text = "Внимание! " & vbNewLine & "При вводе данных количество цифр после запятой должно быть не больше двух," & vbNewLine & _
                "иначе данные сохранятся некорректно!" & vbNewLine & _
         "Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            ElseIf номерГЛР_безООПТ.Contains("1") Or номерГЛР_безООПТ.Contains("12") Or номерГЛР_безООПТ = "2" Then
                Label4.Text = "Внимание! " & vbNewLine & "Данные вводятся в целых числах!" & vbNewLine & _
"Контроль введённых данных осуществляется по кнопке ЗАКРЫТЬ."
            End If


            ' Shows column 2 of the selected forestry row; this needs a selection, otherwise the
            ' access fails into the Catch.
            lbl_Lesn.Text = cmbox_Лесничество.SelectedItem(2).ToString
            ' Report numbers carrying the "_ООПТ" suffix relabel the forestry caption.
            lbl_Лесничество.Text = IIf(номерГЛР.Contains("_ООПТ"), "ООПТ", "Лесничество")

            ' Filters and table styling run only after the grid has been bound by m_ДаннВТаблицу.
            m_Фильтры(0)
            m_ОформлениеТаблицы()

        Catch ex As Exception
            ' The form is disposed before the message, so it never appears, and the hidden main
            ' form is shown again.
            Me.Dispose()
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
            frmMain.Show()
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' Closing raises FormClosed, which restores the main form and drops the data table.
    ''' </summary>
    Private Sub btn_Закрыть_Click(sender As System.Object, e As System.EventArgs)
        Me.Close()
    End Sub
    Private Sub frmContracts_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        frmMain.Show()
        ' Removes the shared table so the next load fills a fresh one instead of adding rows to
        ' old data.
        If ds.Tables.Contains("Данные") Then ds.Tables.Remove("Данные")

    End Sub
    ''' <summary>
    ''' Loads the current report into the grid and returns True, including when no query template
    ''' exists for the report. It returns False only when an exception occurs, after showing its
    ''' message.
    ''' </summary>
    Function m_ДаннВТаблицу() As Boolean
        Try
            Dim dict_Columns As New Dictionary(Of String, Integer)

            ' TryGetValue leaves indColStart at its type's default when the report has no entry.
            ' That default is the first column the formatting loop below styles.
            dict_indCol.TryGetValue(номерГЛР_безООПТ, indColStart)

            ' dict_Columns collects the leading descriptive columns and their widths. Later they
            ' are made read-only, grey and, except for report "14", frozen.
            If Not номерГЛР.Contains("14") Then
                dict_Columns.Add("НаименованиеЛесничества", 200)
            End If

            If номерГЛР.Contains("9") Then
                dict_Columns.Add("ВидПраваПользования", 240)

            ElseIf номерГЛР.Contains("15") Or номерГЛР.Contains("16") Then
                dict_Columns.Add("Наименование", 750)
                dict_Columns.Add("ЕдИзмЛ", 50)
                dict_Columns.Add("КодСтроки", 50)

            ElseIf номерГЛР.Contains("4") AndAlso номерГЛР <> "14" Then
                dict_Columns.Add("НаименованиеУчЛесничества", 250)

            ElseIf номерГЛР.Contains("8") Then
                dict_Columns.Add("Наименование", 250)
                dict_Columns.Add("ЕдИзмЛ", 50)
                dict_Columns.Add("КодСтроки", 50)

            ElseIf номерГЛР = "14" Then
                dict_Columns.Add("Наименование", 250)
                dict_Columns.Add("НаименованиеУчЛесничества", 200)
                dict_Columns.Add("НаимПороды", 240)

            ElseIf номерГЛР_безООПТ = "17" Then
                dict_Columns.Add("Наименование", 250)
                dict_Columns.Add("ЕдИзмЛ", 50)
                dict_Columns.Add("Всего", 150)
                dict_Columns.Add("ВсегоЛВ", 150)
                dict_Columns.Add("ВсегоЛХ", 150)
            ElseIf номерГЛР_безООПТ = "1" Or номерГЛР_безООПТ = "13" Or номерГЛР_безООПТ = "2" Then
                dict_Columns.Add("КодСтроки", 50)
                dict_Columns.Add("Наименование", 250)
            ElseIf номерГЛР_безООПТ = "12" Then
                dict_Columns.Add("КодСтроки", 50)
                dict_Columns.Add("Наименование", 400)
            End If

            ' Exposes the fixed column names to the rest of the form.
            list_Columns_Fix = dict_Columns.Keys.ToList

            Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                ' With no query template for the report, only a message is shown and the grid is
                ' left unbound.
                If dict_Query.TryGetValue(номерГЛР_безООПТ, strQueryMain) Then

                    Dim strQuery As String = ""
                    ' Placeholder {0} receives the subject code and {1} an optional forestry
                    ' filter. "*" yields an empty filter. Otherwise reports "4" and "8" get "
                    ' WHERE ", others " AND ", and reports 9/15/16/17 prefix "PART1.". For code 05
                    ' in report 9 this gives " AND PART1.КодЛесничества='05' ". Single quotes are
                    ' doubled.
                    strQuery = String.Format(strQueryMain, КодСубъекта, IIf(КодЛесничества <> "*", _
                    " " & IIf({"4", "8"}.Contains(номерГЛР_безООПТ), "WHERE", "AND") & " " & IIf({"9", "15", "16", "17"}.Contains(номерГЛР_безООПТ), "PART1.", "") & _
                    "КодЛесничества='" & Replace(mdlПараметры.КодЛесничества, "'", "''") & "' ", ""))

                    conn.Open()

                    ' Fill appends to an existing table, so the old one is removed first.
                    If ds.Tables.Contains("Данные") Then ds.Tables.Remove("Данные")

                    Using da As New OleDb.OleDbDataAdapter(strQuery, conn)
                        da.Fill(ds, "Данные")
                    End Using

                    conn.Close()

                    ' Очистка datagridview
                    dtGrid.DataSource = Nothing

                    ' Заполнение datagridview
                    bsGrid = New BindingSource(ds, "Данные")
                    bdNavigator.BindingSource = bsGrid
                    ' The grid and navigator share one BindingSource, so moving through the
                    ' navigator moves the grid's current row.
                    dtGrid.DataSource = bsGrid

                    ' Оформление таблицы
                    ИменКолонок()

                    ' Длина столбца
                    If {"15", "16"}.Contains(номерГЛР_безООПТ) Then
                        ' These names must come from the query. A missing column makes the access
                        ' fail, and the Catch then returns False.
                        dtGrid.Columns("ОбъёмУстан").Width = 170
                        dtGrid.Columns("ОбъёмВыполнение").Width = 170
                        dtGrid.Columns("ОбъёмВыполнениеЛица").Width = 170
                    End If

                    If {"9"}.Contains(номерГЛР_безООПТ) Then
                        dtGrid.Columns("Геолог").Width = 120
                    End If

                    ' Freezing a DataGridView column also freezes the columns to its left.
                    For Each dict In dict_Columns
                        If номерГЛР <> "14" Then dtGrid.Columns(dict.Key).Frozen = True
                        dtGrid.Columns(dict.Key).ReadOnly = True
                        dtGrid.Columns(dict.Key).Width = dict.Value
                        dtGrid.Columns(dict.Key).DefaultCellStyle.BackColor = Color.Silver
                    Next


                    ' Styles every column from indColStart onward. Report "4" is styled by
                    ' absolute position, 4 and 6 unformatted, 5 and 7 as dates, 8 to 11 as
                    ' integers. Report "14" sets only columns 10 and 14.
                    For i As Integer = indColStart To dtGrid.Columns.Count - 1

                        If номерГЛР = "4" Then
                            Select Case i
                                Case 4, 6
                                    dtGrid.Columns(i).DefaultCellStyle.Format = ""
                                Case 5, 7
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "dd.MM.yyyy"
                                Case 8 To 11
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N0"
                            End Select
                        Else
                            If номерГЛР = "8" Then
                                dtGrid.Columns(i).DefaultCellStyle.Format = "N0"
                            ElseIf номерГЛР = "14" Then
                                Select Case i
                                    Case 10
                                        dtGrid.Columns(i).DefaultCellStyle.Format = "N2"
                                    Case 14
                                        dtGrid.Columns(i).DefaultCellStyle.Format = "N0"
                                End Select
                            Else
                                ' Decimal places follow the report: "9" and unlisted numbers such
                                ' as "16" use N4, "15" N2, "17" N1, and "1", "12", "13", "2" whole
                                ' numbers. So 3.14159 shows as 3.1416 under N4.
                                If номерГЛР_безООПТ = "9" Then
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N4"
                                ElseIf номерГЛР_безООПТ = "15" Then
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N2"
                                ElseIf номерГЛР_безООПТ = "17" Then
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N1"
                                ElseIf номерГЛР_безООПТ = "1" Or номерГЛР_безООПТ = "12" Or номерГЛР_безООПТ = "13" Or номерГЛР_безООПТ = "2" Then
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N0"
                                Else
                                    dtGrid.Columns(i).DefaultCellStyle.Format = "N4"
                                End If
                            End If

                        End If

                        ' Text names are left-aligned, codes, units and short labels centred, and
                        ' everything else, mostly numbers, right-aligned.
                        If {"Наименование", "Урочище", "НаимПороды", "НаименованиеУчЛесничества"}.Contains(dtGrid.Columns(i).Name) Then
                            dtGrid.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                        ElseIf {"Аттестация", "Семеношение", "Квартал", "Выделы", "ЕдИзмЛ", "КодСтроки"}.Contains(dtGrid.Columns(i).Name) Then
                            dtGrid.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
                        Else
                            dtGrid.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopRight
                        End If
                    Next

                Else
                    MsgBox("Ошибки в данных: ",
                           MsgBoxStyle.Exclamation,
                           "Ошибки в данных")
                End If
            End Using
            ' Reached whether or not a query template existed.
            m_ДаннВТаблицу = True
        Catch ex As Exception
            MsgBox("Ошибки в данных: " & ex.Message,
                   MsgBoxStyle.Exclamation,
                   "Ошибки в данных")
            ' The load loop treats False as failure and raises the dictionary message for this
            ' method.
            m_ДаннВТаблицу = False
        End Try
    End Function

End Class
