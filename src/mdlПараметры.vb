''' <summary>
''' Holds the settings shared across the program: lookup tables keyed by form number, the form
''' number and version that name the database file, templates and window caption, the protocol file
''' paths, and a shared OleDb connection and DataSet. The derived strings are built in field
''' initializers from ООПТ_МО_Или_Нет, номерГЛР_безООПТ and appVersion, which run once in
''' declaration order, so assigning those fields later does not rebuild the strings. MyException is
''' a plain Exception subclass. totalGrid is a read-only DataGridView that relabels its columns from
''' a header list picked by mode whenever its data source changes, and it re-spreads column widths
''' whenever its size changes.
''' </summary>
Module mdlПараметры

    ''' <summary>
    ''' These three are declared without instances, so they stay Nothing until assigned; each _Base,
    ''' _МО, _ООПТ and _ГЛ set below has the same String-to-String shape.
    ''' </summary>
    Public dict_CodesBD As Dictionary(Of String, String)
    Public dict_Version As Dictionary(Of String, String)
    Public dict_Заголовок As Dictionary(Of String, String)

    ''' <summary>
    ''' Keys are form numbers held as strings, and the same eleven keys appear in the code, version
    ''' and heading tables; for example, key "9" gives code "41" here and version "3.0" below.
    ''' </summary>
    Public dict_CodesBD_Base As New Dictionary(Of String, String) From {
           {"9", "41"}, {"15", "42"}, {"16", "43"}, {"4", "44"}, {"8", "47"}, {"14", "48"}, {"17", "68"}, {"1", "79"}, {"12", "80"}, {"13", "81"}, {"2", "86"}
    }

    Public dict_Version_Base As New Dictionary(Of String, String) From {
           {"9", "3.0"}, {"15", "3.0"}, {"16", "3.0"}, {"4", "2.0"}, {"8", "3.0"}, {"14", "3.0"}, {"17", "1.0"}, {"1", "1.2"}, {"12", "1.4"}, {"13", "1.5"}, {"2", "1.0"}
    }

    Public dict_Заголовок_Base As New Dictionary(Of String, String) From {
           {"9", "Сведения об объемах использования лесов"}, {"15", "Установленные и выполненные мероприятия по воспроизводству лесов и лесоразведению"}, {"16", "Установленные и выполненные мероприятия по охране и  защите лесов"}, {"8", "Сведения о расчётной лесосеке"}, {"14", "Сведения об объектах лесного семеноводства"}, {"4", "Характеристика лесничества"}, {"17", "Лесные дороги"}, {"2", "Распределение площади лесов и запасов древесины по преобладающим породам и группам возраста"}, {"1", "Характеристика лесов по целевому назначению: защитных лесов, их категорий, эксплуатационных лесов и резервных лесов"}, {"12", "Распределение земель, не покрытых лесной растительностью, и нелесных земель по способам лесовосстановления и лесоразведения"}, {"13", "Сведения о наличии и состоянии лесных культур"}
    }


    ''' <summary>
    ''' In the МО, ООПТ and ГЛ sets, the code and version tables use suffixed keys such as "9_МО",
    ''' but the heading tables use the bare number "9", so a lookup must add or drop the suffix to
    ''' match the table it reads.
    ''' </summary>
    Public dict_CodesBD_МО As New Dictionary(Of String, String) From {
                {"9_МО", "53"}, {"15_МО", "54"}, {"16_МО", "55"}, {"17_МО", "70"}
            }

    Public dict_Version_МО As New Dictionary(Of String, String) From {
            {"9_МО", "3.0"}, {"15_МО", "3.0"}, {"16_МО", "3.0"}, {"17_МО", "1.0"}
        }

    Public dict_Заголовок_МО As New Dictionary(Of String, String) From {
                          {"9", "Сведения об объемах использования лесов"}, {"15", "Установленные и выполненные мероприятия по воспроизводству лесов и лесоразведению"}, {"16", "Установленные и выполненные мероприятия по охране и  защите лесов"}, {"17", "Лесные дороги"}
                        }


    Public dict_CodesBD_ООПТ As New Dictionary(Of String, String) From {
            {"9_ООПТ", "49"}, {"15_ООПТ", "51"}, {"16_ООПТ", "52"}, {"17_ООПТ", "71"}
        }

    Public dict_Version_ООПТ As New Dictionary(Of String, String) From {
            {"9_ООПТ", "3.0"}, {"15_ООПТ", "3.0"}, {"16_ООПТ", "3.0"}, {"17_ООПТ", "1.0"}
        }

    Public dict_Заголовок_ООПТ As New Dictionary(Of String, String) From {
              {"9", "Сведения об объемах использования лесов"}, {"15", "Установленные и выполненные мероприятия по воспроизводству лесов и лесоразведению"}, {"16", "Установленные и выполненные мероприятия по охране и  защите лесов"}, {"17", "Лесные дороги"}
            }


    Public dict_CodesBD_ГЛ As New Dictionary(Of String, String) From {
                {"9_ГЛ", "75"}, {"15_ГЛ", "76"}, {"16_ГЛ", "77"}, {"17_ГЛ", "78"}
            }

    Public dict_Version_ГЛ As New Dictionary(Of String, String) From {
            {"9_ГЛ", "1.0"}, {"15_ГЛ", "1.0"}, {"16_ГЛ", "1.0"}, {"17_ГЛ", "1.0"}
        }

    Public dict_Заголовок_ГЛ As New Dictionary(Of String, String) From {
                  {"9", "Сведения об объемах использования лесов"}, {"15", "Установленные и выполненные мероприятия по воспроизводству лесов и лесоразведению"}, {"16", "Установленные и выполненные мероприятия по охране и  защите лесов"}, {"17", "Лесные дороги"}
                }

    Public appVersion As String = "1.5"
    Public accVersionCur As String = ""
    Public accCodeBase As String = ""
    Public СоздаемНовуюВерсию As Boolean = False

    ''' <summary>
    ''' Declared without a type, so it is an Object; an empty value selects the base variant.
    ''' </summary>
    Public ООПТ_МО_Или_Нет = ""
    Public номерГЛР_безООПТ As String = "13"
    ''' <summary>
    ''' With an empty ООПТ_МО_Или_Нет the separator is also empty, so номерГЛР becomes "13"; with
    ''' "МО" it would become "13_МО".
    ''' </summary>
    Public дефис_ООПТ As String = IIf(ООПТ_МО_Или_Нет = "", "", "_")
    Public номерГЛР As String = (номерГЛР_безООПТ & дефис_ООПТ) + ООПТ_МО_Или_Нет

    ''' <summary>
    ''' Traced with the current values, this gives the startup folder plus "\БД_13_ГЛР_1.5.mdb",
    ''' because the separator and suffix are empty and nothing sits between ГЛР and the version.
    ''' </summary>
    Public strBD As String = $"{Application.StartupPath}\БД_{номерГЛР_безООПТ}_ГЛР{дефис_ООПТ}{ООПТ_МО_Или_Нет}_{appVersion}.mdb"
    Public nameFolders() As String = {"АрхивыДляПересылки", "Загрузка", "Шаблоны", "Настройка"}

    Public fileProtocol As String = Application.StartupPath & "\ПротоколЗагрузки.txt"
    Public fileErrors As String = Application.StartupPath & "\ПротоколОшибок.txt"

    Public КодСубъекта As String = ""
    Public КодЛесничества As String = ""
    Public isSub As Boolean = False

    ''' <summary>
    ''' This connection string and strConnBD both carry a literal {0} where the data source path
    ''' goes.
    ''' </summary>
    Public conDBF As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='{0}';Extended Properties=dBASE IV;")
    Public strConnBD As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='{0}';Persist Security Info=False;"
    Public cn As New OleDb.OleDbConnection
    Public ds As New DataSet

    Public Shablon_GLR_sub As String = номерГЛР_безООПТ & "-ГЛР_шаблон_суб.xls"
    Public Shablon_GLR_lesn As String = номерГЛР_безООПТ & "-ГЛР_шаблон_лесн.xls"

    Public myWB = New Object()
    Public myWS = New Object()

    Public listTables As New List(Of String) From {"Вход", "ПериодОтчета"}


    Public appProject As String = номерГЛР & "_ГЛР_" & appVersion
    Public strПриказ As String = "Приложение " & номерГЛР_безООПТ & " к приказу Минприроды России от 24.12.2021 №1007"
    ''' <summary>
    ''' Each IIf adds its suffix only when номерГЛР contains that marker; with номерГЛР "13" the
    ''' result is "АРМ 13-ГЛР".
    ''' </summary>
    Public strНазваниеПр As String = ("АРМ " & номерГЛР_безООПТ & "-ГЛР" & IIf(номерГЛР.Contains("ООПТ"), " ООПТ", "") & IIf(номерГЛР.Contains("МО"), " МинОбороны", "") & IIf(номерГЛР.Contains("ГЛ"), " Городские леса", ""))
    Public strПояснениеКЗаголовку As String = "для формирования сведений по форме " & номерГЛР_безООПТ & "-ГЛР"
    Public appInfoTech As String = "© ФГБУ «Brinevik», 2025 (версия " & appVersion & ")" & vbCrLf &
        "Информационная поддержка (000) 000-00-00 доб. 1000, 1001" & vbCrLf


    Public Const m_КнСловаря = False

End Module


'Дополнительные классы Exception
Public Class MyException
    Inherits Exception
    ''' <summary>
    ''' The parameterless constructor raises without a message; the second constructor passes its
    ''' text on to Exception.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class


''' <summary>
''' Column headers come from a fixed list picked by mode; the first column is fixed at 180 pixels
''' and the rest share the remaining width equally.
''' </summary>
Public Class totalGrid
    Inherits DataGridView

    ''' <summary>
    ''' Pixel offsets used both to place the vertical scroll bar and to subtract the border from the
    ''' width left for columns.
    ''' </summary>
    Private CAPTIONHEIGHT As Integer = 2
    Private BORDERWIDTH As Integer = 2
    Private MODE_ As String = ""
    Property mode As String
        Get
            Return MODE_
        End Get
        Set(value As String)
            MODE_ = value
        End Set
    End Property

    Private nameHeaders_1 As New List(Of String) From {
        "Наименование лесничества", "Количество договоров из 6 DORRERA, в шт",
        "Площадь договоров из 6 DORRERA, в га", "Количество договоров по сервитуту, в шт",
        "Площадь договоров по сервитуту, в га"
    }

    Private nameHeaders_2 As New List(Of String) From {
        "Наименование лесничества", "Номер договора", "Дата договора",
        "Заготовка древесины от других видов(1), всего," & vbNewLine & "тыс м3",
        "Заготовка древесины от других видов(1), хвойное, " & vbNewLine & "тыс м3",
        "Заготовка древесины от других видов(1), твердолист.," & vbNewLine & "тыс м3",
        "Заготовка древесины от других видов(1), мягколист.," & vbNewLine & "тыс м3"
    }

    Private nameHeaders As List(Of String)

    ''' <summary>
    ''' A mode_val of "Итоги" picks the five-entry header list, and any other value picks the
    ''' seven-entry list. The handlers tie column widths to size changes and header text to data
    ''' source changes.
    ''' </summary>
    Public Sub New(mode_val As String)
        MyBase.New

        VerticalScrollBar.Visible = True
        AddHandler VerticalScrollBar.VisibleChanged, AddressOf ShowScrollBars

        AddHandler SizeChanged, Sub() Resizeing()
        AddHandler DataSourceChanged, Sub() ViewUpdate()
        RowHeadersVisible = False

        Me.ReadOnly = True
        EnableHeadersVisualStyles = False
        BorderStyle = BorderStyle.FixedSingle
        ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        SelectionMode = DataGridViewSelectionMode.FullRowSelect

        ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        With ColumnHeadersDefaultCellStyle
            .BackColor = Color.DimGray
            .ForeColor = Color.LightGray
            .Font = New Font("Arial", 9, FontStyle.Bold)
            .Alignment = DataGridViewContentAlignment.MiddleCenter
        End With

        With DefaultCellStyle
            .SelectionBackColor = Color.LightGray
            .SelectionForeColor = Color.DimGray
        End With

        CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        AllowUserToResizeRows = False
        AllowUserToAddRows = False

        MODE_ = mode_val
        nameHeaders = IIf(mode_val = "Итоги", nameHeaders_1, nameHeaders_2)
    End Sub

    ''' <summary>
    ''' Acts only when the bar has just been hidden: it is moved inside the right border and shown
    ''' again, so the bar stays visible even when all rows fit. For a 400x300 client area and a
    ''' 17-pixel bar, it lands at (381, 2) with size 17x296.
    ''' </summary>
    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        If VerticalScrollBar.Visible Then Exit Sub
        Dim scrollBarWidth = VerticalScrollBar.Width
        VerticalScrollBar.Location =
                New Point(Me.ClientRectangle.Width - scrollBarWidth - BORDERWIDTH, CAPTIONHEIGHT)
        VerticalScrollBar.Size = New Size(scrollBarWidth, Me.ClientRectangle.Height - CAPTIONHEIGHT - BORDERWIDTH)
        VerticalScrollBar.Show()
    End Sub

    Public Sub Resizeing()
        If Me.Columns.Count <= 0 Then Exit Sub
        Me.Columns(0).Width = 180
        ' Integer division drops the remainder; for example, a width of 900, a 17-pixel bar and 5
        ' columns give (900 - 2 - 180 - 17) \ 4 = 701 \ 4 = 175 pixels each, leaving 1 pixel
        ' unused.
        Dim tmp As Integer = (Me.Width - BORDERWIDTH - Me.Columns(0).Width - VerticalScrollBar.Width) \ (Me.Columns.Count - 1)
        Console.WriteLine("RESIZE     width: {0}   cntColumns: {1} ({2}:{3})", Me.Width.ToString(), Me.Columns.Count, Me.Width - BORDERWIDTH - Me.Columns(0).Width - VerticalScrollBar.Width, tmp)
        For i = 1 To Me.Columns.Count - 1
            Me.Columns(i).Width = tmp
        Next
    End Sub

    ''' <summary>
    ''' Headers are matched by position, so column i takes entry i of the list chosen in the
    ''' constructor, and the data source's column order must follow that list. Resizing runs
    ''' afterwards so the new columns get their widths.
    ''' </summary>
    Public Sub ViewUpdate()
        For col = 0 To Me.Columns.Count - 1
            Me.Columns(col).HeaderText = nameHeaders(col)
        Next
        Resizeing()
    End Sub
End Class
