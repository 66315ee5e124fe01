Imports System.Data.OleDb

Partial Public Class frmContracts
    Inherits Form

#Region "Глобальные переменные"
#End Region

#Region "Проверка данных"
    ''' <summary>
    ''' Checks each grid row for a timber volume (Древесина) and area (ДревесинаГа) pair where
    ''' exactly one of the two is zero, and writes one line per such row to fileErrors. The check
    ''' runs only when номерГЛР_безООПТ is "9". isDirty tells the caller whether anything was
    ''' reported.
    ''' </summary>
    Sub checkData_9()
        Try
            Dim message As String = "В строке  '{0}' не заполнена графа 'Заготовка древесины, {1}'."
            Dim errors As New Dictionary(Of String, String)

            ' Creating and closing the stream straight away leaves an empty file on disk without
            ' keeping a handle open for the later WriterTXT calls.
            If Not System.IO.File.Exists(fileErrors) Then
                Dim f As System.IO.FileStream = System.IO.File.Create(fileErrors)
                f.Close()
            End If

            Dim lcf5 As String = ""
            Dim lcf6 As String = ""

            '_____________________________
            Dim val0 As Decimal = 0  'Древесина, тыс. м3
            Dim val1 As Decimal = 0  'Древесина, тыс. м3
            Dim val2 As Decimal = 0  'Древесина, Га
            '_____________________________

            Dim lcf1 As String = ""  'КодСубъектаРФ 
            Dim lcf2 As String = ""  'КодЛесничества
            Dim lcf3 As String = ""  'КодВидПраваПользования
            Dim lcf4 As String = ""
            Dim val4 As Decimal = 0
            Dim listLes As New List(Of String)

            Dim i As Int32 = 0
            isDirty = False

            ' The error file is created and isDirty is reset before this exit, so both happen for
            ' every form number, not only form 9.
            If Not (номерГЛР_безООПТ = "9") Then Exit Sub

            If System.IO.File.Exists(fileErrors) Then
                ' Only a notepad process whose window title names this file is ended.
                Dim ProcessArray() = Process.GetProcessesByName("notepad")
                For Each item In ProcessArray
                    ' The match is a substring test of the window title against the file name
                    ' without extension, so a notepad window showing another file whose title
                    ' contains that text is ended as well.
                    If item.MainWindowTitle.Contains(System.IO.Path.GetFileNameWithoutExtension(fileErrors)) Then item.Kill()
                Next
            End If

            ' This is the only write in a normal pass that passes False, and it comes before any
            ' row is checked. Every report line written below passes True. "-".PadLeft(30) is 29
            ' spaces followed by one dash.
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            For ir As Int32 = 0 To dtGrid.Rows.Count - 1
                lcf1 = dtGrid.Rows(ir).Cells("КодСубъектаРФ").Value.ToString
                lcf2 = dtGrid.Rows(ir).Cells("КодЛесничества").Value.ToString
                lcf3 = dtGrid.Rows(ir).Cells("КодВидПраваПользования").Value.ToString

                ' Rounding to 4 decimals makes a tiny value count as zero in the test below. For
                ' example, 0.00004 becomes 0.
                val1 = Math.Round(dtGrid.Rows(ir).Cells("Древесина").Value, 4)
                val2 = Math.Round(dtGrid.Rows(ir).Cells("ДревесинаГа").Value, 4)

                ' In VB, And binds tighter than Or, so this reads (val1 = 0 And val2 <> 0) Or
                ' (val1 <> 0 And val2 = 0). A row is flagged only when exactly one value is zero:
                ' 0 and 1.5 is flagged, while 0 and 0 or 2 and 1.5 is not.
                If val1 = 0 And val2 <> 0 Or val1 <> 0 And val2 = 0 Then
                    ' The header (timestamp plus the forestry name in upper case) is written once,
                    ' before the first flagged row. The forestry name comes from that first
                    ' flagged row's КодЛесничества.
                    If Not isDirty Then
                        ' HH gives a 24-hour clock hour.
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        ' If the dictionary has no row with this code, indexing the empty list
                        ' with (0) throws. The Catch then shows the message and stops the whole
                        ' check.
                        Dim lesnich As Object = ds.Tables("Словарь_Лесничеств_БезВсе").AsEnumerable().Where(Function(r_) r_.Field(Of String)("КодЛесничества") = lcf2).Select(Function(r_) r_.Field(Of String)("НаименованиеЛесничества")).ToList()(0)

                        Dim пп As Object = ds.Tables("Сп_ВидПраваПользования").AsEnumerable().Where(Function(r_) r_.Field(Of String)("КодВидПраваПользования") = lcf3).Select(Function(r_) r_.Field(Of String)("ВидПраваПользования")).ToList()(0)

                        WriterTXT(fileErrors, lesnich.ToString().ToUpper, True)

                    End If
                    ' {0} gets the right-of-use name looked up by the row's
                    ' КодВидПраваПользования. {1} names the missing value: "объём" when the volume
                    ' is zero, "площадь" otherwise. For example, val1 = 0 and val2 = 2 gives
                    ' "объём".
                    WriterTXT(fileErrors, String.Format(message,
                                                        ds.Tables("Сп_ВидПраваПользования").AsEnumerable().Where(Function(r_) r_.Field(Of String)("КодВидПраваПользования") = lcf3).Select(Function(r_) r_.Field(Of String)("ВидПраваПользования")).ToList()(0),
                                                        IIf(val1 = 0, "объём", "площадь")), True)

                    isDirty = True
                End If
            Next

            ' Here isDirty is still False, meaning no row was flagged, so the file gets one more
            ' write with an empty string and False.
            If Not isDirty Then
                WriterTXT(fileErrors, "", False)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")
        End Try
    End Sub
#End Region
#Region "Рекурсивное обращение по коллекции Controls формы"
    ''' <summary>
    ''' Walks the control tree depth first and adds every control whose runtime type is exactly
    ''' ctrlType. Subclasses do not match, because the test uses Is on the types. The same list is
    ''' filled in place and returned. A Nothing parent returns the list unchanged.
    ''' </summary>
    Public Shared Function m_НайтиВсеComboBox(list As List(Of Control), parent As Control, ctrlType As Type) As List(Of Control)
        If parent Is Nothing Then
            Return list
        End If
        If parent.[GetType]() Is ctrlType Then
            list.Add(parent)
        End If
        For Each child As Control In parent.Controls
            m_НайтиВсеComboBox(list, child, ctrlType)
        Next
        Return list
    End Function

    'Все Комбобоксы на форме поместить в коллекцию( dict_cmbIndCur )
    Private Sub allCmbIndex()
        Try
            ' Only direct children of the form are scanned, not controls inside containers.
            ' Dictionary.Add throws on a name that is already present, so a second call stops at
            ' the first such name and skips the rest.
            For Each obj As Control In Me.Controls
                If obj.GetType = GetType(System.Windows.Forms.ComboBox) Then dict_cmbIndCur.Add(obj.Name, 0)
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки")
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Returns True without binding anything unless the form is "9". Binding uses the table's
    ''' shared DefaultView, so clearing RowFilter also clears any filter set on that view elsewhere.
    ''' An empty table makes SelectedIndex = 0 throw, and the function then returns False.
    ''' </summary>
    Public Function m_СлПравоПользования() As Boolean
        Try
            If Not номерГЛР_безООПТ = "9" Then Return True

            Dim dv As DataView = ds.Tables("Сп_ВидПраваПользования").DefaultView
            With cmbox_ПравоПользования
                dv.RowFilter = ""
                .DisplayMember = "ВидПраваПользования"
                .ValueMember = "КодВидПраваПользования"
                .DataSource = dv
                .SelectedIndex = 0
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same binding pattern as m_СлПравоПользования, applied when номерГЛР_безООПТ is "2".
    ''' </summary>
    Public Function m_СлВкладки_2ГЛР() As Boolean
        Try
            If Not номерГЛР_безООПТ = "2" Then Return True
            Dim dv As DataView = ds.Tables("Сп_Порода_2").DefaultView
            With cmbox_Вкладки_2
                dv.RowFilter = ""
                .DisplayMember = "Вкладки"
                .ValueMember = "НомерВкладки"
                .DataSource = dv
                .SelectedIndex = 0
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same binding pattern, applied when номерГЛР_безООПТ is "16".
    ''' </summary>
    Public Function m_СлВкладки_16ГЛР() As Boolean
        Try
            If Not номерГЛР_безООПТ = "16" Then Return True
            Dim dv As DataView = ds.Tables("Сп_ВидМероприятий_16").DefaultView
            With cmbox_Вкладки_16
                dv.RowFilter = ""
                .DisplayMember = "Вкладки"
                .ValueMember = "НомерВкладки"
                .DataSource = dv
                .SelectedIndex = 0
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike the methods above, this one tests номерГЛР rather than номерГЛР_безООПТ.
    ''' </summary>
    Public Function m_СлВкладки_8ГЛР() As Boolean
        Try
            If Not номерГЛР = "8" Then Return True
            Dim dv As DataView = ds.Tables("Сп_КатегорииЛесов").DefaultView
            With cmbox_Вкладки_8
                dv.RowFilter = ""
                .DisplayMember = "НаименованиеКЛ"
                .ValueMember = "КодКЛ"
                .DataSource = dv
                .SelectedIndex = 0
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function m_СлВкладки_14ГЛР() As Boolean
        Try
            If Not номерГЛР = "14" Then Return True
            ' The lookup table is built in memory only on the first call and cached in ds. Later
            ' calls just rebind it. Its codes 10, 20 and 30 are read elsewhere only by their first
            ' character ("1", "2", "3").
            If Not ds.Tables.Contains("Сп_14") Then
                Dim dt As New DataTable("Сп_14")
                Dim dict As New Dictionary(Of String, String)

                dict.Add("10", "Объекты лесного семеноводства")
                dict.Add("20", "Плюсовые деревья")
                dict.Add("30", "Итоговый раздел")

                Dim dC As New DataColumn
                With dC
                    .DataType = Type.GetType("System.String")
                    .ColumnName = "cd"
                End With
                dt.Columns.Add(dC)

                dC = New DataColumn
                With dC
                    .DataType = Type.GetType("System.String")
                    .ColumnName = "Ob"
                End With
                dt.Columns.Add(dC)

                Dim dr As DataRow
                For Each pair In dict
                    dr = dt.NewRow
                    dr("cd") = pair.Key
                    dr("Ob") = pair.Value
                    dt.Rows.Add(dr)
                Next

                ds.Tables.Add(dt)
            End If

            Dim dv As DataView = ds.Tables("Сп_14").DefaultView
            With cmbox_Вкладки_14
                dv.RowFilter = ""
                .DisplayMember = "Ob"
                .ValueMember = "cd"
                .DataSource = dv
                .SelectedIndex = 0
            End With

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#Region "Итоговая сумма по лесничеству"
    ''' <summary>
    ''' For each forestry, rows whose КодВидаРубок starts with 3 get every column from index 11 on
    ''' overwritten. The new value is that column's sum over the rows of the same subject and
    ''' forestry whose КодВидаРубок does not start with 3.
    ''' </summary>
    Private Sub m_8_ГЛР(Optional ByVal updAll As Boolean = False)
        Dim lcf_ВидРуб As String = ""   'КодВидаРубок

        Dim val1 As Decimal = 0          'Объём
        Dim listLes As New List(Of String)  'лесничества

        Dim cd_Les As String             'КодЛесничества
        Dim cd_Sub As String = ""        'КодСубъектаРФ
        Dim lcf2 As String
        Dim Mss As DataRow()
        Try

            cd_Sub = КодСубъекта

            If Not updAll Then
                ' Without updAll, only the forestry currently selected in the combo is totalled,
                ' taken from the second field of the selected item.
                listLes.Add(cmbox_Лесничество.SelectedItem(1).ToString)
            Else
                ' Collects the distinct forestry codes of the current subject found in Данные.
                listLes = ds.Tables("Данные").AsEnumerable().Select(Function(row) New With {Key .row = row, Key .cdS = row.Field(Of String)("КодСубъектаРФ")}).
                                                             Select(Function(a) New With {Key .a = a, Key .cdL = a.row.Field(Of String)("КодЛесничества")}).
                                                             Where(Function(a) a.a.cdS = cd_Sub).Select(Function(a) a.cdL).Distinct.ToList
            End If

            For Each item In listLes
                cd_Les = item
                ' Like '3*' selects the rows whose cut-type code starts with 3. These are the rows
                ' that receive the totals.
                Mss = ds.Tables("Данные").Select("КодВидаРубок Like '3*' AND КодСубъектаРФ ='" & cd_Sub & "' AND КодЛесничества ='" & cd_Les & "'")
                For Each rw In Mss
                    lcf_ВидРуб = rw("КодВидаРубок")

                    ' Every column from index 11 to the end is read as Decimal. A DBNull or
                    ' non-decimal value throws, the Catch shows a message, and rows already
                    ' overwritten keep their new values.
                    For iR As Int32 = 11 To ds.Tables("Данные").Columns.Count - 1

                        lcf2 = ds.Tables("Данные").Columns(iR).ColumnName.ToString

                        val1 = 0

                        ' Summing only codes that do not start with 3 keeps total rows out of
                        ' their own sums. For example, detail rows holding 5 and 7 in a column
                        ' give 12 in each total row. The whole table is rescanned for every column
                        ' of every total row.
                        val1 = ds.Tables("Данные").AsEnumerable.Select(Function(row) New With {Key .row = row, Key .cdR = row.Field(Of String)("КодВидаРубок")}).
                                                                 Select(Function(a) New With {Key .a = a, Key .cdS = a.row.Field(Of String)("КодСубъектаРФ")}).
                                                                 Select(Function(a) New With {Key .a = a, Key .cdL = a.a.row.Field(Of String)("КодЛесничества")}).
                                                                 Where(Function(a) a.a.cdS = cd_Sub And a.cdL = cd_Les And Not (a.a.a.cdR Like "3*")).Select(Function(a) a.a.a.row.Field(Of Decimal)(lcf2)).Sum
                        rw(iR) = val1
                    Next
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки")
        End Try
    End Sub
#End Region
#Region "Добавить объект на семеноводство/плюсовое дерево"
    ''' <summary>
    ''' Handles both buttons, using Tag "1" for add and "2" for edit. Only edit needs a selected
    ''' row. The message picks its wording from the first character of the selected section code.
    ''' </summary>
    Private Sub btn_AddObj_Click(sender As Object, e As EventArgs) Handles btn_Добавить.Click, btn_Редактировать.Click

        If dtGrid.SelectedRows.Count = 0 And sender.Tag = "2" Then
            MsgBox("Не выбран" & IIf(cmbox_Вкладки_14.SelectedItem(0).ToString().Chars(0).ToString = "1", " объект семеноводства", "о плюсовое дерево") & " для редактирования", MsgBoxStyle.Information, "Редактирование невозможно")
            Exit Sub
        End If

        Dim frmA As New frmAdd
        Dim ind As Int32 = 0

        If dtGrid.SelectedRows.Count > 0 Then
            ' When nothing is selected, ind stays 0, which is what add mode passes.
            ind = dtGrid.SelectedCells(0).RowIndex
        End If

        With frmA
            ' Passes the second and third fields of the selected forestry item. refMain lets the
            ' dialog reach this form, and modeSave is True only for Tag "1". ShowDialog is modal,
            ' so this handler returns after the dialog closes.
            .cd_Les = cmbox_Лесничество.SelectedItem(1).ToString
            .nameLes = cmbox_Лесничество.SelectedItem(2).ToString
            .modeF = cmbox_Вкладки_14.SelectedItem(0).ToString().Chars(0).ToString
            .refMain = Me
            .modeSave = (sender.Tag = "1")
            .editIndex = ind
            .ShowDialog()
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Returns 1 on every call.
    ''' </summary>
    Public Function m_ВзятьИндексСтроки() As Int32
        Try
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function


    Private Sub btn_УдалитьЗапись_Click(sender As Object, e As EventArgs) Handles btn_УдалитьЗапись.Click
        Try
            Dim selIndex As Int32 = 0
            Dim iStr As Int32 = 0

            If dtGrid.SelectedRows.Count = 0 Then
                MsgBox("Вы не выбрали строку для удаления!", MsgBoxStyle.Information, "Удаление")
                Exit Sub
            End If

            If dtGrid.SelectedRows.Count > 0 Then
                selIndex = dtGrid.SelectedCells(0).RowIndex
            End If

            ' deleteRow gets the first character of the selected section code and the first
            ' selected row. The grid is then reloaded, filtered and formatted in that order.
            deleteRow(cmbox_Вкладки_14.SelectedItem(0)(0).ToString, dtGrid.SelectedRows(0))

            m_ДаннВТаблицу()
            m_Фильтры(0)
            m_ОформлениеТаблицы()
            iStr = dtGrid.Rows.GetRowCount(DataGridViewElementStates.Visible)

            If iStr = 0 Then Exit Sub

            ' Keeps the selection at the same position, or moves it to the last visible row. With
            ' 5 rows, deleting index 4 leaves 4, and 5 < 4 fails, so row 3 is selected. Deleting
            ' index 1 instead selects row 1, the row that moved up.
            If selIndex + 1 < iStr Then
                dtGrid.Rows(selIndex).Selected = True
            Else
                dtGrid.Rows(iStr - 1).Selected = True
            End If
        Catch ex As Exception
            MsgBox("Ошибка при удалении: " & ex.Message, MsgBoxStyle.Exclamation, "Errors")
        End Try
    End Sub

End Class
