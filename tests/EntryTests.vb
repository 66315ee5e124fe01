Imports System.Reflection
Imports _0_ГЛР_DORRERA_24

''' <summary>
''' Forestry data entry (frmContracts), the subject view (frmContractsS) and the control check, from the
''' main window's buttons.
''' </summary>
Public Class EntryTests
    ''' <summary>A fresh database with the given rows, and the main form with subject and forestry confirmed.</summary>
    Private Shared Function Start(subject As String, forestry As String, ParamArray seed() As String) As frmMain
        Dim main = Workstation(subject, forestry)
        For Each statement In seed
            Column(statement)
        Next
        Return main
    End Function

    Private Shared Function Find(Of T As Form)() As T
        Application.DoEvents()
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function

    Private Shared Function Cell(grid As DataGridView, culture As String, column As String) As DataGridViewCell
        Return grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("КодЛесКультуры").Value.ToString() = culture).Cells(column)
    End Function

    ''' <summary>Types a value into a cell as the user does: the cell becomes current, is edited, and the edit ends.</summary>
    Private Shared Sub TypeIn(grid As DataGridView, culture As String, column As String, text As String)
        grid.CurrentCell = Cell(grid, culture, column)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    Private Const Total As String = "ЛесНасажденияВсегоПО"

    <Fact>
    Public Sub ForestryEntryShowsTheFormLinesComputesLine160AndSavesOnClose()
        Dim main = Start("24", "2401", Row("2401", "100", 50), Row("2401", "110", 10), Row("2401", "160", 40))
        main.btn_Ввод.PerformClick()
        Dim f = Find(Of frmContracts)()
        Assert.EndsWith("Редактирование данных", f.Text)
        Assert.Equal(30, f.dtGrid.Rows.Count)
        Assert.Equal("Лесные культуры - всего", Cell(f.dtGrid, "100", "Наименование").Value)

        TypeIn(f.dtGrid, "130", Total, "15")
        Assert.Equal(25.0, Cell(f.dtGrid, "160", Total).Value)
        f.btn_Close.PerformClick()
        Application.DoEvents()
        Assert.False(f.Visible)
        Assert.True(main.Visible)
        Assert.Equal({"130:15", "160:25"}, Column("SELECT КодЛесКультуры || ':' || CAST(ЛесНасажденияВсегоПО AS INTEGER) FROM Данные_13ГЛР WHERE КодЛесКультуры IN ('130','160') ORDER BY 1"))

        main.btn_Ввод.PerformClick()
        f = Find(Of frmContracts)()
        Assert.Equal(15.0, Cell(f.dtGrid, "130", Total).Value)
        Assert.Equal(25.0, Cell(f.dtGrid, "160", Total).Value)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub AllForestriesOpenForViewingAndSwitchingTheForestrySaves()
        Dim main = Start("24", "*", Row("2401", "100", 7), Row("2401", "110", 7), Row("2402", "100", 9), Row("2402", "120", 9))
        main.btn_Ввод.PerformClick()
        Dim f = Find(Of frmContracts)()
        Assert.EndsWith("Просмотр данных", f.Text)
        Assert.True(f.dtGrid.Columns.Cast(Of DataGridViewColumn)().All(Function(c) c.ReadOnly))
        Assert.Equal(7.0, Cell(f.dtGrid, "100", Total).Value)

        ' The switch saves the loaded rows back over what the table holds.
        Column("DELETE FROM Данные_13ГЛР")
        f.cmbox_Лесничество.SelectedValue = "2402"
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.cmbox_Лесничество, {EventArgs.Empty})
        Assert.Equal("Енисейское лесничество", f.lbl_Lesn.Text)
        Assert.Equal(30, f.dtGrid.Rows.Count)
        Assert.Equal(9.0, Cell(f.dtGrid, "100", Total).Value)
        Assert.Equal({"2401", "2402"}, Column("SELECT DISTINCT КодЛесничества FROM Данные_13ГЛР ORDER BY 1"))
        f.btn_Close.PerformClick()
        Assert.Empty(Messages)
    End Sub

    ''' <summary>The grid's own checks as a value is typed: line 160 takes the rest of line 10, and a part that
    ''' breaks its total is set back to 0 with a message.</summary>
    <Fact>
    Public Sub GridChecksResetAPartThatBreaksItsTotal()
        Dim main = Start("24", "2401", Row("2401", "100", 50), Row("2401", "110", 10), Row("2401", "160", 40))
        main.btn_Ввод.PerformClick()
        Dim f = Find(Of frmContracts)()

        TypeIn(f.dtGrid, "130", Total, "45")
        Assert.Equal("Площадь лиственницы должна быть меньше или равна площади иных древесных пород!!!", Messages.Last())
        Assert.Equal(0.0, Cell(f.dtGrid, "130", Total).Value)
        Assert.Equal(40.0, Cell(f.dtGrid, "160", Total).Value)

        TypeIn(f.dtGrid, "230", Total, "5")
        Assert.Equal("строка 20 (0) должна быть больше или равна сумме строк 21-24 (5)", Messages.Last())
        Assert.Equal(0.0, Cell(f.dtGrid, "230", Total).Value)

        TypeIn(f.dtGrid, "130", "НесомкнувшиесяНеуд", "3")
        Assert.StartsWith("Значение графы 'в т.ч. перестойные, га' (3)", Messages.Last())
        Assert.Equal(0.0, Cell(f.dtGrid, "130", "НесомкнувшиесяНеуд").Value)
        Assert.Equal(3, Messages.Count)
    End Sub

    ''' <summary>checkData_13 on closing: data that break a rule are written to ПротоколОшибок.txt; No keeps the
    ''' form open and opens the protocol, Yes closes without saving.</summary>
    <Fact>
    Public Sub CloseTimeCheckWritesTheProtocolAndClosesWithoutSavingOnYes()
        ' Line 10 (50) is not the sum of 11..16 (10); line 10 has 20 'ЛесНасаждения' but nothing 'проведено'.
        Dim main = Start("24", "2401", Row("2401", "100", 50, 0, 0, 0, 0, 0, 0, 0, 0, 0, 20), Row("2401", "110", 10))
        main.btn_Ввод.PerformClick()
        Dim f = Find(Of frmContracts)()
        TypeIn(f.dtGrid, "130", "ЛесНасаждения", "4")

        Answers.Enqueue(DialogResult.No)
        f.btn_Close.PerformClick()
        Assert.True(f.Visible)
        Assert.StartsWith("На странице в данных есть ошибки!", Messages.Last())
        Dim text = Protocol("ПротоколОшибок.txt")
        Assert.Contains("АЧИНСКОЕ ЛЕСНИЧЕСТВО", text)
        Assert.Contains("строка 10 (50 га) должна быть РАВНА сумме строк 11+12+13+14+15+16 (10 га)", text)
        Assert.Contains("В строке 10 (0 га) графа 'проведено лесовосст. меропр, га' должна быть БОЛЬШЕ или РАВНА", text)
        Assert.EndsWith("ПротоколОшибок.txt", Opened(1).Last())

        Answers.Enqueue(DialogResult.Yes)
        f.btn_Close.PerformClick()
        Application.DoEvents()
        Assert.False(f.Visible)
        Assert.Empty(Column("SELECT * FROM Данные_13ГЛР WHERE КодЛесКультуры = '130'"))
    End Sub

    ''' <summary>The subject view shows the confirmed subject's rows in thousand ha and saves them on a clean close;
    ''' its close-time check names the confirmed subject.</summary>
    <Fact>
    Public Sub SubjectViewShowsAndSavesTheSubjectsRowsAndChecksOnClose()
        Dim main = Start("24", "*", SubjectRow("24", "100", 1.5), SubjectRow("24", "110", 1.25), SubjectRow("24", "120", 0.25),
                         Row("2401", "100"), Row("2402", "100"), Row("2403", "100"))
        Assert.True(main.btn_Ввод_суб.Enabled)
        main.btn_Ввод_суб.PerformClick()
        Dim s = Find(Of frmContractsS)()
        Assert.Equal("Красноярский край", s.lbl_Lesn.Text)
        Assert.Equal(30, s.dtGrid.Rows.Count)
        Assert.True(s.dtGrid.Rows.Cast(Of DataGridViewRow)().All(Function(r) r.Cells("КодСубъектаРФ").Value.ToString() = "24"))
        Assert.Equal("1,250", Cell(s.dtGrid, "110", Total).FormattedValue)
        s.btn_Close.PerformClick()
        Application.DoEvents()
        Assert.False(s.Visible)
        Assert.Equal({"100:1.5", "110:1.25", "120:0.25"}, Column("SELECT КодЛесКультуры || ':' || ЛесНасажденияВсегоПО FROM Данные_13ГЛР_суб ORDER BY 1"))
        Assert.Empty(Messages)

        main = Start("17", "*")
        main.btn_Ввод_суб.PerformClick()
        s = Find(Of frmContractsS)()
        Assert.True(s.dtGrid.Rows.Cast(Of DataGridViewRow)().All(Function(r) r.Cells("КодСубъектаРФ").Value.ToString() = "17"))
        Answers.Enqueue(DialogResult.No)
        s.btn_Close.PerformClick()
        Assert.True(s.Visible)
        Dim text = Protocol("ПротоколОшибок.txt")
        Assert.Contains("РЕСПУБЛИКА ТЫВА", text)
        Assert.Contains("Не загружены данные PPP_lesfond.", text)
        Assert.Contains("Загружено 0 из 2 лесничеств.", text)
        Assert.EndsWith("ПротоколОшибок.txt", Opened(1).Last())

        ' Line 13 is part of line 10's sum, and the message names it.
        main = Start("24", "*", SubjectRow("24", "100", 2), SubjectRow("24", "130", 1))
        main.btn_Ввод_суб.PerformClick()
        Answers.Enqueue(DialogResult.No)
        Find(Of frmContractsS)().btn_Close.PerformClick()
        Assert.Contains("строка 10 (2 тыс.га) должна быть РАВНА сумме строк 11+12+13+14+15+16 (1 тыс.га)", Protocol("ПротоколОшибок.txt"))
    End Sub

    ''' <summary>The control check: no errors gives the message; errors go to ПротоколКонтроля.txt, which is opened.
    ''' For "(Все)" it counts the forestries without data and misses PPP_lesfond; the subject rows get 0.3 thousand
    ''' ha of tolerance, the forestry rows none.</summary>
    <Fact>
    Public Sub ControlCheckReportsErrorsInItsProtocolOrSaysThereAreNone()
        Dim main = Start("24", "2401", Row("2401", "100", 5), Row("2401", "110", 5), SubjectRow("24", "100", 1.0), SubjectRow("24", "110", 1.25))
        main.btn_Контроль.PerformClick()
        Assert.Equal({"Ошибок нет или разница не больше допустимого расхождения."}, Messages)
        Assert.False(File.Exists(Path.Combine(Dir, "ПротоколКонтроля.txt")))

        main = Start("24", "2401", Row("2401", "100", 5), Row("2401", "110", 6), SubjectRow("24", "100", 1.0), SubjectRow("24", "110", 1.4))
        main.btn_Контроль.PerformClick()
        Dim text = Protocol("ПротоколКонтроля.txt")
        Assert.Contains("КРАСНОЯРСКИЙ КРАЙ", text)
        Assert.Contains("строка 10 (1 тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 11+12+13+14+15+16 (1,4 тыс.га)", text)
        Assert.Contains("АЧИНСКОЕ ЛЕСНИЧЕСТВО", text)
        Assert.Contains("строка 10 (5 га) должна быть РАВНА сумме строк 11+12+13+14+15+16 (6 га)", text)
        Assert.EndsWith("ПротоколКонтроля.txt", Opened(1).Last())

        main = Start("24", "*", Row("2401", "100", 5), Row("2401", "110", 5))
        main.btn_Контроль.PerformClick()
        text = Protocol("ПротоколКонтроля.txt")
        Assert.Contains("Загружено 1 из 3 лесничеств.", text)
        Assert.Contains("Не загружены данные PPP_lesfond.", text)
        Assert.Empty(Messages)
    End Sub
End Class
