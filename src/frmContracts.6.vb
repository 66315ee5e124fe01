' Filters the contracts grid by the form's combo boxes and stops its columns from sorting
' themselves. m_Фильтры can first reset the forestry combo, the tab combo for the current
' register, or both. It then joins one equality clause per active combo with AND and puts the
' result in bsGrid.Filter. The reset button calls it with mode 3 before m_ОформлениеТаблицы, so
' the selections are cleared before that routine runs. After each data binding every column is
' switched to programmatic sorting.
Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    Sub m_Фильтры(Optional ByVal mode As Integer = 0)  '0- полы фильтров, 1 - сброс общих фильтров, 2 - сброс фильтров по вкладке, 3 - сброс всех 
        Try
            Dim Фильтр As String = "" : Dim fltr_Вкладка As ComboBox = Nothing
            ' Picks the tab combo for the current register number; registers 15 and 2 both use
            ' cmbox_Вкладки_2. For any other number it stays Nothing, so mode 2 resets nothing and
            ' mode 3 resets only the forestry combo.
            Select Case номерГЛР_безООПТ
                Case "9" : fltr_Вкладка = cmbox_ПравоПользования
                Case "15" : fltr_Вкладка = cmbox_Вкладки_2
                Case "16" : fltr_Вкладка = cmbox_Вкладки_16
                Case "8" : fltr_Вкладка = cmbox_Вкладки_8
                Case "14" : fltr_Вкладка = cmbox_Вкладки_14
                Case "2" : fltr_Вкладка = cmbox_Вкладки_2
            End Select
            ' Mode 0 resets nothing and only rebuilds the filter from the current selections.
            Select Case mode
                Case 1 : Me.cmbox_Лесничество.SelectedIndex = 0
                Case 2 : If fltr_Вкладка IsNot Nothing Then fltr_Вкладка.SelectedIndex = 0
                Case 3
                    Me.cmbox_Лесничество.SelectedIndex = 0
                    If fltr_Вкладка IsNot Nothing Then fltr_Вкладка.SelectedIndex = 0
            End Select
            ' A combo adds a clause only if it has items and its SelectedValue is not the "all"
            ' marker ("*" for forestry, "0" for the others). The quoted value comes from column 1
            ' or 0 of the selected item, not from SelectedValue. Two active combos give "A='x' AND
            ' B='y'".
            If Me.cmbox_Лесничество.Items.Count > 0 Then If (Me.cmbox_Лесничество.SelectedValue.ToString <> "*") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "КодЛесничества='" + Me.cmbox_Лесничество.SelectedItem(1).ToString + "'"
            If Me.cmbox_ПравоПользования.Items.Count > 0 Then If (Me.cmbox_ПравоПользования.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "КодВидПраваПользования='" + Me.cmbox_ПравоПользования.SelectedItem(0).ToString + "'"
            If Me.cmbox_Вкладки_2.Items.Count > 0 Then If (Me.cmbox_Вкладки_2.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "Вкладки='" + Me.cmbox_Вкладки_2.SelectedItem(1).ToString + "'"
            If Me.cmbox_Вкладки_16.Items.Count > 0 Then If (Me.cmbox_Вкладки_16.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "Вкладки='" + Me.cmbox_Вкладки_16.SelectedItem(1).ToString + "'"
            If Me.cmbox_Вкладки_8.Items.Count > 0 Then If (Me.cmbox_Вкладки_8.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "КодКЛ='" + Me.cmbox_Вкладки_8.SelectedItem(0).ToString + "'"
            If Me.cmbox_Вкладки_14.Items.Count > 0 Then If (Me.cmbox_Вкладки_14.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "PRT='" + Me.cmbox_Вкладки_14.SelectedItem(0).ToString + "'"
            If Me.cmbox_Вкладки_2.Items.Count > 0 Then If (Me.cmbox_Вкладки_2.SelectedValue.ToString <> "0") = True Then Фильтр += IIf(Фильтр.Length > 0, " AND ", "") + "Вкладки='" + Me.cmbox_Вкладки_2.SelectedItem(1).ToString + "'"
            ' An empty string removes the filter, so all rows show when no combo is active.
            Me.bsGrid.Filter = Фильтр
        Catch ex As Exception : MsgBox("Ошибка при настройке фильтров: " + vbCrLf + ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Ошибка") : End Try
    End Sub

    Private Sub btn_СброситьФильтры_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_СброситьФильтры.Click
        Me.Cursor = Cursors.WaitCursor
        m_Фильтры(3)
        m_ОформлениеТаблицы()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub dtGrid_ColumnHeaderMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dtGrid.ColumnHeaderMouseClick

    End Sub

    Private Sub dtGrid_DataBindingComplete(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles dtGrid.DataBindingComplete
        Cursor.Current = Cursors.WaitCursor
        ' Programmatic mode keeps a header click from sorting the grid by itself, so the grid is
        ' sorted only when code asks for it.
        For Each Колонка As DataGridViewColumn In Me.dtGrid.Columns
            Колонка.SortMode = DataGridViewColumnSortMode.Programmatic
        Next
    End Sub

End Class
