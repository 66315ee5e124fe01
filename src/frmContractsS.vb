' Shows, edits and checks the subject-level data of one report kind in the grid dtGrid; the kind
' is chosen by номерГЛР_безООПТ ("1", "12" or "13"). On load, m_ДаннВТаблицуSub fills the table
' "Данные" of the shared DataSet ds from an OleDb query and binds it through bsGrid.
' m_ВидФормыВводаSub then sizes the layout panel, and m_ОформлениеТаблицыSub greys out and locks
' every cell that is not entered by hand. While the user edits, dtGrid_CellValueChanged keeps the
' total columns of the edited row equal to the sums of their parts. On closing, the matching
' checkData_* routine compares line and column sums within a 0.3 tolerance, writes failures to the
' protocol file fileErrors and sets isDirty, which decides whether the form saves through
' m_ОбновитьДанныеSub or stays open; indColStart, set during loading, is the first value column
' that the format loop and every check start from.
Imports System.Data.OleDb
Imports System.IO
Imports System.Linq
Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' Form holding one grid of report data; frmMain is hidden while it is open and is shown again by
''' the Catch in Load or by FormClosed.
''' </summary>
Public Class frmContractsS

#Region "ОБЩИЕ настройки формы"
#Region " --> 1.ОБЩИЕ переменные"
    Private modeForm_ As String
    Public Property modeForm() As Integer
        Get
            Return modeForm_
        End Get
        Set(ByVal Value As Integer)
            modeForm_ = Value
        End Set
    End Property

    Dim bsCountry As BindingSource
    ''' <summary>
    ''' Binding source over ds table "Данные", created anew on each data load; the grid and
    ''' bdNavigator share it, and DataError cancels pending edits through it.
    ''' </summary>
    Dim bsGrid As BindingSource
    ''' <summary>
    ''' SQL per report key. Each query is a UNION of two parts: stored rows joined with their
    ''' dictionary to get the printed name and КодСтроки, and dictionary rows with every value set
    ''' to 0 for codes that have no stored row, so the grid shows a full set of lines before any
    ''' data is entered. {0} is replaced by the subject code, which puts that code on the zero rows.
    ''' For "1" a zero row is added when its subject and КодЦН pair is missing from the data table;
    ''' for "12" and "13" when the code is missing from the data table as a whole.
    ''' </summary>
    Dim dict_Query As New Dictionary(Of String, String) From {{"1", "SELECT GLR1.КодСубъектаРФ, GLR1.КодЦН, SP1.НаименованиеПечать AS Наименование, SP1.КодСтроки, GLR1.ОбщаяПлощадьЛесов, GLR1.ЛЗПокрытые, GLR1.ЛЗПокрытыеЛесКультуры, GLR1.ЛЗННесомкнувшиеся, GLR1.ЛЗНПитомники, GLR1.ЛЗНРедины, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого, GLR1.ЛЗВсего, GLR1.НЗПашни, GLR1.НЗСенокосы, GLR1.НЗПастбища, GLR1.НЗВоды, GLR1.НЗСады, GLR1.НЗДороги, GLR1.НЗУсадьбы, GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗЛедники, GLR1.НЗПрочие, GLR1.НЗВсего FROM Данные_1ГЛР_суб AS GLR1 INNER JOIN Сп_ЦелевоеНазначение_1 AS SP1 ON GLR1.КодЦН = SP1.КодЦН  " + _
                                                 " UNION SELECT PART1.* FROM (SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SP.КодЦН, SP.НаименованиеПечать AS Наименование, SP.КодСтроки, SP.ОбщаяПлощадьЛесов, SP.ЛЗПокрытые, SP.ЛЗПокрытыеЛесКультуры, SP.ЛЗННесомкнувшиеся, SP.ЛЗНПитомники, SP.ЛЗНРедины, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.ЛЗВсего, SP.НЗПашни, SP.НЗСенокосы, SP.НЗПастбища, SP.НЗВоды, SP.НЗСады, SP.НЗДороги, SP.НЗУсадьбы, SP.НЗБолота, SP.НЗПески, SP.НЗЛедники, SP.НЗПрочие, SP.НЗВсего FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЦелевоеНазначение_1.КодЦН, Сп_ЦелевоеНазначение_1.НаименованиеПечать, 0 as ОбщаяПлощадьЛесов, 0 as ЛЗПокрытые, 0 as ЛЗПокрытыеЛесКультуры, 0 as ЛЗННесомкнувшиеся, 0 as ЛЗНПитомники, 0 as ЛЗНРедины, 0 as ЛЗВГари, 0 as ЛЗВПогибшие, 0 as ЛЗВВырубки, 0 as ЛЗВПрогалины, 0 as ЛЗВЛесовосстановлениеИтого, 0 as ЛЗВсего,0 as НЗПашни, 0 as НЗСенокосы, 0 as НЗПастбища, 0 as НЗВоды, 0 as НЗСады, 0 as НЗДороги, 0 as НЗУсадьбы, 0 as НЗБолота, 0 as НЗПески, 0 as НЗЛедники, 0 as НЗПрочие,0 as НЗВсего, Сп_ЦелевоеНазначение_1.КодСтроки " & _
                                                 " FROM Сп_ЦелевоеНазначение_1) " & _
                                                 " AS SP) " & _
                                                 " AS PART1 LEFT JOIN (SELECT CODE.КодСубъектаРФ, CODE.КодЦН FROM Данные_1ГЛР_суб AS CODE) " & _
                                                 " AS CODE ON (PART1.КодСубъектаРФ = CODE.КодСубъектаРФ) AND (PART1.КодЦН = CODE.КодЦН) WHERE (((CODE.КодЦН) Is Null)) order by  SP1.КодСтроки"}, _
                                                {"12", "SELECT GLR1.КодСубъектаРФ, GLR1.КодСЛ, SP1.НаименованиеПечать as Наименование, SP1.КодСтроки, GLR1.ЛЗВГари, GLR1.ЛЗВПогибшие, GLR1.ЛЗВВырубки, GLR1.ЛЗВПрогалины, GLR1.ЛЗВЛесовосстановлениеИтого,  GLR1.НЗБолота, GLR1.НЗПески, GLR1.НЗПрочие, GLR1.НЗИтого FROM Данные_12ГЛР_суб AS GLR1 " & _
                                                 " INNER JOIN Сп_СпособЛВ_12 AS SP1 ON GLR1.КодСЛ = SP1.КодСЛ " & _
                                                 " UNION SELECT SP.КодСубъектаРФ, SP.КодСЛ, SP.НаименованиеПечать AS Наименование, SP.КодСтроки, SP.ЛЗВГари, SP.ЛЗВПогибшие, SP.ЛЗВВырубки, SP.ЛЗВПрогалины, SP.ЛЗВЛесовосстановлениеИтого, SP.НЗБолота, SP.НЗПески, SP.НЗПрочие, SP.НЗИтого FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.НаименованиеПечать, 0 AS ЛЗВГари, 0 AS ЛЗВПогибшие, 0 AS ЛЗВВырубки, 0 AS ЛЗВПрогалины, 0 AS ЛЗВЛесовосстановлениеИтого, 0 AS НЗБолота, 0 AS НЗПески, 0 AS НЗПрочие, 0 AS НЗИтого, Сп_СпособЛВ_12.КодСтроки" & _
                                                 " FROM Сп_СпособЛВ_12) " & _
                                                 " AS SP INNER JOIN (SELECT Сп_СпособЛВ_12.КодСЛ FROM Данные_12ГЛР_суб RIGHT JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ WHERE (((Данные_12ГЛР_суб.КодСЛ) Is Null))) " & _
                                                 " AS CODE ON SP.КодСЛ = CODE.КодСЛ order by SP1.КодСтроки"}, _
                                                {"13", "SELECT D1.КодСубъектаРФ, D1.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки, D1.ЛесНасажденияВсегоПО, D1.НесомкнувшиесяВсегоПО, D1.ЛесНасажденияПГ, D1.ПогиблоПГ, D1.ВырубленоПГ, D1.ЛесНасажденияПринято, D1.НесомкнувшиесяПринято, D1.ЛесНасажденияПередано, D1.НесомкнувшиесяПередано, D1.ПроведеноЛВМероприятий, D1.ЛесНасаждения, D1.НесомкнувшиесяВсего, D1.НесомкнувшиесяНеуд, D1.Списано FROM Сп_ЛесКультуры_13 AS SP INNER JOIN Данные_13ГЛР_суб AS D1 ON SP.КодЛесКультуры = D1.КодЛесКультуры " & _
                                                 " UNION SELECT SP.КодСубъектаРФ AS КодСубъектаРФ, SP.КодЛесКультуры, SP.НаименованиеПечать  as Наименование, SP.КодСтроки,  SP.ЛесНасажденияВсегоПО, SP.НесомкнувшиесяВсегоПО, SP.ЛесНасажденияПГ, SP.ПогиблоПГ, SP.ВырубленоПГ, SP.ЛесНасажденияПринято, SP.НесомкнувшиесяПринято, SP.ЛесНасажденияПередано, SP.НесомкнувшиесяПередано, SP.ПроведеноЛВМероприятий, SP.ЛесНасаждения, SP.НесомкнувшиесяВсего, SP.НесомкнувшиесяНеуд, SP.Списано FROM (SELECT '{0}' AS КодСубъектаРФ, Сп_ЛесКультуры_13.КодЛесКультуры, Сп_ЛесКультуры_13.НаименованиеПечать, 0 as ЛесНасажденияВсегоПО, 0 as НесомкнувшиесяВсегоПО, " & _
                                                 " 0 as ЛесНасажденияПГ, 0 as ПогиблоПГ, " & _
                                                 " 0 as ВырубленоПГ, " & _
                                                 " 0 as ЛесНасажденияПринято, " & _
                                                 " 0 as НесомкнувшиесяПринято, " & _
                                                 " 0 as ЛесНасажденияПередано, " & _
                                                 " 0 as НесомкнувшиесяПередано, 0 as ПроведеноЛВМероприятий, " & _
                                                 " 0 as ЛесНасаждения, 0 as НесомкнувшиесяВсего, " & _
                                                 " 0 as НесомкнувшиесяНеуд, " & _
                                                 " 0 as Списано, Сп_ЛесКультуры_13.КодСтроки " & _
                                                 " FROM Сп_ЛесКультуры_13) " & _
                                                 " AS SP INNER JOIN (SELECT Сп_ЛесКультуры_13.КодЛесКультуры FROM Данные_13ГЛР_суб RIGHT JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры WHERE (((Данные_13ГЛР_суб.КодЛесКультуры) Is Null))) " & _
                                                 " AS CODE ON SP.КодЛесКультуры = CODE.КодЛесКультуры order by SP.КодСтроки"}}
    ''' <summary>
    ''' Names of the columns fixed at the left of the grid, copied from the keys of dict_Columns_Fix
    ''' on each load.
    ''' </summary>
    Dim list_Columns_Fix As List(Of String)
    ''' <summary>
    ''' Template taken from dict_Query by TryGetValue; it becomes Nothing when the report key has no
    ''' entry.
    ''' </summary>
    Private strQueryMain As String = ""
    ''' <summary>
    ''' Index of the first value column in the grid, set from dict_indCol on load. The N3 format
    ''' loop and every checkData_* column loop start here, so the four leading code and text columns
    ''' are never formatted as numbers, summed or compared.
    ''' </summary>
    Private indColStart As Integer = 0
    ''' <summary>
    ''' Start column per report key: 4 for each of the three keys, because every query puts its
    ''' values after КодСубъектаРФ, the line's own code, Наименование and КодСтроки. For "1" column
    ''' 4 is ОбщаяПлощадьЛесов, for "12" ЛЗВГари, for "13" ЛесНасажденияВсегоПО. The integer 4 is
    ''' held here as a string and converted back into the Integer indColStart by TryGetValue.
    ''' </summary>
    Dim dict_indCol As New Dictionary(Of String, String) From {{"1", 4}, _
                                        {"12", 4}, _
                                        {"13", 4}}
    Dim dict_cmbIndCur As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Reset to False at the start of each checkData_* routine and set as soon as one rule fails;
    ''' frmContractsS_Closing reads it right after the check to decide whether to warn instead of
    ''' saving. Inside a check it also tells whether the timestamp and subject header have already
    ''' been written.
    ''' </summary>
    Dim isDirty As Boolean = False


#End Region

    ''' <summary>
    ''' Runs the two setup functions by name, then fills the subject label and styles the grid. A
    ''' False from either setup function becomes a MyException carrying its message from
    ''' dict_MethodProc; any exception disposes this form and brings frmMain back, so a failed load
    ''' returns the user to the main form.
    ''' </summary>
    Private Sub frmContractsS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The main form stays hidden for the whole life of this form; the Catch below and
        ' FormClosed show it again.
        frmMain.Visible = False
        Cursor = Cursors.WaitCursor
        Try
            Me.Text = appProject & " - Просмотр данных"
            ' Keys are method names invoked through CallByName, so renaming m_ДаннВТаблицуSub or
            ' m_ВидФормыВводаSub must be mirrored here; a wrong name raises an exception that
            ' lands in the Catch below. The data load is listed first, and m_ОформлениеТаблицыSub,
            ' run after both, reads the bound rows.
            Dim dict_MethodProc As New Dictionary(Of String, String) From {{"m_ДаннВТаблицуSub", "Ошибки в данных! Попробуйте очистить бд и снова ввести информацию"}, _
                                                                           {"m_ВидФормыВводаSub", "Ошибка при отрисовке интерфейса формы"}}
            For Each kv In dict_MethodProc
                ' CallByName returns Object; Not converts the function's Boolean result, so False
                ' from a setup step turns into an exception and stops the loop.
                If Not CallByName(Me, kv.Key, CallType.Method) Then
                    Throw New MyException(kv.Value.ToString)
                End If
            Next
            ' Contains is a substring test, so this warning about at most three decimals appears
            ' for "1", "12" and "13" alike: "12".Contains("1") and "13".Contains("1") are both
            ' True. The limit of three matches the Math.Round(..., 3) in the checks and the N3
            ' display format.
            If номерГЛР_безООПТ.Contains("1") Then Label4.Text = "Внимание! " & vbCrLf & "При вводе данных количество знаков после запятой должно быть не больше трёх," & vbCrLf & "иначе данные сохранятся некорректно!"
            lbl_Lesn.Text = frmMain.cmbox_СубъектРФ.Text
            m_ОформлениеТаблицыSub()
        Catch ex As Exception
            ' The form is disposed before the message box, and frmMain, hidden at the start of
            ' Load, is shown again here.
            Me.Dispose()
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
            frmMain.Show()
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "ОБЩИЕ ПРОЦЕДУРЫ ФОРМЫ"
#Region " --> 2.ОБЩИЕ ПРОЦЕДУРЫ ФОРМЫ"
    ''' <summary>
    ''' Locks computed and fixed cells and marks them with a Gainsboro background. Column rules come
    ''' first, then row and cell rules that read КодЦН, КодСЛ and КодСтроки from the bound rows, so
    ''' this must run after m_ДаннВТаблицуSub. Report "13" gets no rules here beyond the
    ''' all-forestries case. An error only shows a message, and Load goes on.
    ''' </summary>
    Sub m_ОформлениеТаблицыSub()
        Try
            Dim listForColumns As New List(Of String)
            ' КодЦН values whose rows stay editable in report "1"; every other row is locked
            ' whole. The values are compared as text, so "42" matches only a cell whose text is
            ' exactly "42".
            listForColumns.AddRange({"44", "42", "50", "51", "52", "53", "54"})

            Dim listForColumnsLZV As New List(Of String)
            ' КодСЛ values whose rows stay editable in report "12"; they are compared as text, so
            ' "05" needs the leading zero in the cell.
            listForColumnsLZV.AddRange({"50", "51", "52", "53", "05", "54", "55", "56", "57", "58", "59", "60", "61", "62", "63"})

            With dtGrid
                ' When the forestry combo holds "*", every column is locked and the method ends,
                ' so the report rules below are skipped and the grid is view only.
                If frmMain.cmbox_Лесничество.SelectedValue.ToString = "*" Then
                    For iColl As Integer = 0 To dtGrid.Columns.Count - 1
                        .Columns(iColl).ReadOnly = True
                        .Columns(iColl).DefaultCellStyle.BackColor = Color.Gainsboro
                    Next
                    Exit Sub
                End If

                ' The report rules here test номерГЛР, whereas loading and the checks select by
                ' номерГЛР_безООПТ.
                If номерГЛР = "1" Then
                    For iColl As Integer = 0 To dtGrid.Columns.Count - 1
                        ' Columns whose names contain Всего or Итого are totals written by
                        ' dtGrid_CellValueChanged, so they are locked; for "1" that covers
                        ' ЛЗВсего, НЗВсего and ЛЗВЛесовосстановлениеИтого.
                        If dtGrid.Columns(iColl).Name.Contains("Всего") Or dtGrid.Columns(iColl).Name.Contains("Итого") Then
                            .Columns(iColl).ReadOnly = True
                            .Columns(iColl).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next

                    For iRow As Integer = 0 To dtGrid.Rows.Count - 1
                        If Not listForColumns.Contains(.Rows(iRow).Cells("КодЦН").Value.ToString) Then
                            .Rows(iRow).ReadOnly = True
                            .Rows(iRow).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If

                        If .Rows(iRow).Cells("КодСтроки").Value.ToString = "30" Or .Rows(iRow).Cells("КодСтроки").Value.ToString = "31" Then
                            For iCol As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(iCol).Name <> "ЛЗПокрытые" And dtGrid.Columns(iCol).Name <> "ОбщаяПлощадьЛесов" Then
                                    .Rows(iRow).Cells(iCol).ReadOnly = True
                                    .Rows(iRow).Cells(iCol).Style.BackColor = Color.Gainsboro
                                End If
                            Next
                        Else
                            .Rows(iRow).Cells("ОбщаяПлощадьЛесов").ReadOnly = True
                            .Rows(iRow).Cells("ОбщаяПлощадьЛесов").Style.BackColor = Color.Gainsboro
                        End If
                    Next
                End If

                ' Report "12" locks its Итого columns (НЗИтого and ЛЗВЛесовосстановлениеИтого),
                ' which the handler computes, and every row whose КодСЛ is not in
                ' listForColumnsLZV.
                If номерГЛР = "12" Then
                    For iColl As Integer = 0 To dtGrid.Columns.Count - 1
                        If dtGrid.Columns(iColl).Name.Contains("Итого") Then
                            .Columns(iColl).ReadOnly = True
                            .Columns(iColl).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next

                    For iRow As Integer = 0 To dtGrid.Rows.Count - 1
                        If Not listForColumnsLZV.Contains(.Rows(iRow).Cells("КодСЛ").Value.ToString) Then
                            .Rows(iRow).ReadOnly = True
                            .Rows(iRow).DefaultCellStyle.BackColor = Color.Gainsboro
                        End If
                    Next
                End If

            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка при оформлении таблицы!")
        End Try
    End Sub
    ''' <summary>
    ''' Sets header texts by position from mdlOption.nameColumnsSub and hides the key and service
    ''' columns in list2 that the grid has. The header texts are used later: the checkData_*
    ''' routines quote them, with "- " removed, as column names in the protocol.
    ''' </summary>
    Sub ИменКолонокSub()
        Try
            Dim bl0 = mdlOption.nameColumnsSub
            Dim list1 = bl0.ToList
            Dim list2 As New List(Of String) From {"КодСубъектаРФ", "КодЛесничества", "НаименованиеЛесничества", "КодВидПраваПользования", "КодВидыМероприятий", "Доступ", _
                                                   "Вкладки", "Сумма", "Сумма2", "Меньше", "БольшеСуммы", "КодВидаРубок", "КодКЛ", "КодОбъектаЛС", _
                                                   "ПризнакИтога", "PRT", "КодПороды", "КодТипаДороги", "КодЦН", "КодСЛ", "КодЛесКультуры"}

            With dtGrid
                ' Headers are set only when the name list has exactly one entry per grid column;
                ' on a mismatch nothing is renamed, no column is hidden, and the grid keeps the
                ' field names as headers.
                If list1.Count = .Columns.Count Then
                    For i As Integer = 0 To .ColumnCount - 1
                        .Columns(i).HeaderText = list1(i)
                    Next

                    For Each st As String In list2
                        If .Columns.Contains(st) Then .Columns(st).Visible = False
                    Next
                Else
                    MsgBox("Ошибка при наименовании столбцов в таблице: не совпадает количество столбцов в таблице!", MsgBoxStyle.Exclamation, "Ошибка")
                End If
            End With

        Catch ex As Exception
            MsgBox("Ошибка при наименовании столбцов в таблице: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the query for the current report and subject, reloads ds table "Данные", rebinds the
    ''' grid through a new bsGrid and sets column formats. It returns False only when an exception
    ''' occurs; an unknown report key shows a message and still returns True.
    ''' </summary>
    Function m_ДаннВТаблицуSub() As Boolean
        Try
            ' indColStart is set first, since the format loop below and later the checks start
            ' from it.
            dict_indCol.TryGetValue(номерГЛР_безООПТ, indColStart)
            ' Fixed columns with their widths in pixels: КодСтроки 50, Наименование 250. Both are
            ' made read-only with a Silver background, and frozen except in report "14".
            Dim dict_Columns_Fix As New Dictionary(Of String, Integer) From {{"КодСтроки", 50}, {"Наименование", 250}}
            list_Columns_Fix = dict_Columns_Fix.Keys.ToList

            Using conn As New OleDbConnection(String.Format(strConnBD, strBD))
                Dim bRes_qU = dict_Query.TryGetValue(номерГЛР_безООПТ, strQueryMain)
                If bRes_qU Then
                    Dim sql_CN As String = ""
                    ' {0} in the template receives КодСубъекта. The second argument is a forestry
                    ' condition: empty when КодЛесничества is "*", otherwise text such as " AND
                    ' КодЛесничества='07' ", with WHERE instead of AND for keys "4" and "8" and a
                    ' PART1. prefix for "9", "15", "16" and "17". IIf evaluates both of its
                    ' branches before choosing one.
                    sql_CN = String.Format(strQueryMain, _
                                                КодСубъекта, _
                                                IIf(КодЛесничества <> "*", _
                                                        " " & _
                                                        IIf(New String() {"4", "8"}.Contains(номерГЛР_безООПТ), "WHERE", "AND") & _
                                                        " " & _
                                                        IIf(New String() {"9", "15", "16", "17"}.Contains(номерГЛР_безООПТ), "PART1.", "") & _
                                                        "КодЛесничества" & "='" & КодЛесничества & "' " _
                                                        , ""))
                    conn.Open()
                    ' An existing "Данные" table is removed so that Fill builds a new table with
                    ' this query's columns instead of merging rows into the table from an earlier
                    ' load.
                    If ds.Tables.Contains("Данные") Then ds.Tables.Remove("Данные")
                    Using oDA As New OleDbDataAdapter(sql_CN, conn)
                        oDA.Fill(ds, "Данные")
                    End Using
                    conn.Close()

                    ' Clearing DataSource first makes the grid drop its old generated columns, so
                    ' the new table's columns are created afresh when bsGrid is assigned.
                    dtGrid.DataSource = Nothing
                    With dtGrid
                        ' Grid and navigator share one BindingSource, so the navigator's position
                        ' follows the grid's current row.
                        bsGrid = New BindingSource(ds, "Данные")
                        bdNavigator.BindingSource = bsGrid
                        .DataSource = bsGrid
                        ИменКолонокSub()
                        For Each leks In dict_Columns_Fix
                            ' Freezing a column also freezes all columns displayed to its left, so
                            ' Наименование and КодСтроки pin the leading columns while the value
                            ' columns scroll.
                            If номерГЛР <> "14" Then .Columns(leks.Key).Frozen = True
                            .Columns(leks.Key).ReadOnly = True
                            .Columns(leks.Key).Width = leks.Value
                            .Columns(leks.Key).DefaultCellStyle.BackColor = Color.Silver
                        Next
                        ' Every value column from indColStart on shows three decimals (N3); names
                        ' decide alignment: left for text names, centred for the listed code
                        ' columns, right for all other values.
                        For i As Integer = indColStart To .Columns.Count - 1
                            .Columns(i).DefaultCellStyle.Format = "N3"
                            If New String() {"Наименование", "Урочище", "НаимПороды", "НаименованиеУчЛесничества"}.Contains(.Columns(i).Name) Then
                                .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                            ElseIf New String() {"Аттестация", "Семеношение", "Квартал", "Выделы", "ЕдИзмЛ", "КодСтроки"}.Contains(.Columns(i).Name) Then
                                .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
                            Else
                                .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopRight
                            End If
                        Next
                    End With
                Else
                    MsgBox("Ошибки в данных: ", MsgBoxStyle.Exclamation, "Ошибки в данных")
                End If
            End Using
            ' Reached after the Using block has disposed the connection.
            Return True
        Catch ex As Exception
            MsgBox("Ошибки в данных: " + ex.Message, MsgBoxStyle.Exclamation, "Ошибки в данных")
            Return False
        End Try
    End Function

    '________________
    Private Sub btn_Close_Click(sender As Object, e As System.EventArgs) Handles btn_Close.Click
        ' Close raises Closing, where the checks and the save run.
        Me.Close()
    End Sub

    '_________________
    Private Sub frmContractsS_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Order matters: the check for the report runs first and rewrites the protocol and
        ' isDirty, and m_ОбновитьДанныеSub is called to save only when the check found nothing.
        ' With errors, Yes closes without that call and No cancels the close and opens the
        ' protocol.
        Cursor = Cursors.WaitCursor
        Try
            ' Each checkData_* routine also tests the key itself, so only the call whose key
            ' matches does any checking.
            If номерГЛР_безООПТ = "1" Then checkData_1()
            If номерГЛР_безООПТ = "12" Then checkData_12()
            If номерГЛР_безООПТ = "13" Then checkData_13()
            If isDirty Then
                Dim resDialog As Integer
                ' Button2 is the default, so Enter picks No, which keeps the form open and shows
                ' the protocol.
                resDialog = MessageBox.Show("На странице в данных есть ошибки!" & vbCrLf & vbCrLf & "При нажатии кнопки НЕТ будет сформирован протокол контроля." & vbCrLf & vbCrLf & "Вы точно хотите выйти?", "Ошибки", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
                ' Exit Sub leaves e.Cancel False, so the form closes and m_ОбновитьДанныеSub is
                ' not called for this close.
                If resDialog = DialogResult.Yes Then
                    Exit Sub
                Else
                    e.Cancel = True
                    If IO.File.Exists(fileErrors) Then
                        ' Process.Start on a file path opens it with the program associated with
                        ' its extension; on the next close attempt the check ends matching Notepad
                        ' windows before writing the file again.
                        Process.Start(fileErrors)
                    Else
                        MsgBox("Очень странно: ошибки есть, а файла ПротоколОшибок.txt нет. Вы ничего не делали?")
                    End If
                    Exit Sub
                End If
            End If
            ' A failed save asks the user: Yes cancels the close so they can review the data, and
            ' No lets the close go ahead with that data unsaved, as the message says.
            If Not m_ОбновитьДанныеSub(Me) Then
                If MsgBox("Ошибка в введённых данных" & vbCrLf & _
                          "Если вы сейчас закроете форму, часть введенных данных не будет сохранена." & vbCrLf & _
                          "Если хотите остаться, чтобы проверить введенную информацию, нажмите ДА." & vbCrLf & _
                          "Если вы хотите уйти, несмотря ни на что, нажмите НЕТ.", MsgBoxStyle.YesNo, "Есть ошибки") = MsgBoxResult.Yes Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Sub checkData_12()
        ' For every value column and every pair in dict_ErrorsRound, finds the main line (key) and
        ' the sub-line (value) by КодСтроки, and reports when the sub-line exceeds the main line
        ' by more than 0.3.
        Try
            Dim message_1 As String = "В графе '{0}' строка {1} ({2} тыс.га) должна быть МЕНЬШЕ или РАВНА строки {3} ({4} тыс.га)."
            Dim dict_ErrorsRound As New Dictionary(Of String, String) From {{"100", "101"}, _
                                                                            {"110", "111"}, _
                                                                            {"112", "113"}, _
                                                                            {"114", "115"}, _
                                                                            {"116", "117"}, _
                                                                            {"120", "121"}, _
                                                                            {"122", "123"}, _
                                                                            {"124", "125"}, _
                                                                            {"130", "131"}, _
                                                                            {"132", "133"}, _
                                                                            {"140", "141"}, _
                                                                            {"142", "143"}, _
                                                                        {"200", "201"}, _
                                                                        {"300", "301"}}
            Dim dict_LesSubRF As New Dictionary(Of String, String)

            ' The protocol file is created empty if missing, so it exists before the Notepad
            ' lookup and the writes below.
            If Not IO.File.Exists(fileErrors) Then
                Dim fs As FileStream = IO.File.Create(fileErrors)
                fs.Close()
            End If

            Dim znDot_1, znDot_2 As Decimal : znDot_1 = 0 : znDot_2 = 0
            Dim strShapka, strName, gg, indCol, indRow As String
            strShapka = "" : strName = "" : gg = "" : indCol = "" : indRow = ""
            Dim val As Decimal : val = 0
            Dim indexRCol As Integer : indexRCol = 0
            ' isDirty is cleared here, before the key guard, so a call for another report also
            ' leaves it False.
            isDirty = False

            ' The guard repeats the caller's test; the routine works only for report "12".
            If Not New String() {"12"}.Contains(номерГЛР_безООПТ) Then Exit Sub

            ' Closing opens the protocol through Process.Start, so it may still be open from an
            ' earlier attempt; Notepad windows showing it are closed before the file is written
            ' again.
            If IO.File.Exists(fileErrors) Then
                ' Only a notepad process whose window title shows this protocol is ended.
                Dim allProcesses() As Process = Process.GetProcessesByName("notepad")
                For Each notePads As Process In allProcesses
                    If notePads.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(fileErrors)) Then notePads.Kill()
                Next
            End If
            ' First write of the run: "-".PadLeft(30) gives 29 spaces and one dash. This call
            ' passes False; every later write in the run passes True.
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            ' Loop order is column, pair, row: each pair scans all rows to pick up its two values,
            ' so the work grows as columns × pairs × rows.
            For col As Integer = indColStart To dtGrid.Columns.Count - 1
                strShapka = dtGrid.Columns(col).Name.ToString : strName = Replace(dtGrid.Columns(col).HeaderText.ToString, "- ", "")
                For Each dd As KeyValuePair(Of String, String) In dict_ErrorsRound
                    For row As Integer = 0 To dtGrid.Rows.Count - 1
                        gg = dtGrid.Rows(row).Cells("КодСубъектаРФ").Value.ToString
                        indRow = dtGrid.Rows(row).Cells("КодСтроки").Value.ToString
                        If dd.Key = indRow Then
                            ' The main line is rounded to three decimals; the sub-line is rounded
                            ' to three decimals and then cut to one. Example: main 5.1234 gives
                            ' 5.123; sub 5.47 gives 54.7 after ×10, truncated to 54, so 5.4. Since
                            ' 5.123 + 0.3 = 5.423 is not below 5.4, there is no error, while a sub
                            ' value of 5.5 would be reported. A DBNull cell makes Math.Round
                            ' throw, and the Catch ends the whole check.
                            znDot_1 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                        ElseIf dd.Value = indRow Then
                            znDot_2 = Math.Truncate(Math.Round(dtGrid.Rows(row).Cells(col).Value, 3) * 10) / 10
                        End If
                    Next
                    ' The subject name comes from ds table Словарь_СубъектовРФ by the
                    ' КодСубъектаРФ of the last row scanned; with no matching entry, _listSubRF(0)
                    ' throws and the Catch ends the check with a message.
                    Dim _listSubRF = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = gg Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList
                    Dim LesSubRF = _listSubRF(0)

                    ' Pairs 200/201 and 300/301 are checked only on some columns: 200 on
                    ' ЛЗВПрогалины, ЛЗВЛесовосстановлениеИтого and НЗИтого, and 300 on the last
                    ' two. All other pairs are checked on every column.
                    If Not (dd.Key = "200" Or dd.Key = "300") Or _
                       (dd.Key = "200" And (strShapka = "ЛЗВПрогалины" Or strShapka = "ЛЗВЛесовосстановлениеИтого" Or strShapka = "НЗИтого")) Or _
                       (dd.Key = "300" And (strShapka = "ЛЗВЛесовосстановлениеИтого" Or strShapka = "НЗИтого")) Then
                        ' Tolerance 0.3: the sub-line may exceed the main line by up to 0.3
                        ' without an error; both sides are converted to Double for the comparison.
                        If CType(znDot_1, Double) + 0.3 < CType(znDot_2, Double) Then
                            ' The timestamp, the upper-cased subject name and a line of 30 spaces
                            ' are written only before the first error of the run.
                            If Not isDirty Then
                                WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                                WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                                WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                            End If
                            ' Format arguments: column header, sub-line code, its value, main line
                            ' code, its value.
                            WriterTXT(fileErrors, String.Format(message_1, strName, dd.Value, znDot_2, dd.Key, znDot_1), True)
                            isDirty = True
                        End If
                    End If
                Next
            Next
            ' With no errors found, one more write passes an empty string and False, the same flag
            ' as the opening line of the run.
            If Not isDirty Then WriterTXT(fileErrors, "", False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")
        End Try
    End Sub
    Sub checkData_13()
        ' Three stages add to the same protocol and isDirty: a load-completeness check against the
        ' database, then line-sum rules per column, then one column-sum rule per line.
        Try
            Dim message_1 As String = "В графе '{0}' строка 10 ({1} тыс.га) должна быть РАВНА сумме строк 11+12+13+14+15+16 ({2} тыс.га)."
            Dim message_2 As String = "В графе '{0}' строка 20 ({1} тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} тыс.га)."
            Dim message_3 As String = "В графе '{0}' строка 30 ({1} тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} тыс.га)."
            Dim message_4 As String = "В графе '{0}' строка 50 ({1} тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} тыс.га)."
            Dim message_5 As String = "В графе '{0}' строка 13 ({1} тыс.га) должна быть БОЛЬШЕ или РАВНА строки 23 ({2} тыс.га)."

            Dim dict_LesSubRF As New Dictionary(Of String, String)

            If Not IO.File.Exists(fileErrors) Then
                Dim fs As FileStream = IO.File.Create(fileErrors)
                fs.Close()
            End If

            ' Holders for each column's line values and sums; sumCol10 and sumCol11_16 are also
            ' reused by the completeness check and by the per-line rule at the end.
            Dim sumCol10, sumCol20, sumCol30, sumCol50, sumCol11_16, sumCol21_24, sumCol31_34, sumCol51_53, sumCol13, sumCol23 As Decimal : sumCol10 = 0 : sumCol20 = 0 : sumCol30 = 0 : sumCol50 = 0 : sumCol11_16 = 0 : sumCol21_24 = 0 : sumCol31_34 = 0 : sumCol51_53 = 0 : sumCol13 = 0 : sumCol23 = 0
            Dim strShapka, strName, gg, indCol, indRow As String
            Dim val As Decimal : val = 0
            strShapka = "" : strName = "" : gg = "" : indCol = "" : indRow = ""
            Dim indexRRow As Integer : indexRRow = 0
            isDirty = False

            If Not New String() {"13"}.Contains(номерГЛР_безООПТ) Then Exit Sub

            If IO.File.Exists(fileErrors) Then
                Dim allProcesses() As Process = Process.GetProcessesByName("notepad")
                For Each notePads As Process In allProcesses
                    If notePads.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(fileErrors)) Then notePads.Kill()
                Next
            End If
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            'ПРИНЯТО ЗА ГИП ПРИНЯТО И ПЕРЕДАНО В АРЕНДУ
            Dim message_1_1, message_1_2 As String : message_1_1 = "Загружено {0} из {1} лесничеств." : message_1_2 = ""
            Using sqlConnection_1 = New OleDbConnection(String.Format(strConnBD, strBD))
                sqlConnection_1.Open()
                Dim sqlCommand_1 = New OleDbCommand
                Dim sqlCommand_1_3 As String = ""
                sumCol10 = 0
                ' Grand total of all value columns over every line except 13, 16, 23, 33, 50, 51,
                ' 52 and 53. A zero total means the grid holds no entered values, which is
                ' reported as data not loaded. The total is built once, before the reader loop.
                For col = indColStart To dtGrid.Columns.Count - 1
                    For row As Integer = 0 To dtGrid.Rows.Count - 1
                        gg = dtGrid.Rows(row).Cells("КодСубъектаРФ").Value.ToString
                        indRow = dtGrid.Rows(row).Cells("КодСтроки").Value.ToString
                        If Not New String() {"13", "16", "23", "33", "50", "51", "52", "53"}.Contains(indRow) Then _
                            sumCol10 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    Next
                Next
                ' OleDb matches ? parameters by position, not name; it is set to the subject
                ' selected in frmMain, and the reader returns that subject's name for the header.
                sqlCommand_1_3 = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?));"
                sqlCommand_1 = New OleDbCommand(sqlCommand_1_3, sqlConnection_1)
                sqlCommand_1.Parameters.AddWithValue("?", frmMain.cmbox_СубъектРФ.SelectedValue.ToString)
                Dim sqlReader_01 As OleDbDataReader = sqlCommand_1.ExecuteReader
                While sqlReader_01.Read
                    If sumCol10 = 0 Then
                        If Not isDirty Then
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, sqlReader_01(0).ToString.ToUpper, True)
                        End If
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, "Не загружены данные PPP_lesfond.", True)
                        WriterTXT(fileErrors, "", True)
                        isDirty = True
                    End If
                End While

                ' Counts the forestries of the selected subject that have no row in Данные_13ГЛР:
                ' the RIGHT JOIN keeps every forestry, and Is Null keeps those without data.
                sqlCommand_1_3 = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] FROM Данные_13ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_13ГЛР.КодЛесничества) Is Null));"

                sqlCommand_1 = New OleDbCommand(sqlCommand_1_3, sqlConnection_1)
                sqlCommand_1.Parameters.AddWithValue("?", frmMain.cmbox_СубъектРФ.SelectedValue.ToString)
                Dim uCount_1 As Integer = sqlCommand_1.ExecuteScalar()

                ' When some are missing, a second query gets the subject's total count of
                ' forestries, and the message gives loaded = total − missing. Example: 12
                ' forestries with 3 missing gives "Загружено 9 из 12 лесничеств.".
                If uCount_1 > 0 Then
                    sqlCommand_1_3 = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"
                    sqlCommand_1 = New OleDbCommand(sqlCommand_1_3, sqlConnection_1)
                    sqlCommand_1.Parameters.AddWithValue("?", frmMain.cmbox_СубъектРФ.SelectedValue.ToString)
                    sqlReader_01 = sqlCommand_1.ExecuteReader
                    While sqlReader_01.Read
                        If Not isDirty Then
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, sqlReader_01(0).ToString.ToUpper, True)
                        End If
                        WriterTXT(fileErrors, String.Format(message_1_1, sqlReader_01(1) - uCount_1, sqlReader_01(1).ToString), True)
                        isDirty = True
                    End While
                    sqlReader_01.Close()
                End If
                sqlConnection_1.Close()
            End Using

            For col As Integer = indColStart To dtGrid.Columns.Count - 1
                sumCol10 = 0 : sumCol20 = 0 : sumCol30 = 0 : sumCol50 = 0 : sumCol11_16 = 0 : sumCol21_24 = 0 : sumCol31_34 = 0 : sumCol51_53 = 0 : sumCol13 = 0 : sumCol23 = 0
                strShapka = dtGrid.Columns(col).Name.ToString : strName = Replace(dtGrid.Columns(col).HeaderText.ToString, "- ", "")
                For row As Integer = 0 To dtGrid.Rows.Count - 1
                    gg = dtGrid.Rows(row).Cells("КодСубъектаРФ").Value.ToString
                    indRow = dtGrid.Rows(row).Cells("КодСтроки").Value.ToString

                    If New String() {"10"}.Contains(indRow) Then
                        sumCol10 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"11", "12", "13", "14", "15", "16"}.Contains(indRow) Then
                        sumCol11_16 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If

                    If New String() {"20"}.Contains(indRow) Then
                        sumCol20 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"21", "22", "23", "24"}.Contains(indRow) Then
                        sumCol21_24 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If

                    If New String() {"30"}.Contains(indRow) Then
                        sumCol30 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"31", "32", "33", "34"}.Contains(indRow) Then
                        sumCol31_34 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If

                    If New String() {"50"}.Contains(indRow) Then
                        sumCol50 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"51", "52", "53"}.Contains(indRow) Then
                        sumCol51_53 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If

                    If New String() {"13"}.Contains(indRow) Then
                        sumCol13 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"23"}.Contains(indRow) Then
                        sumCol23 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If
                Next
                Dim _listSubRF = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = gg Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList
                Dim LesSubRF = _listSubRF(0)
                ' Equality with tolerance: the absolute difference is cut to one decimal before it
                ' is compared with 0.3. Example: 4.0 against 4.45 gives 0.45, ×10 = 4.5, truncated
                ' to 4, so 0.4 > 0.3 and an error is written. Against 4.39 the difference becomes
                ' 0.3, which is not above 0.3, so no error.
                If Math.Truncate(Math.Abs(sumCol10 - sumCol11_16) * 10) / 10 > 0.3 Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_1, strName, sumCol10, sumCol11_16), True)
                    isDirty = True
                End If

                If CType(sumCol20, Double) + 0.3 < CType(sumCol21_24, Double) Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_2, strName, sumCol20, sumCol21_24), True)
                    isDirty = True
                End If

                If CType(sumCol30, Double) + 0.3 < CType(sumCol31_34, Double) Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_3, strName, sumCol30, sumCol31_34), True)
                    isDirty = True
                End If

                If CType(sumCol50, Double) + 0.3 < CType(sumCol51_53, Double) Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_4, strName, sumCol50, sumCol51_53), True)
                    isDirty = True
                End If

                If CType(sumCol13, Double) + 0.3 < CType(sumCol23, Double) Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_5, strName, sumCol13, sumCol23), True)
                    isDirty = True
                End If

            Next

            ' message_1 is reused for the per-line rule below.
            message_1 = "В строке {0} ({1} тыс.га) графа 'проведено лесовосст. меропр, тыс.га' должна быть БОЛЬШЕ или РАВНА сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} тыс.га)."

            ' Per line, ПроведеноЛВМероприятий must not fall short of ЛесНасаждения +
            ' НесомкнувшиесяВсего + Списано by more than 0.3; sumCol10 and sumCol11_16 hold the
            ' two sides and are reset for each line.
            For row = 0 To dtGrid.Rows.Count - 1
                gg = dtGrid.Rows(row).Cells("КодСубъектаРФ").Value.ToString
                indRow = dtGrid.Rows(row).Cells("КодСтроки").Value.ToString
                sumCol10 = 0 : sumCol11_16 = 0
                For col = indColStart To dtGrid.Columns.Count - 1
                    strShapka = dtGrid.Columns(col).Name.ToString : strName = Replace(dtGrid.Columns(col).HeaderText.ToString, "- ", "")
                    If New String() {"ПроведеноЛВМероприятий"}.Contains(strShapka) Then
                        sumCol10 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"ЛесНасаждения", "НесомкнувшиесяВсего", "Списано"}.Contains(strShapka) Then
                        sumCol11_16 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If
                Next
                Dim _listSubRF = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = gg Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList
                Dim LesSubRF = _listSubRF(0)
                If CType(sumCol10, Double) + 0.3 < CType(sumCol11_16, Double) Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_1, indRow, sumCol10, sumCol11_16), True)
                    isDirty = True
                End If
            Next
            If Not isDirty Then WriterTXT(fileErrors, "", False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")
        End Try
    End Sub
    Sub checkData_1()
        Try
            Dim message_1 As String = "В графе '{0}' строка 15 ({1} тыс.га) НЕ РАВНА сумме строк 16-20 ({2} тыс.га)."
            Dim message_2 As String = "В графе '{0}' строка {3} ({2} тыс.га) должна быть МЕНЬШЕ или РАВНА строки 32 ({1} тыс.га)."
            Dim dict_LesSubRF As New Dictionary(Of String, String)

            If Not IO.File.Exists(fileErrors) Then
                Dim fs As FileStream = IO.File.Create(fileErrors)
                fs.Close()
            End If

            Dim znDot_1, znDot_2 As Decimal : znDot_1 = 0 : znDot_2 = 0
            Dim strShapka, strName As String : strShapka = "" : strName = ""
            Dim gg, indCol, indRow, iZn As String
            gg = "" : indCol = "" : indRow = "" : iZn = ""
            Dim val, znDot_4 As Decimal
            Dim indexRCol As Integer : indexRCol = 0 : val = 0 : znDot_4 = 0
            Dim listTG1 As List(Of String)
            listTG1 = New List(Of String)
            isDirty = False

            If Not New String() {"1"}.Contains(номерГЛР_безООПТ) Then Exit Sub

            If IO.File.Exists(fileErrors) Then
                Dim allProcesses() As Process = Process.GetProcessesByName("notepad")
                For Each notePads As Process In allProcesses
                    If notePads.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(fileErrors)) Then notePads.Kill()
                Next
            End If
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            For col As Integer = indColStart To dtGrid.Columns.Count - 1
                strShapka = dtGrid.Columns(col).Name.ToString : strName = Replace(dtGrid.Columns(col).HeaderText.ToString, "- ", "")
                znDot_1 = 0 : znDot_2 = 0
                For row As Integer = 0 To dtGrid.Rows.Count - 1
                    gg = dtGrid.Rows(row).Cells("КодСубъектаРФ").Value.ToString
                    indRow = dtGrid.Rows(row).Cells("КодСтроки").Value.ToString
                    If New String() {"15"}.Contains(indRow) Then
                        znDot_1 = Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    ElseIf New String() {"16", "17", "18", "19", "20"}.Contains(indRow) Then
                        znDot_2 += Math.Round(dtGrid.Rows(row).Cells(col).Value, 3)
                    End If
                Next
                Dim _listSubRF = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = gg Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList
                Dim LesSubRF = _listSubRF(0)

                If Math.Truncate(Math.Abs(znDot_1 - znDot_2) * 10) / 10 > 0.3 Then
                    If Not isDirty Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, LesSubRF.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If
                    WriterTXT(fileErrors, String.Format(message_1, strName, znDot_1, znDot_2), True)
                    isDirty = True
                End If

            Next
            If Not isDirty Then WriterTXT(fileErrors, "", False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при проверке данных")
        End Try
    End Sub

    '________________
    Function m_ВидФормыВводаSub() As Boolean 'ПРИ ЗАГРУЗКЕ ФОРМЫ
        Try
            ' Index of the TableLayoutPanel column to show for each report; all three keys use
            ' column 1. An unknown key leaves curCellNum at 0, so every column in the loop range
            ' is then hidden.
            Dim dictCellN As New Dictionary(Of String, Integer) From {{"1", 1}, {"12", 1}, {"13", 1}}
            Dim curCellNum As Integer
            dictCellN.TryGetValue(номерГЛР_безООПТ, curCellNum)

            If curCellNum = -1 Then
                Throw New MyException("Программа не может прочитать неизменяемые параметры! Что-то работает не так!")
            Else
                ' Only columns 1 to Count−2 are changed, so the first and last column styles keep
                ' their designer settings. The chosen column gets 60 percent (99 for report "14"),
                ' and the rest get an absolute width of 0, which hides them. Example: with 5
                ' styles, column 1 gets 60% and columns 2 and 3 get 0.
                For i_col As Integer = 1 To TblLayot_List.ColumnStyles.Count - 2
                    If i_col = curCellNum Then
                        TblLayot_List.ColumnStyles(i_col).SizeType = SizeType.Percent
                        TblLayot_List.ColumnStyles(i_col).Width = IIf(номерГЛР = "14", 99, 60)
                    Else
                        TblLayot_List.ColumnStyles(i_col).SizeType = SizeType.Absolute
                        TblLayot_List.ColumnStyles(i_col).Width = 0
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' False makes Load raise MyException with the layout message from dict_MethodProc.
            Return False
        End Try
    End Function

#End Region
#End Region

#Region "ОСТАЛЬНЫЕ НАСТРОЙКИ ФОРМЫ"
    Private Sub frmContractsS_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Brings back the main form hidden in Load and drops "Данные" from the shared ds, so its
        ' rows do not remain after this form is gone.
        frmMain.Show()
        If ds.Tables.Contains("Данные") Then ds.Tables.Remove("Данные")
    End Sub

    Private Sub DataGridView_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dtGrid.DataError
        If e.Context = (DataGridViewDataErrorContexts.Parsing Or DataGridViewDataErrorContexts.Commit) Or DataGridViewDataErrorContexts.Commit Or e.Context = DataGridViewDataErrorContexts.CurrentCellChange Then MsgBox("Введенное значение не соответствует типу поля!" & vbCrLf & vbCrLf & "Введите правильное значение.", MsgBoxStyle.Exclamation, "Ошибка ввода")
        ' Cancelling through bsGrid discards the pending change to the current item, and
        ' RefreshEdit puts the stored value back into the editing control.
        bsGrid.CancelEdit()
        dtGrid.RefreshEdit()
        ' For constraint violations the row and the cell get an error text, and ThrowException =
        ' False stops the grid from raising the exception.
        If TypeOf e.Exception Is ConstraintException Then
            Dim view = CType(sender, DataGridView)
            view.Rows(e.RowIndex).ErrorText = "an error"
            view.Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = "an error"
            e.ThrowException = False
        End If
    End Sub
    Private Sub DataGridView_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dtGrid.RowValidating
        ' errMess is what the Finally block tests: any non-empty text is shown, and e.Cancel keeps
        ' the user on the row.
        Dim errMess As String = ""
        Try
        Catch ex As Exception
            MsgBox("Ошибка в данных: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Ошибка при проверке данных")
        Finally
            If errMess.Length > 0 Then
                MsgBox(errMess & vbCrLf & "Исправьте данные или отмените изменения, нажав Esc", MsgBoxStyle.Exclamation, "Ошибка ввода")
                e.Cancel = True
            End If
        End Try
    End Sub

    Private Sub dtGrid_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dtGrid.DataBindingComplete
        Cursor.Current = Cursors.WaitCursor
        ' Programmatic sort mode means a header click no longer sorts the rows, so they keep the
        ' КодСтроки order given by the query.
        For Each c As DataGridViewColumn In dtGrid.Columns
            c.SortMode = DataGridViewColumnSortMode.Programmatic
        Next
    End Sub

    ''' <summary>
    ''' Each total this handler writes raises CellValueChanged again, with the total column as
    ''' e.ColumnIndex. The total columns pass none of the branch tests, and ОбщаяПлощадьЛесов
    ''' contains neither "НЗ" nor "ЛЗ", so a write to them leads to no further write. A change
    ''' to any column outside the НЗ and ЛЗ families is only checked for emptiness and never
    ''' recalculated.
    ''' </summary>
    Private Sub dtGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dtGrid.CellValueChanged
        Dim x As Decimal = 0
        Dim indCol, gg, indCondCol, ll, indStr, indCol_KodVP As String
        ll = "" : indStr = ""
        Dim indRow, indRowStart, indColSum_1, indColSum_2 As Integer
        indStr = "" : indRow = 0 : indRowStart = 0 : indColSum_1 = -1 : indColSum_2 = -1 : indCol_KodVP = -1
        Dim strCond As String

        Try
            ' RowIndex is −1 for header changes, which need no recalculation.
            If e.RowIndex >= 0 Then
                x = 0
                indCol = dtGrid.Columns(e.ColumnIndex).Name.ToString
                gg = dtGrid.Rows(e.RowIndex).Cells("КодСубъектаРФ").Value.ToString
                strCond = IIf(номерГЛР = "8", "КодВидаРубок='{0}'", IIf(номерГЛР_безООПТ = "17", "КодТипаДороги='{0}'", "КодВидыМероприятий='{0}'")) & " AND КодСубъектаРФ='{1}' AND КодЛесничества='{2}'"
                ' Every data row carries a subject code from the query; an empty one is turned
                ' into a message by the Catch.
                If gg = "" Then Throw New MyException("Не могу взять код субъекта!")

                Dim str_values_2 = "" : Dim str_values_3 = "" : Dim str_values_4 = "" : Dim str_values_5 = "" : Dim str_values_6 = ""
                ' A cleared cell is replaced by 0.0, or by DBNull for date columns, and the
                ' handler returns. Writing 0.0 raises CellValueChanged again for the same cell;
                ' that second pass sees "0", not an empty string, and goes on to recalculate the
                ' totals with the zero.
                If sender.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString = "" And Not dtGrid.Columns(dtGrid.CurrentCell.ColumnIndex).Name.ToString.Contains("Дата") Then
                    dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0.0
                    Exit Sub
                ElseIf sender.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString = "" And dtGrid.Columns(dtGrid.CurrentCell.ColumnIndex).Name.ToString.Contains("Дата") Then
                    dtGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
                    Exit Sub
                End If


                If номерГЛР_безООПТ = "1" Then
                    ' Cell values are compared late-bound as Objects. If the plantation part
                    ' exceeds ЛЗПокрытые, it is set to 0, which raises this handler again for that
                    ' column.
                    If dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value < dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value Then
                        MsgBox("Значение графы 'покрытые, в т.ч. лесные культуры, тыс.га' (" & dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'покрытые, всего, тыс.га' (" & IIf(CType(dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString, Double) = 0, 0, dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString) & ")")
                        dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытыеЛесКультуры").Value = 0
                    End If

                    If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString = "30" Or dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString = "31" Then
                        If dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value > dtGrid.Rows(e.RowIndex).Cells("ОбщаяПлощадьЛесов").Value Then
                            MsgBox("Значение графы 'покрытые, в т.ч. лесные культуры, тыс.га' (" & dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value.ToString & ") должно быть МЕНЬШЕ или равно значения графы 'Общая площадь лесов, тыс.га' (" & dtGrid.Rows(e.RowIndex).Cells("ОбщаяПлощадьЛесов").Value.ToString & ")")
                            dtGrid.Rows(e.RowIndex).Cells("ЛЗПокрытые").Value = 0
                        End If
                    End If
                End If

                ' Totals for report "1". ll gets the part of the column name up to the first НЗ or
                ' ЛЗ, and an empty ll means the column belongs to neither family. Example:
                ' "ЛЗВГари" has no НЗ and has ЛЗ at index 0, so ll = "ЛЗ".
                If номерГЛР_безООПТ = "1" Then
                    Dim iSt As Integer = -1
                    Dim sum As Decimal = 0
                    Dim val As Decimal = 0
                    Dim indexCol As Integer = 0
                    indCol = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    val = 0 : sum = 0
                    Dim _listTypeOwnershipNZ As New List(Of String) From {"НЗ", "ЛЗ"}
                    For Each value1 In _listTypeOwnershipNZ
                        iSt = indCol.IndexOf(value1)
                        If iSt <> -1 Then
                            ll = indCol.Substring(0, iSt + 2) : Exit For
                        End If
                    Next
                    If ll = "" Then
                    Else
                        ' A change to any НЗ column except НЗВсего recomputes НЗВсего as the sum
                        ' of the other НЗ columns, then ОбщаяПлощадьЛесов as ЛЗВсего + НЗВсего.
                        ' Example: НЗПашни 1.2, НЗВоды 0.5, other НЗ 0 and ЛЗВсего 10 give НЗВсего
                        ' 1.7 and ОбщаяПлощадьЛесов 11.7. Cells whose text does not parse as
                        ' Decimal are left out of a sum.
                        If indCol.Contains("НЗ") And Not indCol.Contains("НЗВсего") Then
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "НЗВсего" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("НЗ") And Not dtGrid.Columns(col_K).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ОбщаяПлощадьЛесов" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗВсего") Or dtGrid.Columns(col_K).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                        ElseIf indCol.Contains("ЛЗВ") And Not indCol.Contains("Всего") And Not indCol.Contains("ЛЗВЛесовосстановлениеИтого") Then
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ЛЗВЛесовосстановлениеИтого" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗВ") And Not dtGrid.Columns(col_K).Name.Contains("ЛЗВЛесовосстановлениеИтого") And Not dtGrid.Columns(col_K).Name.Contains("Всего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ЛЗВсего" Then indexCol = col_K
                                ' ЛЗПокрытые is matched by exact name, so ЛЗПокрытыеЛесКультуры,
                                ' which the check above keeps at or below it, is not added a
                                ' second time.
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗН") Or dtGrid.Columns(col_K).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(col_K).Name = "ЛЗПокрытые" Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ОбщаяПлощадьЛесов" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗВсего") Or dtGrid.Columns(col_K).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                        ElseIf indCol.Contains("ЛЗН") Then
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ЛЗВсего" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗН") Or dtGrid.Columns(col_K).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(col_K).Name = "ЛЗПокрытые" Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ОбщаяПлощадьЛесов" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗВсего") Or dtGrid.Columns(col_K).Name.Contains("НЗВсего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                        ElseIf indCol.Contains("ЛЗП") And Not indCol.Contains("ЛесКультуры") Then
                            If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "30" And dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "31" Then
                                sum = 0
                                For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                    If dtGrid.Columns(col_K).Name = "ЛЗВсего" Then indexCol = col_K
                                    If dtGrid.Columns(col_K).Name.Contains("ЛЗН") Or dtGrid.Columns(col_K).Name.Contains("ЛЗВЛесовосстановлениеИтого") Or dtGrid.Columns(col_K).Name = "ЛЗПокрытые" Then
                                        If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                            sum += val
                                        End If
                                    End If
                                Next
                                dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            End If

                            sum = 0
                            If dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "30" And dtGrid.Rows(e.RowIndex).Cells("КодСтроки").Value.ToString <> "31" Then
                                For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                    If dtGrid.Columns(col_K).Name = "ОбщаяПлощадьЛесов" Then indexCol = col_K
                                    If dtGrid.Columns(col_K).Name.Contains("ЛЗВсего") Or dtGrid.Columns(col_K).Name.Contains("НЗВсего") Then
                                        If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                            sum += val
                                        End If
                                    End If
                                Next
                                dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                            End If
                        End If
                    End If
                ElseIf номерГЛР_безООПТ = "12" Then
                    Dim iSt As Integer = -1
                    Dim sum As Decimal = 0
                    Dim val As Decimal = 0
                    Dim indexCol As Integer = 0
                    indCol = dtGrid.Columns(e.ColumnIndex).Name.ToString
                    val = 0 : sum = 0
                    Dim _listTypeOwnershipNZ As New List(Of String) From {"ЛЗВ", "НЗ"}
                    For Each value1 In _listTypeOwnershipNZ
                        iSt = indCol.IndexOf(value1)
                        If iSt <> -1 Then
                            ll = indCol.Substring(0, iSt + 2) : Exit For
                        End If
                    Next
                    If ll = "" Then
                    Else
                        If indCol.Contains("НЗ") And Not indCol.Contains("НЗИтого") Then
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "НЗИтого" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("НЗ") And Not dtGrid.Columns(col_K).Name.Contains("НЗИтого") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                        ElseIf indCol.Contains("ЛЗВ") And Not indCol.Contains("ЛЗВЛесовосстановлениеИтого") Then
                            sum = 0
                            For col_K As Integer = 0 To dtGrid.Columns.Count - 1
                                If dtGrid.Columns(col_K).Name = "ЛЗВЛесовосстановлениеИтого" Then indexCol = col_K
                                If dtGrid.Columns(col_K).Name.Contains("ЛЗВ") And Not dtGrid.Columns(col_K).Name.Contains("ЛЗВЛесовосстановлениеИтого") And Not dtGrid.Columns(col_K).Name.Contains("Всего") Then
                                    If Decimal.TryParse(dtGrid.Rows(e.RowIndex).Cells(col_K).Value.ToString, val) Then
                                        sum += val
                                    End If
                                End If
                            Next
                            dtGrid.Rows(e.RowIndex).Cells(indexCol).Value = sum
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception ends the recalculation for this change with a message; the edited
            ' value itself has already been stored and stays.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка!")
        End Try
    End Sub
#End Region
End Class
