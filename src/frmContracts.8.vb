' Methods of the contracts form that work on the dataset table Данные and the grid dtGrid for the
' report number held in номерГЛР_безООПТ. m_setValue copies an edited grid cell back into the
' matching table row, m_ВидФормыВвода shows only the layout column for the current report, and
' m_ViewConsole prints the table and the grid to the console. checkData compares grid values with
' table rows for reports 15 and 16, writes warnings to fileErrors and sets isDirty. While isDirty
' is True, cmbox_SelectedIndexChanged puts each handled combo box back to its last recorded index,
' so checkData must finish without breaches before selections can change again.
Imports System.Data.OleDb
Imports System
Imports System.IO
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes grid cell (rInd, cInd) into the Данные row with the same КодЛесничества and the same
    ''' value in a report-specific key column; the table column written is the one named like the
    ''' grid column. Any failure is swallowed and nothing is written, including the case of no
    ''' matching row, where Select(...)(0) throws.
    ''' </summary>
    Private Sub m_setValue(ByVal rInd As Integer, ByVal cInd As Integer)
        Dim tmpDec As Decimal = Nothing
        Dim rl As Integer = Nothing
        Dim varUsl As String = ""

        Try
            ' Only reports 4, 8 and 15 are copied back; for the rest the table is left untouched.
            If Not {"4", "8", "15"}.Contains(номерГЛР_безООПТ) Then
                Return
            End If
            If Not ds.Tables.Contains("Данные") Then
                Return
            End If
            ' An empty cell is not written, so the table keeps its old value instead of getting
            ' zero.
            If dtGrid.Rows(rInd).Cells(cInd).Value.ToString = "" Then
                Return
            End If

            ' Key column that, together with КодЛесничества, identifies the table row for this
            ' report.
            If номерГЛР_безООПТ = "4" Then
                varUsl = "НаименованиеУчЛесничества"
            ElseIf номерГЛР_безООПТ = "8" Then
                varUsl = "КодВидаРубок"
            ElseIf номерГЛР_безООПТ = "15" Then
                varUsl = "КодВидыМероприятий"
            End If
            ' Decimal places kept: whole numbers for reports 4 and 8, seven places for report 15.
            If {"4", "8"}.Contains(номерГЛР_безООПТ) Then
                rl = 0
            ElseIf номерГЛР_безООПТ = "15" Then
                rl = 7
            End If

            ' {2} is the column name and {1} its value. For report 8, forestry 12 and code 3 this
            ' gives КодЛесничества='12' AND КодВидаРубок='3'. Only the first matching row is
            ' updated.
            Dim strFind As String = String.Format("КодЛесничества='{0}' AND {2}='{1}'", dtGrid.Rows(rInd).Cells("КодЛесничества").Value.ToString, dtGrid.Rows(rInd).Cells(varUsl).Value.ToString, varUsl)

            Dim indRowf As Integer = ds.Tables("Данные").Rows.IndexOf(ds.Tables("Данные").Select(strFind)(0))
            ' On text that cannot be parsed, TryParse leaves tmpDec at 0, so 0 is written. Parsing
            ' follows the current culture.
            Decimal.TryParse(dtGrid.Rows(rInd).Cells(cInd).Value.ToString, tmpDec)
            ' Math.Round on a Decimal rounds halves to even. For report 4, 2.5 becomes 2 and 3.5
            ' becomes 4; for report 15, 1.23456789 becomes 1.2345679.
            ds.Tables("Данные").Rows(indRowf).Item(dtGrid.Columns(cInd).Name) = Math.Round(tmpDec, rl)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gives the current report's column of TblLayot_List a percentage width and collapses the
    ''' other inner columns. Returns True when the styles were set and False if any exception
    ''' occurred.
    ''' </summary>
    Public Function m_ВидФормыВвода() As Boolean
        Dim rl As Boolean = Nothing
        Try
            Dim dic As New Dictionary(Of String, Integer) From {{"2", 1}, {"9", 2}, {"16", 3}, {"8", 4}, {"14", 5}, {"4", 6}}
            Dim strStart As Integer = Nothing
            ' A report missing from the map leaves strStart at 0. Because the loop starts at 1,
            ' every inner column is then collapsed.
            dic.TryGetValue(номерГЛР_безООПТ, strStart)
            If strStart = -1 Then
                Throw New MyException("Программа не может прочитать неизменяемые параметры! " &
                                      "Что-то работает не так!")
            End If
            ' The first and last column styles are never changed.
            For i As Integer = 1 To TblLayot_List.ColumnStyles.Count - 2
                If i = strStart Then
                    TblLayot_List.ColumnStyles(i).SizeType = SizeType.Percent
                    ' For report 9, column 2 gets 60 percent, or 25 when номерГЛР is "2". Column 1
                    ' and columns 3 through Count-2 get an absolute width of 0.
                    TblLayot_List.ColumnStyles(i).Width = VB.IIf(номерГЛР = "2", 25, 60)
                Else
                    TblLayot_List.ColumnStyles(i).SizeType = SizeType.Absolute
                    TblLayot_List.ColumnStyles(i).Width = 0
                End If
            Next

            rl = True
        Catch ex As Exception
            rl = False
        End Try
        Return rl
    End Function
    ''' <summary>
    ''' Prints Данные and then dtGrid row by row. Each row starts with its index padded to 5
    ''' characters, and cells are separated by " | ". A cntRows of 0 means all rows of Данные, and
    ''' the same count is used for the grid.
    ''' </summary>
    Public Sub m_ViewConsole(Optional ByVal cntRows As Integer = 0)
        Try
            If cntRows = 0 Then cntRows = ds.Tables("Данные").Rows.Count
            Dim lstColNames As List(Of String) = (From col As DataColumn In ds.Tables("Данные").Columns Select col.ColumnName).ToList
            Dim lstWidthCols As New List(Of Integer)
            Dim colWidth = 0
            Dim colName = ""
            Console.WriteLine("------------TABLE Данные------------")
            If ds.Tables.Contains("Данные") Then
                For Each colName In lstColNames
                    ' Each width is the longest trimmed value in that Данные column. Grid column j
                    ' is padded with the width of table column j.
                    colWidth = (From row In ds.Tables("Данные").AsEnumerable Select Len(VB.Trim(row.Item(colName)))).Max
                    lstWidthCols.Add(colWidth)
                Next
                Dim dt As DataTable = ds.Tables("Данные")
                For i As Integer = 0 To cntRows - 1
                    Console.Write(i.ToString.PadLeft(5))
                    For j As Integer = 0 To dt.Columns.Count - 1
                        Console.Write(" | " & VB.Trim(dt.Rows(i)(j).ToString).PadLeft(lstWidthCols(j)))
                    Next
                    Console.WriteLine()
                Next
            End If
            Console.WriteLine("------------dtGrid Данные------------")
            If Not IsNothing(dtGrid) Then
                With dtGrid
                    For i As Integer = 0 To cntRows - 1
                        Console.Write(i.ToString.PadLeft(5))
                        For j As Integer = 0 To .Columns.Count - 1
                            Console.Write(" | " & VB.Trim(.Rows(i).Cells(j).Value.ToString).PadLeft(lstWidthCols(j)))
                        Next
                        Console.WriteLine()
                    Next
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The sender's Name selects the argument: 1 for a control named btn_Break_Les and 2 for any
    ''' other.
    ''' </summary>
    Private Sub btn_Break_Les_Click(sender As System.Object, e As System.EventArgs) Handles btn_Break_Pol.Click
        If sender.Name = "btn_Break_Les" Then
            m_Фильтры(1)
        Else
            m_Фильтры(2)
        End If
    End Sub
    ''' <summary>
    ''' dict_cmbIndCur holds, for each combo box name, the last accepted index. While isDirty is
    ''' True the change is undone by restoring that index; otherwise the new index is recorded. A
    ''' name missing from the dictionary restores index 0.
    ''' </summary>
    Private Sub cmbox_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbox_Вкладки_2.SelectedIndexChanged, cmbox_Вкладки_8.SelectedIndexChanged, cmbox_Вкладки_14.SelectedIndexChanged, cmbox_Лесничество.SelectedIndexChanged, cmbox_ПравоПользования.SelectedIndexChanged, cmbox_Вкладки_16.SelectedIndexChanged
        If sender.Items.Count > 0 And dict_cmbIndCur.Count > 0 Then
            Dim indCur As Integer = 0
            dict_cmbIndCur.TryGetValue(sender.Name, indCur)
            If isDirty Then
                sender.SelectedIndex = indCur
            Else
                dict_cmbIndCur(sender.Name) = sender.SelectedIndex
            End If
        End If
    End Sub


    ''' <summary>
    ''' Checks grid values against Данные for reports 15 and 16 and logs each breach to fileErrors.
    ''' isDirty ends True when at least one breach was found. Any exception stops the check and is
    ''' shown in a message box.
    ''' </summary>
    Public Sub checkData()
        Try
            ' Placeholders: {0} column header, {1} grid row code, {2} comparison wording, {3} word
            ' ending, {4} codes of the referenced rows.
            Dim strWarning As String = "Значение [{0}] в строке {1} должно быть {2} значения в строк{3} {4}"
            Dim strError As String = "В строке {0} '{1}' графа 'Годовой объем мероприятий, выполненный, ВСЕГО' больше графы 'Годовой объем мероприятий, выполненный в том числе лицами, использующими леса '."
            Dim complexValue As New Dictionary(Of String, String)
            If Not File.Exists(fileErrors) Then
                Dim fs As FileStream = File.Create(fileErrors)
                fs.Close()
            End If
            Dim nameCol As String = ""
            Dim nameColVal As String = ""
            Dim valueData As Decimal = Nothing
            Dim codeSub As String = ""
            Dim codeLes As String = ""
            Dim codeMer As String = ""
            Dim nameRow As String = ""
            Dim complexValueSum As Decimal = Nothing
            Dim adrValue As String
            Dim rowsMer As New List(Of String)
            Dim indCur As Integer = 0
            ' isDirty is reset before the report test, so for other reports it is cleared and no
            ' check runs.
            isDirty = False
            If Not {"15", "16"}.Contains(номерГЛР_безООПТ) Then
                Exit Sub
            End If
            If File.Exists(fileErrors) Then
                ' Closes Notepad windows whose title contains the error file's base name before
                ' the file is rewritten.
                Dim proc As Process() = Process.GetProcessesByName("notepad")
                For Each p As Process In proc
                    If p.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(fileErrors)) Then p.Kill()
                Next
            End If
            ' "-".PadLeft(30) gives 29 spaces and then a dash. This first write passes False,
            ' while the later warning writes pass True.
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            For cntRow As Integer = 0 To dtGrid.Rows.Count - 1
                codeSub = dtGrid.Rows(cntRow).Cells("КодСубъектаРФ").Value.ToString
                codeLes = dtGrid.Rows(cntRow).Cells("КодЛесничества").Value.ToString
                codeMer = dtGrid.Rows(cntRow).Cells("КодВидыМероприятий").Value.ToString
                nameRow = dtGrid.Rows(cntRow).Cells("КодСтроки").Value.ToString

                If номерГЛР_безООПТ = "15" Then
                    ' For report 15, the Меньше cell holds one КодВидыМероприятий code naming the
                    ' row whose values this row must not exceed.
                    complexValue = New Dictionary(Of String, String) From {{"Меньше", dtGrid.Rows(cntRow).Cells("Меньше").Value.ToString}}
                ElseIf номерГЛР_безООПТ = "16" Then
                    ' For report 16, the БольшеСуммы cell holds comma-separated codes; this row
                    ' must be at least the sum of those rows.
                    complexValue = New Dictionary(Of String, String) From {{"БольшеСуммы", dtGrid.Rows(cntRow).Cells("БольшеСуммы").Value.ToString}}
                Else

                End If

                For Each rowValue As KeyValuePair(Of String, String) In complexValue
                    If rowValue.Value <> "" Then
                        For i As Integer = indColStart To dtGrid.Columns.Count - 1
                            nameCol = dtGrid.Columns(i).Name.ToString
                            nameColVal = dtGrid.Columns(i).HeaderText.ToString
                            ' Each column from indColStart onward is checked. A DBNull or
                            ' non-numeric cell makes CType throw, which ends the whole check.
                            valueData = CType(dtGrid.Rows(cntRow).Cells(nameCol).Value, Decimal)

                            If номерГЛР_безООПТ = "15" Then
                                Dim rowsFind As DataRow() = ds.Tables("Данные").Select(String.Format("КодСубъектаРФ='{0}' AND КодЛесничества='{1}' AND КодВидыМероприятий='{2}'", codeSub, codeLes, rowValue.Value))
                                For Each rowData As DataRow In rowsFind
                                    ' A warning is written when the grid value is larger than the
                                    ' referenced row's value, for example 12 against 10. Equal
                                    ' values pass.
                                    If rowValue.Key = "Меньше" And (Convert.ToDouble(valueData) > CType(rowData(nameCol).ToString, Double)) Then
                                        ' The timestamp and the tab caption, taken from column 1
                                        ' of the current cmbox_Вкладки_2 item, are written only
                                        ' before the first warning.
                                        If Not isDirty Then
                                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                                            dict_cmbIndCur.TryGetValue(cmbox_Вкладки_2.Name, indCur)
                                            WriterTXT(fileErrors, cmbox_Вкладки_2.Items(indCur)(1).ToString.ToUpper, True)
                                        End If
                                        WriterTXT(fileErrors, String.Format(strWarning, nameColVal, nameRow, rowValue.Key.ToUpper & " или РАВНО", "е", rowData("КодСтроки").ToString), True)
                                        isDirty = True
                                    End If
                                Next
                            ElseIf номерГЛР_безООПТ = "16" Then
                                complexValueSum = Nothing
                                ' With "A1,B2", the sum adds column nameCol over every Данные row
                                ' that has this subject and forestry and either code A1 or B2.
                                Dim valueAdrTmp As List(Of String) = rowValue.Value.Split(",").ToList
                                Dim lstValRows As New List(Of String)
                                For Each adr As String In valueAdrTmp
                                    adrValue = adr
                                    complexValueSum += (From row As DataRow In ds.Tables("Данные").AsEnumerable
                                                        Let val = row.Field(Of String)("КодВидыМероприятий")
                                                        Let cdS = row.Field(Of String)("КодСубъектаРФ")
                                                        Let cdL = row.Field(Of String)("КодЛесничества")
                                                        Where val = adrValue And cdS = codeSub And cdL = codeLes
                                                        Select CDec(row.Item(nameCol))).Sum

                                    ' Each listed code drops its last character, so "A1,B2" is
                                    ' reported as A,B.
                                    lstValRows.Add(VB.Mid(adr, 1, VB.Len(adr) - 1))
                                Next
                                ' Values are compared at 4 decimals. Grid 5.00001 against sum
                                ' 5.00004 both round to 5.0000 and pass; grid 4 against sum 5
                                ' gives a warning.
                                If rowValue.Key = "БольшеСуммы" And (Math.Round(valueData, 4) < Math.Round(complexValueSum, 4)) Then
                                    If Not isDirty Then
                                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                                        dict_cmbIndCur.TryGetValue(cmbox_Вкладки_16.Name, indCur)
                                        WriterTXT(fileErrors, cmbox_Вкладки_16.Items(indCur)(1).ToString.ToUpper, True)
                                    End If
                                    WriterTXT(fileErrors, String.Format(strWarning, nameColVal, nameRow, "БОЛЬШЕ или равно суммарного", "ах", String.Join(",", lstValRows)), True)
                                    isDirty = True
                                End If
                            End If
                        Next
                    End If
                Next

            Next
            ' When no breach was found, the file is written again with an empty string and False,
            ' the same flag as the separator write.
            If Not isDirty Then
                WriterTXT(fileErrors, "", False)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")
        End Try
    End Sub
End Class
