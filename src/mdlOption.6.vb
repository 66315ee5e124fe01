' Imports forestry or region-level data from each file in the Загрузка folder whose name ends in
' ".mdb" into the working database, and keeps the main form's subject, forestry and period
' controls matched to the current choice. ИмпортБД checks each file with ПроверкаБД. That check
' hands back the file's version and sets the shared isSub flag, which decides whether the "суб"
' tables are copied. Rows are read into a per-file DataSet and then replace the matching rows of
' the working database inside one transaction per file, with a protocol text file logging each
' file. m_ДоступнФормы locks or unlocks the choice controls, and m_ОбновлениеСписковСубЛесн
' rebinds the combo boxes to filtered dictionary views.
Imports System.Data.OleDb
Imports System.IO
Partial Module mdlOption
    ''' <summary>
    ''' Imports for a subject and a forestry code, where "*" means every forestry of the subject.
    ''' Each file gets its own transaction, so a failure rolls back only the file being written,
    ''' while files already done stay committed. Every exit, including each Exit Sub, passes through
    ''' the Finally block, which shows the result and opens the protocol.
    ''' </summary>
    Sub ИмпортБД(ByVal codeSub As String, codeLesn As String)
        Dim isError As Boolean = False
        Dim strError As String = ""
        ' The list is built once before the file loop. A table added for one file is also read
        ' for the files after it, except the "суб" tables, which are dropped for a forestry file.
        Dim TableArrA As New List(Of String) From {"Данные_" + номерГЛР_безООПТ + "ГЛР"}
        Dim codeSubBD As String = ""
        Dim codeLesBD As String = ""
        ' Template for the SELECT and DELETE statements, with {0} later filled by a table name.
        ' Single quotes in the codes are doubled so they stay inside the SQL literals. With
        ' codeLesn "*" only the subject is matched, e.g. codeSub 50 gives FROM {0} WHERE
        ' КодСубъектаРФ='50'.
        Dim wh_sub As String = "FROM {0} WHERE КодСубъектаРФ='" & Replace(codeSub, "'", "''") & "'" +
            IIf(codeLesn = "*", "", " AND КодЛесничества ='" & Replace(codeLesn, "'", "''") & "'")
        ' Subject-only filter used for the "суб" tables, which ignore the chosen forestry.
        Dim wh_sub2 As String = "FROM {0} WHERE КодСубъектаРФ='" & Replace(codeSub, "'", "''") & "'"
        Dim txn As OleDbTransaction
        ' Connection to the working database strBD; it is opened and closed once per file around
        ' that file's write transaction.
        Dim conn_Get As New OleDbConnection(String.Format(strConnBD, strBD))
        Dim CntRecord As Integer = 0
        Dim CntLoad As Integer = 0
        Dim version_Imp As String = ""
        Dim WhSub As String
        Try
            ' EndsWith is case-sensitive here, so only names ending exactly in ".mdb" are taken; a
            ' missing folder throws and reaches the outer Catch.
            Dim filePaths = Directory.EnumerateFiles(Application.StartupPath + "\Загрузка") _
.Select(Function(file) file).Where(Function(file) file.ToString.EndsWith(".mdb")).ToList

            WriterTXT(fileProtocol, "", False)
            ' With no files the sub leaves at once; Finally then sees both counters at zero and
            ' shows this message.
            If filePaths.Count = 0 Then
                strError = "В папке Загрузка нет БД для импорта."
                Exit Sub
            End If

            For Each nameBaseDB As String In filePaths
                ' Both counters are reset for each file, so the Finally block judges only the last
                ' file handled.
                CntRecord = 0
                CntLoad = 0
                ' Stops the whole run, not just this file, when the exact path text equals the
                ' working database's path.
                If strBD = nameBaseDB Then
                    strError = "Вы пытаетесь загрузить базу из самой в себя"
                    Exit Sub
                End If

                ' The check also sets codeLesBD, version_Imp and isSub for this file.
                strError = ПроверкаБД(nameBaseDB, codeSub, codeLesBD, version_Imp)

                ' A file failing the checks is logged and skipped, and the loop goes on with the
                ' next file.
                If strError.Length > 0 Then
                    WriterTXT(fileProtocol, strError, True)
                    Continue For
                End If

                ' One DataTable per name in TableArrA, looked up by table name in the write phase
                ' below.
                Dim ds_imp As New DataSet
                If номерГЛР = "14" And Not TableArrA.Contains("Данные_14ГЛР_Плюс") Then TableArrA.Add("Данные_14ГЛР_Плюс")

                If isSub Then
                    If номерГЛР = "1" And Not TableArrA.Contains("Данные_1ГЛР_суб") Then TableArrA.Add("Данные_1ГЛР_суб")
                    If номерГЛР = "12" And Not TableArrA.Contains("Данные_12ГЛР_суб") Then TableArrA.Add("Данные_12ГЛР_суб")
                    If номерГЛР = "13" And Not TableArrA.Contains("Данные_13ГЛР_суб") Then TableArrA.Add("Данные_13ГЛР_суб")
                Else
                    TableArrA.Remove("Данные_1ГЛР_суб")
                    TableArrA.Remove("Данные_12ГЛР_суб")
                    TableArrA.Remove("Данные_13ГЛР_суб")
                End If
                Using conn_Imp As New OleDbConnection(String.Format(strConnBD, nameBaseDB))
                    conn_Imp.Open()
                    For Each nameTable As String In TableArrA
                        WhSub = If(Right(nameTable, 3) = "суб", wh_sub2, wh_sub)
                        Using cmd As New OleDbDataAdapter(String.Format("SELECT * " & WhSub, nameTable), conn_Imp)
                            Dim dt As New DataTable(nameTable)
                            ' The column types inferred by Fill decide the per-type conversions in
                            ' the INSERT loop.
                            cmd.Fill(dt)
                            If ds_imp.Tables.Contains(nameTable) Then
                                ds.Tables.Remove(nameTable)
                            End If

                            ds_imp.Tables.Add(dt)
                        End Using
                    Next
                End Using

                ' Each file gets a header block in the protocol: separator, timestamp, action with
                ' the ГЛР number and the ООПТ suffix when set, and the source path.
                WriterTXT(fileProtocol, "".PadLeft(90, "-"c), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "c), DateAndTime.Now.ToString("yyyy.MM.dd HH:mm")), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "c), "Импорт информации из " + номерГЛР_безООПТ & "-ГЛР" & IIf(ООПТ_МО_Или_Нет = "", "", "_" & ООПТ_МО_Или_Нет)), True)
                WriterTXT(fileProtocol, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "c), nameBaseDB), True)

                conn_Get.Open()
                ' Every DELETE and INSERT of this file runs in this one transaction, so the file
                ' is either fully replaced or, after the rollback below, left as it was.
                txn = conn_Get.BeginTransaction
                Try
                    Dim Cmd As New OleDbCommand
                    'создаем команду из подключения
                    Cmd.Connection = conn_Get
                    ' OLE DB refuses to execute a command on a connection with a pending local
                    ' transaction unless the command carries that transaction.
                    Cmd.Transaction = txn
                    Using Cmd
                    With Cmd

                        Dim Col1 As List(Of String)
                        Dim Col2 As List(Of String)

                        For Each nmTable As String In TableArrA
                            Col1 = ds_imp.Tables(nmTable).Columns.Cast(Of DataColumn)().[Select](Function(col) col.ColumnName).ToList()
                            ' Col1 keeps the real names for the bracketed INSERT column list; Col2
                            ' strips spaces so the names can serve as parameter names, e.g. "Код
                            ' Лесн" becomes @КодЛесн.
                            Col2 = ds_imp.Tables(nmTable).Columns.Cast(Of DataColumn)().[Select](Function(col) col.ColumnName.Replace(" ", "")).ToList()
                            WhSub = If(Right(nmTable, 3) = "суб", wh_sub2, wh_sub)
                            If Right(nmTable, 3) <> "суб" Then
                                ' Only forestries that actually occur in the imported rows are
                                ' deleted, each within the subject and forestry filter. Forestries
                                ' absent from the file keep their old rows, and an empty table
                                ' deletes nothing.
                                Dim dtt = ds_imp.Tables(nmTable).AsEnumerable.Select(Function(row) row.Field(Of String)("КодЛесничества")).Distinct.ToList

                                For Each codeLesn2 As String In dtt 'ВТОРАЯ ЭТАПНАЯ ПРОВЕРКА ПО ЛЕСНИЧЕСТВУ
                                    .CommandText = String.Format("DELETE " & WhSub & " AND КодЛесничества='" & Replace(codeLesn2, "'", "''") & "'", nmTable)
                                    .ExecuteNonQuery()
                                Next
                            Else
                                ' DELETE ТАБЛИЦЫ
                                .CommandText = String.Format("DELETE " & WhSub, nmTable)
                                ' A "суб" table is replaced for the whole subject at once, not
                                ' forestry by forestry.
                                .ExecuteNonQuery()

                            End If
                            ' ДАЛЕЕ ВСТАВЛЯЕМ ЗАПИСИ из dataBD. 
                            .CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})",
                                                            nmTable,
                                                            "[" & String.Join("],[", Col1) & "]",
                                                            "@" & String.Join(",@", Col2))

                            ' CntRecord grows by the whole table before any row is written, so an
                            ' exception partway leaves CntLoad below it. For example, 10 rows
                            ' failing on the fourth give 3 of 10, which Finally reports as a
                            ' cancelled import.
                            CntRecord += ds_imp.Tables(nmTable).Rows.Count
                            For zap As Integer = 0 To ds_imp.Tables(nmTable).Rows.Count - 1
                                ' The command is reused for every row, so its parameters are
                                ' rebuilt in column order. OLE DB binds parameters by position,
                                ' not by their @ names, so this order must match the column list.
                                .Parameters.Clear()

                                For s As Integer = 0 To Col1.Count - 1
                                    ' For ГЛР 9 files of version 1.0 or 1.1, target columns 14 to
                                    ' 19 read shifted source positions: column 14 gets source
                                    ' column 19, and columns 15 to 19 get source columns 14 to 18.
                                    ' A value whose text is False or True passes unchanged; any
                                    ' other passes as text.
                                    If {"1.0", "1.1"}.Contains(version_Imp) And (s > 13 And s < 20) And номерГЛР = "9" Then
                                        If s = 14 Then 'КОЛЛИЗИЯ ИЗ-ЗА СВОЙСТВ ЯЧЕЕК ИСХОДНОЙ ТАБЛИЦЫ В ИСХ И НАз ВЕРСИИ
                                            .Parameters.AddWithValue(Col2(s), IIf({"False", "True"}.Contains(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(19)).ToString), ds_imp.Tables(nmTable).Rows(zap).Item(Col1(19)), ds_imp.Tables(nmTable).Rows(zap).Item(Col1(19)).ToString))
                                        ElseIf s > 14 Then
                                            .Parameters.AddWithValue(Col2(s), IIf({"False", "True"}.Contains(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s - 1)).ToString), ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s - 1)), ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s - 1)).ToString))
                                        End If

                                    ElseIf {"2.0", "2.1"}.Contains(version_Imp) And s = 22 And номерГЛР = "9" Then
                                        ' For version 2.0 or 2.1 files these target columns are
                                        ' written as NULL: column 22 for ГЛР 9, every column past
                                        ' 29 for ГЛР 8, and column 5 for ГЛР 15 and 16.
                                        .Parameters.AddWithValue(Col2(s), DBNull.Value)
                                    ElseIf {"2.0", "2.1"}.Contains(version_Imp) And s > 29 And номерГЛР = "8" Then
                                        .Parameters.AddWithValue(Col2(s), DBNull.Value)
                                    ElseIf {"2.0", "2.1"}.Contains(version_Imp) And s = 5 And номерГЛР = "15" Then
                                        .Parameters.AddWithValue(Col2(s), DBNull.Value)
                                    ElseIf {"2.0", "2.1"}.Contains(version_Imp) And s = 5 And номерГЛР = "16" Then
                                        .Parameters.AddWithValue(Col2(s), DBNull.Value)
                                    Else
                                        ' DBNull has empty text, so a null string column is
                                        ' written as "".
                                        If ds_imp.Tables(nmTable).Columns(Col1(s)).DataType.ToString = "System.String" Then
                                            .Parameters.AddWithValue(Col2.Item(s), IIf(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString = "", "", ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString))
                                        ElseIf ds_imp.Tables(nmTable).Columns(Col1(s)).DataType.ToString = "System.DateTime" Then
                                            ' Empty dates and numbers become NULL; non-empty
                                            ' numbers are passed as their text.
                                            .Parameters.AddWithValue(Col2.Item(s), IIf(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString = "", DBNull.Value, ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s))))
                                        ElseIf ds_imp.Tables(nmTable).Columns(Col1(s)).DataType.ToString = "System.Int32" Or ds_imp.Tables(nmTable).Columns(Col1(s)).DataType.ToString = "System.Decimal" Then
                                            .Parameters.AddWithValue(Col2(s), IIf(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString = "", DBNull.Value, ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString))
                                        ElseIf ds_imp.Tables(nmTable).Columns(Col1(s)).DataType.ToString = "System.Boolean" Then
                                            ' An empty boolean is written as False, not NULL.
                                            .Parameters.AddWithValue(Col2.Item(s), IIf(ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString = "", False, ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s))))
                                        Else
                                            .Parameters.AddWithValue(Col2.Item(s), ds_imp.Tables(nmTable).Rows(zap).Item(Col1(s)).ToString)
                                        End If
                                    End If
                                Next
                                .ExecuteNonQuery()
                                ' CntLoad counts only rows whose INSERT returned without an
                                ' exception.
                                CntLoad += 1
                            Next
                        Next
                    End With
                    End Using
                Catch ex As Exception
                    ' The rollback undoes every DELETE and INSERT of this file. Exit Sub then
                    ' skips the remaining files, though Finally still runs.
                    txn.Rollback()
                    conn_Get.Close()
                    strError = "Ошибки во время импорта: " & ex.Message
                    WriterTXT(fileProtocol, strError, True)
                    MsgBox("Ошибка Импорта базы " + номерГЛР + "-ГЛР: " + vbNewLine + ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
                    Exit Sub
                End Try
                ' Reached only when every row of the file was inserted, so the two counts are
                ' equal here.
                WriterTXT(fileProtocol, String.Format("{0}{1}{2} записей из {3}", "ИМПОРТИРОВАНО:", "  ", CntLoad.ToString, CntRecord.ToString), True)

                txn.Commit()
                conn_Get.Close()

            Next

        Catch ex As Exception
            MsgBox("Ошибка Импорта базы " + номерГЛР + "-ГЛР: " + vbNewLine + ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
        Finally
            ' The counts can differ only when the inner Catch aborted a file partway through its
            ' inserts. Otherwise strError is shown if the run set it; the inner Catch sets it too.
            If CntLoad <> CntRecord Then
                MsgBox("Импорт завершен." & vbCr & vbCr &
                       "ВНИМАНИЕ! " & vbCr &
                       "Из-за ошибок в загружаемых данных импорт был отменен. " & vbCr &
                       "Подробности смотрите в ПротоколеЗагрузки.txt",
                       MsgBoxStyle.Information, "Импорт")
            Else
                MsgBox(IIf(strError.Length > 0, strError, "Импорт завершен. Сформирован протокол загрузки."), MsgBoxStyle.Information, "Импорт")
            End If
            ' Opens the protocol with the program associated with its file type.
            If File.Exists(fileProtocol) Then Process.Start(fileProtocol)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" when nameBD passes every check, or else the first failure message. Through ByRef
    ''' it hands back the file's forestry code and version. The shared isSub flag is set only after
    ''' all checks pass, and any exception becomes one generic message.
    ''' </summary>
    Function ПроверкаБД(ByVal nameBD As String, ByVal codeSub As String,
                               ByRef cdLes As String, ByRef version_Imp As String) As String
        Try
            ' cnt starts at the number of required tables and drops by one for each matching table
            ' name, so 0 means all were found; a file with only Вход and Версия leaves 1 and is
            ' rejected.
            Dim arrTables As New List(Of String) From {"Вход", "Версия", "Данные_" + номерГЛР_безООПТ + "ГЛР"}
            Dim cnt As Integer = arrTables.Count
            Using conn_Imp As New OleDbConnection(String.Format(mdlПараметры.strConnBD, nameBD))
                conn_Imp.Open()
                Dim datatbl As DataTable = conn_Imp.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, _
                    Nothing, "TABLE"})

                For row As Integer = 0 To datatbl.Rows.Count - 1
                    For collectIN As Integer = 0 To arrTables.Count - 1
                        If datatbl.Rows(row)("TABLE_NAME").ToString = arrTables(collectIN) Then
                            cnt -= 1
                        End If
                    Next
                Next
                If cnt <> 0 Then
                    Return "База не принадлежит АРМ " + номерГЛР + "-ГЛР или база повреждена."
                End If

                '1ЫЙ УРОВЕНЬ ПРОВЕРКИ БД
                Dim cmdd As New OleDbCommand("SELECT Версия.Версия, Версия.КодБазы, Вход.КодСубъектаРФ, Вход.КодЛесничества FROM Версия, Вход;", conn_Imp)
                Dim dr As OleDbDataReader
                dr = cmdd.ExecuteReader

                While dr.Read
                    ' The file's base code must equal accCodeBase, and accCodeBase must also equal
                    ' the code stored in dict_CodesBD for the current ГЛР number.
                    If accCodeBase <> dr.Item(1).ToString Then
                        Return "Загружаемый файл не является файлом АРМ " + номерГЛР + "-ГЛР." & "->" & dr.Item(1).ToString & "-<"
                    End If
                    Dim ss As String = ""
                    dict_CodesBD.TryGetValue(номерГЛР, ss)
                    If accCodeBase <> ss Then
                        Return "Неправильно настроена база - код базы не соотвествует номеру-ГЛР!"
                    End If
                    version_Imp = dr.Item(0).ToString
                    If codeSub <> dr.Item(2).ToString Then
                        Return "Загружаемый файл принадлежит другому субъекту."
                    End If
                    cdLes = dr.Item(3).ToString
                End While
                dr.Close()


                Dim RowCount As Integer = 0
                ' Only the main data table, plus the Плюс table for ГЛР 14 and the 1ГЛР суб table
                ' for ГЛР 1, count toward the emptiness check.
                Dim TableArrВ As New List(Of String) From {"Данные_" + номерГЛР_безООПТ + "ГЛР"}
                If номерГЛР = "14" Then TableArrВ.Add("Данные_14ГЛР_Плюс")
                If номерГЛР = "1" Then TableArrВ.Add("Данные_1ГЛР_суб")
                For Each TableName As String In TableArrВ
                    ' Count of non-null subject codes over each whole table, not only the chosen
                    ' subject, summed across the tables.
                    cmdd.CommandText = String.Format("SELECT Count(КодСубъектаРФ) AS [Cnt] FROM {0};", TableName)
                    dr = cmdd.ExecuteReader
                    While dr.Read
                        RowCount += dr.Item(0)
                    End While
                    dr.Close()
                Next
                If RowCount = 0 Then
                    Return "Загружаемый файл не содержит информации по выбранной организации."
                End If


                ' Forestry code "*" marks a region-level file and enables the "суб" tables in
                ' ИмпортБД. Any other code sets the flag back to False.
                If cdLes = "*" Then
                    isSub = True
                Else
                    isSub = False
                End If

                Return ""
            End Using
        Catch ex As Exception
            ' Any failure opening or querying the file, such as a missing column, collapses into
            ' this one message without the exception text.
            Return "Ошибка при проверке БД"
        End Try
    End Function
    ''' <summary>
    ''' param1 True means the choice is confirmed: the subject and forestry boxes and the confirm
    ''' button are locked, and the change button and work panels are enabled. False reverses each of
    ''' these.
    ''' </summary>
    Sub m_ДоступнФормы(ByVal param1 As Boolean)
        frmMain.cmbox_СубъектРФ.Enabled = Not param1
        frmMain.cmbox_Лесничество.Enabled = Not param1
        frmMain.btn_Подтвердить.Enabled = Not param1
        frmMain.btn_Изменить.Enabled = param1

        frmMain.Panel_1_Импортировать.Enabled = param1
        frmMain.Panel_2_ВыборБДОИП24.Enabled = param1
        frmMain.Panel_3_ВыборПериодОтчета.Enabled = param1
        frmMain.Panel_7_Перессылка.Enabled = param1
        ' The period box is overwritten only when a non-empty period comes back; otherwise it
        ' keeps its text.
        Dim param3 As String = ВзятьПериодОтчета()
        If Not String.IsNullOrEmpty(param3) Then frmMain.cmbox_ПериодОтчета.Text = param3

        ' "(Все)" stands for the whole subject, so the subject-level entry button is enabled and
        ' the main button is labelled for viewing forestry data.
        If frmMain.cmbox_Лесничество.Text = "(Все)" Then
            frmMain.btn_Ввод_суб.Enabled = True
            frmMain.btn_Ввод.Text = "Просмотр данных лесничеств"
        Else
            frmMain.btn_Ввод_суб.Enabled = False
            frmMain.btn_Ввод.Text = "Ввод и редактирование данных лесничеств"
        End If
    End Sub
    ''' <summary>
    ''' Mode 0 rebinds the subject and period lists as well; any other Mode refreshes only the
    ''' forestry list. modeForm 0 uses Словарь_Лесничеств_БезВсе, 2 uses Словарь_Лесничеств_Все, and
    ''' anything else uses Словарь_Лесничеств. Each table has one shared DefaultView, so these
    ''' filters also affect any other control bound to it.
    ''' </summary>
    Sub m_ОбновлениеСписковСубЛесн(ByRef cmbox_СубъектРФ As ComboBox, ByRef cmbox_Лесничество As ComboBox,
                               ByRef cmbox_ПериодОтчета As ComboBox,
                               Optional ByVal Mode As Integer = 0,
                               Optional ByVal modeForm As Integer = 4)
        Try
            Dim dv As DataView
            If Mode = 0 Then
                dv = ds.Tables("Словарь_СубъектовРФ").DefaultView
                With cmbox_СубъектРФ
                    dv.RowFilter = ""
                    .DisplayMember = "НаименованиеСубъектаРФ"
                    .ValueMember = "КодСубъектаРФ"
                    ' A set КодСубъекта narrows the subject list to that one subject; otherwise
                    ' all are listed and the first is selected.
                    If КодСубъекта <> "" Then
                        dv.RowFilter = "КодСубъектаРФ='" & КодСубъекта & "'"
                    End If
                    .DataSource = dv
                    .SelectedIndex = 0
                End With

                dv = ds.Tables("Сл_Период").DefaultView
                With cmbox_ПериодОтчета
                    dv.RowFilter = ""
                    .ValueMember = "ДатаПереода"
                    .DisplayMember = "ДатаПереода"
                    .DataSource = dv
                End With
            End If

            If modeForm = 0 Then
                dv = ds.Tables("Словарь_Лесничеств_БезВсе").DefaultView
            ElseIf modeForm = 2 Then
                dv = ds.Tables("Словарь_Лесничеств_Все").DefaultView
            Else
                dv = ds.Tables("Словарь_Лесничеств").DefaultView
            End If

            With cmbox_Лесничество
                ' The subject comes from КодСубъекта when set, otherwise from the first field of
                ' the selected subject row, so the subject box must already hold a selection.
                Dim rowfilt As String = "КодСубъектаРФ='" &
                                        IIf(КодСубъекта <> "", КодСубъекта, cmbox_СубъектРФ.SelectedItem(0)) & "'"
                ' A specific forestry code narrows the list to that forestry. With "*" or no code,
                ' subject '00' rows are also let through, e.g. КодСубъектаРФ='50' OR
                ' КодСубъектаРФ='00'.
                If КодЛесничества <> "" And КодЛесничества <> "*" Then
                    rowfilt &= " AND КодЛесничества='" & КодЛесничества & "'"
                End If
                If КодЛесничества = "*" Or КодЛесничества = "" Then
                    rowfilt &= " OR КодСубъектаРФ='00'"
                End If
                dv.RowFilter = rowfilt
                .DataSource = dv
                .DisplayMember = "НаименованиеЛесничества"
                .ValueMember = "КодЛесничества"
                dv.Sort = "НаименованиеЛесничества"
                ' When the filter leaves no rows, setting index 0 throws, and the Catch below
                ' shows the list error.
                .SelectedIndex = 0
            End With

        Catch ex As Exception
            MsgBox("Ошибка при заполнении списков Словарь_СубъектовРФ.mdb" + " - ОбновлениеСписковСубЛесн", MsgBoxStyle.Exclamation, "Oшибка")
        End Try

    End Sub

End Module
