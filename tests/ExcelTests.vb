Imports System.Globalization
Imports System.Xml.Linq
Imports _0_ГЛР_DORRERA_24

''' <summary>
''' Export to Excel (btn_Экспорт) and the PPP_lesfond import (btn_ИмпортPPP), through the main form.
''' Workbooks are SpreadsheetML: the saved reports are read as XML, the import's input is written here.
''' </summary>
Public Class ExcelTests
    ''' <summary>
    ''' SpreadsheetML namespace. Workbook writes every element and attribute with it, and Read looks
    ''' them up with it, so a name without it would match nothing.
    ''' </summary>
    Private Shared ReadOnly ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

    ' Lines 10 and 11 (12) of two forestries, consistent enough for the control check to pass.
    Private Const ДанныеЛесничеств As String =
        "INSERT INTO Данные_13ГЛР (КодСубъектаРФ, КодЛесничества, КодЛесКультуры, ЛесНасажденияВсегоПО, НесомкнувшиесяВсегоПО) VALUES " &
        "('{0}', '{1}', '100', 120.5, 30), ('{0}', '{1}', '110', 100.5, 20), ('{0}', '{2}', '100', 50, 5), ('{0}', '{2}', '120', 50, 5)"

    <Fact>
    Public Sub ExportForForestryWritesItsTwoReports()
        ' Gives a fresh database with subject 24 and forestry 2401 confirmed. The Messages checked
        ' below are only the ones shown after this point.
        Dim main = Workstation("24", "2401")
        Column(String.Format(ДанныеЛесничеств, "24", "2401", "2402"))
        main.btn_Экспорт.PerformClick()

        ' The output folder is named by today's year, month and day, joined by underscores with no
        ' zero padding.
        Dim folder = Path.Combine(Dir, "Выходные_документы", Now.Year & "_" & Now.Month & "_" & Now.Day)
        Dim period = main.cmbox_ПериодОтчета.Text
        ' The ordinal sort puts the names starting with the digits "13-" before the Cyrillic
        ' "ФГИС_", which matches the order of the expected array.
        Assert.Equal({"13-ГЛР_Ачинское лесничество_" & period & ".xls", "ФГИС_13-ГЛР_Ачинское лесничество_" & period & ".xlsx"},
                     Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))

        Dim лесн = Read(Path.Combine(folder, "13-ГЛР_Ачинское лесничество_" & period & ".xls"))
        Assert.Equal({"Красноярский край", "Ачинское лесничество", period}, {лесн("D10"), лесн("D12"), лесн("E8")})
        Assert.Equal({"10", "Лесные культуры - всего", "120.5", "30", "0"}, {лесн("A19"), лесн("B19"), лесн("C19"), лесн("D19"), лесн("E19")})
        Assert.Equal({"53", "на прогалинах и пустырях"}, {лесн("A48"), лесн("B48")})
        ' "x" marks the crossed-out cells of the .xls form. The zeros beside them are written
        ' values, not blanks.
        Assert.Equal({"x", "0", "x", "x", "0"}, {лесн("C31"), лесн("D31"), лесн("M35"), лесн("K48"), лесн("L48")})

        ' Zeros are left out of the ФГИС form; line 33 (row 38) gets no crosses there.
        Dim фгис = Read(Path.Combine(folder, "ФГИС_13-ГЛР_Ачинское лесничество_" & period & ".xlsx"))
        ' The ФГИС form repeats the forestry name in A22, above its data rows, which start at row
        ' 23.
        Assert.Equal({"Красноярский край", "Ачинское лесничество", "Ачинское лесничество", period}, {фгис("F12"), фгис("F14"), фгис("A22"), фгис("E9")})
        Assert.Equal({"Лесные культуры - всего", "120.5", "100.5", "", ""}, {фгис("A23"), фгис("B23"), фгис("B24"), фгис("D23"), фгис("B25")})
        Assert.Equal({"x", "", "", "x", ""}, {фгис("B35"), фгис("C35"), фгис("B38"), фгис("J52"), фгис("K52")})
        ' The Harness timer records this text when it presses OK on the box.
        Assert.Contains(Messages, Function(m) m.StartsWith("Файлы сохранены в папку"))

        ' Button1 hands the output folder to the logging xdg-open. Opened(1) polls the log for up
        ' to 100 × 50 ms.
        main.Button1.PerformClick()
        Assert.Equal(Dir & "/Выходные_документы", Opened(1).Single())
    End Sub

    <Fact>
    Public Sub ExportForAllForestriesWritesFourReports()
        ' "*" selects "(Все)", so the whole subject is exported rather than one forestry.
        Dim main = Workstation("17", "*")
        Column(String.Format(ДанныеЛесничеств, "17", "1701", "1702"))
        Column("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, ЛесНасажденияВсегоПО) VALUES ('17', '100', 0.17), ('17', '110', 0.1), ('17', '120', 0.05)")
        main.btn_Экспорт.PerformClick()

        Dim folder = Path.Combine(Dir, "Выходные_документы", Now.Year & "_" & Now.Month & "_" & Now.Day)
        Dim period = main.cmbox_ПериодОтчета.Text
        ' Six files: the subject report, the subject report by forestry ("_лесн_"), and one .xls
        ' plus one ФГИС .xlsx per forestry, listed in ordinal order.
        Assert.Equal({"13-ГЛР__Республика Тыва_" & period & ".xls", "13-ГЛР__Республика Тыва_лесн_" & period & ".xls",
                      "13-ГЛР_Кызылское лесничество_" & period & ".xls", "13-ГЛР_Тоджинское лесничество_" & period & ".xls",
                      "ФГИС_13-ГЛР_Кызылское лесничество_" & period & ".xlsx", "ФГИС_13-ГЛР_Тоджинское лесничество_" & period & ".xlsx"},
                     Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))

        Dim суб = Read(Path.Combine(folder, "13-ГЛР__Республика Тыва_" & period & ".xls"))
        Assert.Equal({"Республика Тыва", period}, {суб("D10"), суб("E8")})
        Assert.Equal({"10", "Лесные культуры - всего", "0.17", "0.05", "x", "0"}, {суб("A19"), суб("B19"), суб("C19"), суб("C21"), суб("C31"), суб("L48")})

        ' One block per forestry: its name, then its 30 lines; the rows below move down.
        Dim сл = Read(Path.Combine(folder, "13-ГЛР__Республика Тыва_лесн_" & period & ".xls"))
        Assert.Equal({"Кызылское лесничество", "10", "120.5", "x"}, {сл("B19"), сл("A20"), сл("C20"), сл("C32")})
        Assert.Equal({"Тоджинское лесничество", "12", "50", "x", "0"}, {сл("B50"), сл("A53"), сл("C53"), сл("K80"), сл("L80")})
        ' The signature block that follows the table is pushed down to row 83.
        Assert.StartsWith("Должностное лицо", сл("A83"))

        Dim тодж = Read(Path.Combine(folder, "ФГИС_13-ГЛР_Тоджинское лесничество_" & period & ".xlsx"))
        Assert.Equal({"Республика Тыва", "Тоджинское лесничество", "50", "50"}, {тодж("F12"), тодж("F14"), тодж("B23"), тодж("B25")})
        Assert.Equal("120.5", Read(Path.Combine(folder, "13-ГЛР_Кызылское лесничество_" & period & ".xls"))("C19"))
    End Sub

    <Fact>
    Public Sub PppImportForForestryReplacesItsLines()
        Dim main = Workstation("24", "2401")
        Column("INSERT INTO Данные_13ГЛР (КодСубъектаРФ, КодЛесничества, КодЛесКультуры, ЛесНасажденияВсегоПО) VALUES " &
               "('24', '2401', '120', 9), ('24', '2401', '130', 7), ('24', '2402', '100', 5), ('17', '2401', '120', 6)")
        ' Line 130 is entered by hand and kept.
        Workbook("ppp.xls", "форма 13 ГЛР", {"Красноярский край", "Ачинское лесничество", "100", "12,5", "", "3"},
                 {"Красноярский край", "Ачинское лесничество", "110", "12.5"}, {"Красноярский край", "Ачинское лесничество", "130", "99"})
        ' The import reads every workbook in Загрузка. Here that is only ppp.xls, written just
        ' above.
        main.btn_ИмпортPPP.PerformClick()

        Assert.Equal({"2401 100 12.5 3.0", "2401 110 12.5 0.0", "2401 130 7.0 0.0", "2402 100 5.0 0.0"},
                     Column("SELECT КодЛесничества || ' ' || КодЛесКультуры || ' ' || ЛесНасажденияВсегоПО || ' ' || ЛесНасажденияПГ FROM Данные_13ГЛР WHERE КодСубъектаРФ = '24' ORDER BY 1"))
        ' Another subject's forestry with the same code keeps its rows.
        Assert.Equal({"6"}, Column("SELECT ЛесНасажденияВсегоПО FROM Данные_13ГЛР WHERE КодСубъектаРФ = '17'"))
        ' The staging table is left empty once the rows are moved.
        Assert.Empty(Column("SELECT * FROM Данные_13ГЛР_ppp_lesfond"))
        Assert.Contains("ИМПОРТИРОВАНО:  2 записей", Protocol())
        Assert.Equal(Dir & "/ПротоколЗагрузки.txt", Opened(1).Single())
    End Sub

    <Fact>
    Public Sub PppImportForSubjectLoadsSubjectTable()
        Dim main = Workstation("17", "*")
        Column("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, ЛесНасажденияВсегоПО) VALUES ('17', '110', 9), ('17', '230', 7), ('24', '110', 4)")
        ' The forestry column is not read. Line 160 is not taken from the file: the subject
        ' recalculation makes it 100 − (110 + 120 + 140 + 150), line 130 being empty.
        Workbook("sub.xls", "форма 13 ГЛР", {"Республика Тыва", "", "100", "0.5"}, {"Республика Тыва", "", "110", "0.3"},
                 {"Республика Тыва", "", "120", "0.1"}, {"Республика Тыва", "", "160", "0.3"})
        main.btn_ИмпортPPP.PerformClick()

        Assert.Equal({"100 0.5", "110 0.3", "120 0.1", "160 0.1", "230 7.0"},
                     Column("SELECT КодЛесКультуры || ' ' || ЛесНасажденияВсегоПО FROM Данные_13ГЛР_суб WHERE КодСубъектаРФ = '17' ORDER BY 1"))
        ' Another subject's rows stay.
        Assert.Equal({"110 4.0"}, Column("SELECT КодЛесКультуры || ' ' || ЛесНасажденияВсегоПО FROM Данные_13ГЛР_суб WHERE КодСубъектаРФ = '24'"))
        ' After the subject import, the load protocol is handed to the opener.
        Assert.Equal(Dir & "/ПротоколЗагрузки.txt", Opened(1).Single())
    End Sub

    <Fact>
    Public Sub PppImportRejectsWrongSheetValueAndLine()
        Dim main = Workstation("24", "2401")
        ' The file's only sheet is named Лист1, not "форма 13 ГЛР".
        Workbook("sheet.xls", "Лист1", {"Красноярский край", "Ачинское лесничество", "100", "1"})
        ' Row 13's sixth cell is графа 3. "много" cannot be parsed, so Workbook writes it as a
        ' String.
        Workbook("value.xls", "форма 13 ГЛР", {"Красноярский край", "Ачинское лесничество", "100", "1"}, {"Красноярский край", "Ачинское лесничество", "110", "1", "", "много"})
        Workbook("line.xls", "форма 13 ГЛР", {"Красноярский край", "Ачинское лесничество", "999", "1"})
        main.btn_ИмпортPPP.PerformClick()

        Assert.Contains("В файле нет нужного листа для импорта.", Protocol())
        Assert.Contains("Строка 13, графа 3: «много» не число.", Protocol())
        Assert.Contains("Строка 12: строки «999» нет в справочнике формы.", Protocol())
        ' Nothing reaches either table, even from the valid first row of value.xls, so a file with
        ' any error loads none of its rows.
        Assert.Empty(Column("SELECT КодЛесКультуры FROM Данные_13ГЛР UNION ALL SELECT КодЛесКультуры FROM Данные_13ГЛР_ppp_lesfond"))
        Assert.Contains(Messages, Function(m) m.StartsWith("Не загружены файлы"))
    End Sub

    ''' <summary>A workbook in Загрузка whose first sheet holds the rows from row 12 on.</summary>
    Private Shared Sub Workbook(name As String, sheet As String, ParamArray rows As String()())
        ' Array i becomes row 12 + i through ss:Index. An empty value still writes a Cell with no
        ' Data, which keeps the later cells in their columns. Only values that parse with the
        ' invariant culture are typed Number.
        Dim table As New XElement(ss + "Table",
            rows.Select(Function(cells, i) New XElement(ss + "Row", New XAttribute(ss + "Index", 12 + i),
                cells.Select(Function(v) New XElement(ss + "Cell", If(v = "", Nothing,
                    New XElement(ss + "Data", New XAttribute(ss + "Type", If(Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing), "Number", "String")), v)))))))
        ' Fresh deletes Загрузка, so it has to be created again before each workbook is written.
        Directory.CreateDirectory(Path.Combine(Dir, "Загрузка"))
        Dim book As New XDocument(New XElement(ss + "Workbook", New XElement(ss + "Worksheet", New XAttribute(ss + "Name", sheet), table)))
        book.Save(Path.Combine(Dir, "Загрузка", name))
    End Sub

    ''' <summary>The first sheet of a saved workbook: the text of a cell by its A1 address, "" when empty.</summary>
    Private Shared Function Read(file As String) As Func(Of String, String)
        Dim cells As New Dictionary(Of String, String)
        Dim r = 0
        ' Only the first Worksheet is read.
        For Each line In XDocument.Load(file).Descendants(ss + "Worksheet").First().Descendants(ss + "Row")
            ' A row's number is its ss:Index when present, otherwise one more than the previous
            ' row. Index 19 followed by an unindexed row gives rows 19 and 20.
            r = If(CType(line.Attribute(ss + "Index"), Integer?), r + 1)
            Dim c = 0
            For Each cell In line.Elements(ss + "Cell")
                c = If(CType(cell.Attribute(ss + "Index"), Integer?), c + 1)
                ' The address is the letter ChrW(64 + c) and the row number, so column 13 in row
                ' 35 gives "M35".
                If cell.Element(ss + "Data") IsNot Nothing Then cells(ChrW(64 + c) & r) = cell.Element(ss + "Data").Value
                ' A merged cell covers MergeAcross more columns. A cell at B (2) with MergeAcross
                ' 2 makes the next unindexed cell column 5, E.
                c += If(CType(cell.Attribute(ss + "MergeAcross"), Integer?), 0)
            Next
        Next
        ' Addresses never written, and cells without Data, both read as "".
        Return Function(a1) If(cells.ContainsKey(a1), cells(a1), "")
    End Function
End Class
