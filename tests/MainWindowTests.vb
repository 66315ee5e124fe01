Imports System.Reflection
Imports _0_ГЛР_DORRERA_24

Public Class MainWindowTests
    ''' <summary>
    ''' Rebuilds the main form on the same database without Fresh, so whatever the program saved
    ''' must be reloaded at start.
    ''' </summary>
    Private Shared Function Restart() As frmMain
        CloseMain()
        Return StartMain()
    End Function

    <Fact>
    Public Sub ConfirmForestrySavesEntryAndSurvivesRestart()
        Dim main = Workstation("24", "2402")
        ' Confirming stores exactly one row in Вход for the chosen subject and forestry.
        Assert.Equal({"24|2402"}, Column("SELECT КодСубъектаРФ || '|' || КодЛесничества FROM Вход"))
        Assert.True(main.Panel_2_ВыборБДОИП24.Enabled)
        Assert.False(main.btn_Ввод_суб.Enabled)
        main = Restart()
        ' After the restart, the saved code 2402 is shown by its name.
        Assert.Equal("Енисейское лесничество", main.cmbox_Лесничество.Text)
        Assert.False(main.cmbox_СубъектРФ.Enabled)
        Assert.True(main.Panel_7_Перессылка.Enabled)
    End Sub

    <Fact>
    Public Sub ConfirmWholeSubjectOffersSubjectView()
        Dim main = Workstation("17", "*")
        ' The whole-subject choice is stored with the literal "*" as the forestry code.
        Assert.Equal({"17|*"}, Column("SELECT КодСубъектаРФ || '|' || КодЛесничества FROM Вход"))
        Assert.True(main.btn_Ввод_суб.Enabled)
        main = Restart()
        Assert.Equal("(Все)", main.cmbox_Лесничество.Text)
        Assert.True(main.btn_Ввод_суб.Enabled)
    End Sub

    ''' <summary>
    ''' One forestry row and one subject row, so the clearing tests can see both tables empty.
    ''' </summary>
    Private Shared Sub SeedData()
        Column("INSERT INTO Данные_13ГЛР (КодСубъектаРФ, КодЛесничества, КодЛесКультуры, ЛесНасажденияВсегоПО) VALUES ('24', '2401', '110', 5)")
        Column("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, ЛесНасажденияВсегоПО) VALUES ('24', '110', 0.005)")
    End Sub

    <Fact>
    Public Sub ChangeOrganisationAsksThenClearsEverything()
        Dim main = Workstation("24", "2401")
        SeedData()
        ' Answers the confirmation with No, so Вход and the data must both stay.
        Answers.Enqueue(DialogResult.No)
        main.btn_Изменить.PerformClick()
        Assert.Single(Column("SELECT * FROM Вход"))
        Assert.Single(Column("SELECT * FROM Данные_13ГЛР"))

        ' The queue is now empty, so the timer presses Yes.
        main.btn_Изменить.PerformClick()
        Assert.Contains("Программа готова к настройке организации.", Messages)
        Assert.Empty(Column("SELECT * FROM Вход"))
        Assert.Empty(Column("SELECT КодСубъектаРФ FROM Данные_13ГЛР UNION ALL SELECT КодСубъектаРФ FROM Данные_13ГЛР_суб"))
        Assert.True(main.cmbox_СубъектРФ.Enabled)
        Assert.False(main.Panel_2_ВыборБДОИП24.Enabled)
    End Sub

    <Fact>
    Public Sub ClearDatabaseKeepsOrganisation()
        Dim main = Workstation("24", "2401")
        SeedData()
        main.btn_ОчиститьВсе.PerformClick()
        Assert.Contains("Данные очищены", Messages)
        Assert.Empty(Column("SELECT КодСубъектаРФ FROM Данные_13ГЛР UNION ALL SELECT КодСубъектаРФ FROM Данные_13ГЛР_суб"))
        Assert.Single(Column("SELECT * FROM Вход"))
        ' The reference list of 30 form lines survives the clearing.
        Assert.Equal(30, Column("SELECT * FROM Сп_ЛесКультуры_13").Count)
    End Sub

    <Fact>
    Public Sub ChosenPeriodIsStoredAndShownAtNextStart()
        Dim main = Workstation("24", "2401")
        main.cmbox_ПериодОтчета.SelectedIndex = 2
        Dim period = main.cmbox_ПериодОтчета.Text
        ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the handler
        ' that stores the period is triggered through reflection.
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main.cmbox_ПериодОтчета, {EventArgs.Empty})
        Assert.Single(Column("SELECT * FROM ПериодОтчета"))
        main = Restart()
        Assert.Equal(period, main.cmbox_ПериодОтчета.Text)
    End Sub

    <Fact>
    Public Sub ExitCompactsDatabaseWithoutErrorBox()
        Dim main = Workstation("24", "2401")
        SeedData()
        main.btn_Выход.PerformClick()
        Application.DoEvents()
        Assert.Empty(Messages)
        ' Exiting compacts through a temporary copy, which must be gone afterwards.
        Assert.False(File.Exists(Path.Combine(Dir, "БД_13_ГЛР_1.5_Temp.mdb")))
        ' The database must still pass SQLite's integrity check and keep its rows.
        Assert.Equal({"ok"}, Column("PRAGMA integrity_check"))
        Assert.Single(Column("SELECT * FROM Данные_13ГЛР"))
    End Sub
End Class
