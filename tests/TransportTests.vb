Imports System.Reflection
Imports _0_ГЛР_DORRERA_24

''' <summary>
''' Transport files (btn_Пересылка, btn_Импорт) and the three "Открыть папку" buttons.
''' </summary>
Public Class TransportTests
    ''' <summary>
    ''' Holds copies of made transport files between workstations, so a later workstation can import
    ''' what earlier ones produced.
    ''' </summary>
    Private Shared ReadOnly Saved As String = Path.Combine(Dir, "transport-saved")

    ''' <summary>A forestry workstation with the area on lines 10 and 13 (none when 0) makes its transport file, kept aside from the next Fresh.</summary>
    Private Shared Sub MakeFile(subject As String, forestry As String, area As Double)
        Dim main = Workstation(subject, forestry)
        If area <> 0 Then
            Column(Row(forestry, "100", area))
            Column(Row(forestry, "130", area))
        End If
        main.btn_Пересылка.PerformClick()
        ' Single throws unless exactly one .mdb is in the folder, so the test fails if the click
        ' made none or the folder already held another.
        Dim made = Directory.GetFiles(Path.Combine(Dir, "АрхивыДляПересылки"), "*.mdb").Single()
        Assert.Contains(Path.GetFileName(made), Messages.Last())
        ' File.Copy without overwrite throws if a file of that name is already kept, so every made
        ' file needs a distinct name.
        File.Copy(made, Path.Combine(Saved, Path.GetFileName(made)))
    End Sub

    ''' <summary>The workstation imports the kept files, put into its Загрузка.</summary>
    Private Shared Sub ImportKept(main As frmMain)
        ' Every kept file is copied, so the import sees all files made since the last ClearSaved.
        For Each kept In Directory.GetFiles(Saved)
            File.Copy(kept, Path.Combine(Dir, "Загрузка", Path.GetFileName(kept)))
        Next
        main.btn_Импорт.PerformClick()
    End Sub

    Private Shared Sub ClearSaved()
        ' Saved outlives each test, so it is emptied recursively and recreated before MakeFile
        ' copies into it.
        If Directory.Exists(Saved) Then Directory.Delete(Saved, True)
        Directory.CreateDirectory(Saved)
    End Sub

    <Fact>
    Public Sub TwoForestryFilesMergeIntoTheSubject()
        ClearSaved()
        MakeFile("24", "2401", 1250.5)
        MakeFile("24", "2402", 1000.25)
        Dim subject = Workstation("24", "*")
        Column(Row("2401", "100", 999)) ' forestry A's rows from an earlier import
        ImportKept(subject)
        ' Ordered by forestry then culture, the rows are 2401/100, 2401/130, 2402/100 and
        ' 2402/130, and the earlier 999 row no longer appears.
        Assert.Equal({"1250.5", "1250.5", "1000.25", "1000.25"}, Column("SELECT ЛесНасажденияВсегоПО FROM Данные_13ГЛР ORDER BY КодЛесничества, КодЛесКультуры"))
        ' 2.251 matches 1250.5 + 1000.25 = 2250.75, divided by 1000 and rounded to three places.
        Assert.Equal({"2.251"}, Column("SELECT ЛесНасажденияВсегоПО FROM Данные_13ГЛР_суб WHERE КодСубъектаРФ = '24' AND КодЛесКультуры = '130'"))
        ' A string with n occurrences splits into n + 1 parts, so 2 means both files reported 2 of
        ' 2 records imported.
        Assert.Equal(2, Protocol().Split({"ИМПОРТИРОВАНО:  2 записей из 2"}, StringSplitOptions.None).Length - 1)
        Assert.Equal({Dir & "/ПротоколЗагрузки.txt"}, Opened(1))
    End Sub

    <Fact>
    Public Sub ControlErrorsMakeNoFileAndOpenTheProtocol()
        Dim main = Workstation("24", "2401")
        Column(Row("2401", "130", 5)) ' line 13 above its total, line 10
        main.btn_Пересылка.PerformClick()
        Assert.StartsWith("Исправьте ошибки", Messages.Last())
        Assert.Empty(Directory.GetFiles(Path.Combine(Dir, "АрхивыДляПересылки")))
        Assert.Equal({Dir & "/ПротоколКонтроля.txt"}, Opened(1))
    End Sub

    <Fact>
    Public Sub ImportRefusesAnotherSubjectAFileWithoutDataAndAnEmptyFolder()
        ClearSaved()
        MakeFile("17", "1701", 300)
        ' An area of 0 adds no rows, so this file carries no data for the organisation.
        MakeFile("24", "2403", 0)
        ImportKept(Workstation("24", "*"))
        Assert.Contains("Загружаемый файл принадлежит другому субъекту.", Protocol())
        Assert.Contains("Загружаемый файл не содержит информации по выбранной организации.", Protocol())
        Assert.Empty(Column("SELECT * FROM Данные_13ГЛР"))

        ' Nothing is copied into Загрузка this time, so the import reports the empty folder.
        Workstation("24", "*").btn_Импорт.PerformClick()
        Assert.Contains("В папке Загрузка нет БД для импорта.", Messages)
    End Sub

    <Fact>
    Public Sub OpenFolderButtonsOpenTheirFoldersOrSayOneIsMissing()
        Dim main = Workstation("24", "2401")
        main.Button3.PerformClick()
        Assert.Equal({Dir & "/АрхивыДляПересылки"}, Opened(1))
        main.Button2.PerformClick()
        Assert.Equal({Dir & "/АрхивыДляПересылки", Dir & "/Загрузка"}, Opened(2))
        main.Button1.PerformClick()
        ' Messages.Single also shows that the two earlier clicks produced no message.
        Assert.Equal("Не существует папки " & Dir & "\Выходные_документы. Это не правильно!", Messages.Single())
    End Sub
End Class
