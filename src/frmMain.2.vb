' Form event handlers that run the report workflow. They confirm the period, recompute sums, run
' the check chosen by номерГЛР_безООПТ, and then either show the error log or build the transfer
' file; other handlers cover import, folder opening and closing. The check routines share one
' pattern: query the OleDb database for rows that break a rule, restart fileErrors with a
' separator, then append a time stamp, a header per forestry or subject, and one message per
' offending row. They pass results through the shared isDirty flag. Each check resets it and sets
' it on the first finding, and handlers read it afterwards, so the check must run before isDirty
' is tested.
Imports _0_ГЛР_DORRERA_24.mdlOption
Imports System.Data.OleDb
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Export handler. Only when the selected check leaves isDirty False and isKolLes is False is
    ''' the transfer file built from the texts of the three combo boxes.
    ''' </summary>
    Private Sub btn_Пересылка_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Пересылка.Click
        Try
            'Выводим сообщение о выбранной дате отчёта. При отрицательном ответе выходим из обработки события.
            If MsgBox("Выбранная дата отчёта: " & vbNewLine _
                      & cmbox_ПериодОтчета.Text.ToString & "." & vbNewLine _
                      & vbNewLine _
                      & "Если дата отчёта выбрана верно, нажмите ДА." _
                      & vbNewLine & "Для изменения даты отчёта нажмите НЕТ.", MsgBoxStyle.YesNo, "Период отчёта") = MsgBoxResult.No Then Exit Sub

            ' Sums are recomputed and extra rows removed before checking, so the control queries
            ' read the updated tables.
            m_ПересчитатьСуммы()
            n_УдалитьЛишнее()

            ' At most one of these matches because the values differ. For any other value no check
            ' runs here, and isDirty keeps whatever an earlier call left in it.
            If номерГЛР_безООПТ = "1" Then n_Контроль_1()
            If номерГЛР_безООПТ = "12" Then n_Контроль_12()
            If номерГЛР_безООПТ = "13" Then n_Контроль_13()

            If isDirty Then 'выводим сообщение о наличии ошибок и не создаём файл пересылки.
                ' n_strMsq supplies the text shown under the fixed prompt. On this path no
                ' transfer file is created.
                Dim _strErr = n_strMsq()
                MsgBox("Исправьте ошибки для получения транспортного файла." & vbCrLf & _strErr, vbOKOnly, "Ошибки!!!")
                ' The log is copied to a fixed name beside the executable after any earlier copy
                ' is deleted, and that copy is opened with the program associated with .txt files.
                Dim spFileErr As String = Application.StartupPath & "\ПротоколКонтроля.txt"
                If File.Exists(spFileErr) Then Kill(spFileErr)
                FileCopy(fileErrors, spFileErr)
                If File.Exists(spFileErr) Then
                    Process.Start(spFileErr)
                Else
                    MsgBox("Очень странно: ошибки есть, а файла ПротоколКонтроля.txt нет. Вы ничего не делали?")
                End If
                Exit Sub
            End If

            ' When isKolLes is True, the handler ends without a transfer file and without a
            ' message.
            If isKolLes = False Then
                'Создаём файл пересылки
                СоздатьПересФайл(cmbox_СубъектРФ.Text.ToString, cmbox_Лесничество.Text.ToString, cmbox_ПериодОтчета.Text.ToString)
            End If

        Catch ex As System.Exception
            MsgBox(ex.Message, vbOKOnly + vbExclamation, "Ошибки")
        Finally
            ' Every exception in this handler ends it with a message. The cursor is still
            ' restored here.
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, it is wired to btn_Ввод.Click. Each click opens a new, non-modal
    ''' frmContracts with modeForm 0, so repeated clicks open several windows.
    ''' </summary>
    Private Sub btn_Дог24ОИП_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Ввод.Click
        Dim f = New frmContracts
        f.modeForm = 0
        f.Show()
    End Sub

    Private Sub btn_ДогСервитут_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btn_ДогИзыск_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btn_Выход_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Выход.Click
        Close()
    End Sub

    Private Sub btn_Итоги_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Errors are swallowed so that closing always proceeds; a failing step skips the steps after
    ''' it, for example a failed recalculation leaves the log file and the database untouched.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            m_ПересчитатьСуммы()
            deleteFileTXT(fileErrors)
            СжатьБазу()
        Catch ex As Exception
        End Try

    End Sub


    Private Sub btn_Импорт_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub btn_Импорт_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Импорт.Click
        Me.Cursor = Cursors.WaitCursor
        ' isSub is cleared before the import. IIf evaluates both of its arguments, so the forestry
        ' combo's SelectedValue is read even when "(Все)" is shown and must not be Nothing.
        isSub = False
        ИмпортБД(cmbox_СубъектРФ.SelectedValue.ToString, IIf(cmbox_Лесничество.Text = "(Все)", "*", cmbox_Лесничество.SelectedValue.ToString))
        n_УдалитьЛишнее()
        ' Subject totals are recomputed only when the selected forestry value is "*". This test
        ' reads SelectedValue, while the import argument above tests the displayed text.
        If cmbox_Лесничество.SelectedValue.ToString = "*" Then
            ПересчитатьСубъект(cmbox_СубъектРФ.SelectedValue.ToString)
            ПересчитатьСубъектИные(cmbox_СубъектРФ.SelectedValue.ToString)
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Passes the button's Tag, converted to Integer, to m_OpenFolder. An empty returned string
    ''' means nothing to report; any other text is shown as an error.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim _strErr = m_OpenFolder(CInt(sender.Tag))
        If _strErr = "" Then Exit Sub
        MsgBox(_strErr, vbOKOnly + vbExclamation, "Ошибки")
    End Sub

    ''' <summary>
    ''' Same pattern as Button2_Click, using this button's own Tag.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim _strErr = m_OpenFolder(CInt(sender.Tag))
        If _strErr = "" Then Exit Sub
        MsgBox(_strErr, vbOKOnly + vbExclamation, "Ошибки")
    End Sub

    ''' <summary>
    ''' Same pattern as Button2_Click, using this button's own Tag.
    ''' </summary>
    Private Sub Button1_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim _strErr = m_OpenFolder(CInt(sender.Tag))
        If _strErr = "" Then Exit Sub
        MsgBox(_strErr, vbOKOnly + vbExclamation, "Ошибки")
    End Sub

    ''' <summary>
    ''' Runs the check on its own, without recomputing sums or removing rows, and then reports
    ''' through the same protocol copy the export handler uses.
    ''' </summary>
    Private Sub btn_Контроль_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Контроль.Click

        If номерГЛР_безООПТ = "1" Then n_Контроль_1()
        If номерГЛР_безООПТ = "12" Then n_Контроль_12()
        If номерГЛР_безООПТ = "13" Then n_Контроль_13()


        'Выводим результаты контроля. Если ошибки есть, выводим протокол, нет - сообщаем.
        If isDirty Then
            Dim spFileErr As String = Application.StartupPath & "\ПротоколКонтроля.txt"
            If File.Exists(spFileErr) Then Kill(spFileErr)
            FileCopy(fileErrors, spFileErr)
            If File.Exists(spFileErr) Then
                Process.Start(spFileErr)
            Else
                MsgBox("Очень странно: ошибки есть, а файла ПротоколКонтроля.txt нет. Вы ничего не делали?")
            End If
        Else
            MsgBox("Ошибок нет или разница не больше допустимого расхождения.")
        End If

    End Sub

    ''' <summary>
    ''' Sets isSub to True when any Вход row for the given subject has forestry code "*". When no
    ''' rows match, or none has "*", isSub stays False.
    ''' </summary>
    Private Sub n_ПринадлежностьСуб(ByVal codeSuj As String)
        Using db As New OleDbConnection(String.Format(strConnBD, strBD))

            db.Open()

            Dim cmd_15 As New OleDbCommand("SELECT Вход.КодСубъектаРФ, Вход.КодЛесничества " _
                                                    & "FROM Вход " _
                                                    & "WHERE (((Вход.КодСубъектаРФ)=?));", db)
            ' OleDb binds "?" parameters by position, so the name is only a label. A Nothing code
            ' is sent as an empty string.
            cmd_15.Parameters.AddWithValue("@КодСубъектаРФ", If(codeSuj, ""))
            Dim dr15 As OleDbDataReader = cmd_15.ExecuteReader

            isSub = False
            While (dr15.Read)
                ' Reading continues after a match; inside the loop the flag can only move from
                ' False to True.
                If dr15(1) = "*" Then isSub = True
            End While
            dr15.Close()
            db.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Reports rows of Данные_15ГЛР whose ОбъёмВыполнение minus ОбъёмВыполнениеЛица is negative,
    ''' for activity kinds whose Доступ is nonzero. For example, 10 against 12 gives Разница −2 and
    ''' one log line with that row's code and trimmed name.
    ''' </summary>
    Private Sub n_Контроль_15()
        Dim tabPartName As String
        Dim errorString As String
        Using db As New OleDbConnection(String.Format(strConnBD, strBD))
            db.Open()
            tabPartName = ""
            errorString = "В строке {0} '{1}' графа 'Годовой объем мероприятий, выполненный, ВСЕГО' больше графы 'Годовой объем мероприятий, выполненный в том числе лицами, использующими леса '."
            Dim cmd_15 As New OleDbCommand("SELECT SL.НаименованиеЛесничества, SP.КодСтроки, " _
                                           & "Trim([Наименование]) AS NStr, " _
                                           & "[ОбъёмВыполнение]-[ОбъёмВыполнениеЛица] AS Разница, " _
                                           & "D_15.ОбъёмВыполнение, D_15.ОбъёмВыполнениеЛица " _
                                           & "FROM Сп_ВидыМероприятий_15 AS SP INNER JOIN " _
                                           & "(Данные_15ГЛР AS D_15 INNER JOIN Словарь_Лесничеств AS SL ON " _
                                           & "(D_15.КодСубъектаРФ = SL.КодСубъектаРФ) AND (D_15.КодЛесничества = SL.КодЛесничества)) " _
                                           & "ON SP.КодВидыМероприятий = D_15.КодВидыМероприятий " _
                                           & "WHERE ((([ОбъёмВыполнение]-[ОбъёмВыполнениеЛица])<0) AND ((SP.[Доступ])<>0)) " _
                                           & "ORDER BY SL.НаименованиеЛесничества, SP.КодСтроки;", db)

            Dim dr_15 As OleDbDataReader = cmd_15.ExecuteReader

            ' When a log already exists, each running Notepad process whose window shows the log
            ' file is ended.
            If File.Exists(fileErrors) Then
                For Each pr_oldTXT As Process In Process.GetProcessesByName("notepad")
                    If pr_oldTXT.MainWindowTitle.Contains(Path.GetFileNameWithoutExtension(fileErrors)) Then pr_oldTXT.Kill()
                Next
            End If

            ' "-".PadLeft(30) yields 29 spaces followed by one dash. This is the only write with
            ' False as its last argument; every later write in this routine passes True.
            WriterTXT(fileErrors, "-".PadLeft(30), False)
            ' Reset before reading, so the flag reflects only this run; it turns True after the
            ' first offending row is written.
            isDirty = False
            While (dr_15.Read)
                If isDirty = False Then
                    ' The time stamp is written once, before the first error found. "HH" is a
                    ' 24-hour hour, so 15:05:09 is written as 15:05:09.
                    WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                End If

                ' Rows arrive sorted by forestry name, so comparing each name with the previous
                ' one writes a blank line and an upper-cased header once per forestry.
                If tabPartName <> dr_15(0).ToString Then
                    tabPartName = dr_15(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, dr_15(0).ToString.ToUpper, True)
                End If
                WriterTXT(fileErrors, String.Format(errorString, dr_15(1).ToString, dr_15(2).ToString), True)
                isDirty = True
            End While
            dr_15.Close()
        End Using
        ' Among the checks in this file, this is the only one that opens the log itself when
        ' errors exist.
        If isDirty Then
            If File.Exists(fileErrors) Then
                Process.Start(fileErrors)
            Else
                MsgBox("Очень странно: ошибки есть, а файла ПротоколОшибок.txt нет. Вы ничего не делали?")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists Данные_9ГЛР rows where exactly one of ДревесинаГа and Древесина is zero, grouped by
    ''' forestry and ordered by right-of-use code. It sets isDirty but leaves showing the log to its
    ''' caller.
    ''' </summary>
    Private Sub n_Контроль_9()
        Dim tabPartName As String
        Dim errorString As String

        Using db As New OleDbConnection(String.Format(strConnBD, strBD))
            db.Open()
            tabPartName = ""
            errorString = "В строке  '{0}' не заполнена графа 'Заготовка древесины, {1}'."
            Dim cmd_9 As New OleDbCommand("SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сп_ВидПраваПользования.ВидПраваПользования, " _
                                          & "Данные_9ГЛР.ДревесинаГа, Данные_9ГЛР.Древесина " _
                                          & "FROM Сп_ВидПраваПользования INNER JOIN (Данные_9ГЛР INNER JOIN Словарь_Лесничеств ON " _
                                          & "(Данные_9ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " _
                                          & "AND (Данные_9ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) " _
                                          & "ON Сп_ВидПраваПользования.КодВидПраваПользования = Данные_9ГЛР.КодВидПраваПользования " _
                                          & "WHERE (((Данные_9ГЛР.ДревесинаГа)=0) AND ((Данные_9ГЛР.Древесина)<>0)) OR (((Данные_9ГЛР.ДревесинаГа)<>0) " _
                                          & "AND ((Данные_9ГЛР.Древесина)=0)) " _
                                          & "order by Словарь_Лесничеств.НаименованиеЛесничества, Данные_9ГЛР.КодВидПраваПользования ;", db)
            Dim dr_9 As OleDbDataReader = cmd_9.ExecuteReader

            If File.Exists(fileErrors) Then
                For Each pr_oldTXT As Process In Process.GetProcessesByName("notepad")
                    If pr_oldTXT.MainWindowTitle.Contains(Path.GetFileNameWithoutExtension(fileErrors)) Then pr_oldTXT.Kill()
                Next
            End If

            ' Same log restart, flag reset and header logic as n_Контроль_15.
            WriterTXT(fileErrors, "-".PadLeft(30), False)
            isDirty = False

            While (dr_9.Read)
                If isDirty = False Then
                    WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                End If

                If tabPartName <> dr_9(0).ToString Then
                    tabPartName = dr_9(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, dr_9(0).ToString.ToUpper, True)
                End If
                ' Column 3 is Древесина. ДревесинаГа 5 with Древесина 0 names the volume ("объём")
                ' as missing, while ДревесинаГа 0 with Древесина 120 names the area ("площадь").
                WriterTXT(fileErrors, String.Format(errorString, dr_9(1).ToString, IIf(dr_9(3) = 0, "объём", "площадь")), True)
                isDirty = True
            End While

            dr_9.Close()
        End Using

    End Sub


    ''' <summary>
    ''' Checks subject-level data in two passes and writes all findings into one log. The first pass
    ''' compares form row 15 with rows 16–20 for each land-category column; the second compares rows
    ''' 30 and 31 with row 32 for two columns.
    ''' </summary>
    Private Sub n_Контроль_1_суб()
        ' Keys are column names of Данные_1ГЛР_суб that are substituted for {0} in the queries;
        ' values are the captions printed in the messages.
        Dim dicDetail As New Dictionary(Of String, String) From {
            {"ЛЗПокрытые", "Покрытые, всего, тыс.га"},
            {"ЛЗПокрытыеЛесКультуры", "в т.ч. лесные культуры, тыс.га"},
            {"ЛЗННесомкнувшиеся", "несомкнувшиеся лесные культуры, тыс.га"},
            {"ЛЗНПитомники", "питомники и лесные плантации, тыс.га"},
            {"ЛЗНРедины", "естественные редины, тыс.га"},
            {"ЛЗВГари", "гари, тыс.га"},
            {"ЛЗВПогибшие", "погибшие лесные насаждения, тыс.га"},
            {"ЛЗВВырубки", "вырубки, тыс.га"},
            {"ЛЗВПрогалины", "прогалины, пустыри, тыс.га"},
            {"НЗПашни", "пашни, тыс.га"},
            {"НЗСенокосы", "сенокосы, тыс.га"},
            {"НЗПастбища", "пастбища, тыс.га"},
            {"НЗВоды", "воды, тыс.га"},
            {"НЗСады", "сады, тутовники, ягодники, тыс.га"},
            {"НЗДороги", "дороги, просеки, тыс.га"},
            {"НЗУсадьбы", "усадьбы, объекты переработки, тыс.га"},
            {"НЗБолота", "болота, тыс.га"},
            {"НЗПески", "пески, тыс.га"},
            {"НЗЛедники", "ледники, тыс.га"},
            {"НЗПрочие", "прочие земли, тыс.га"}
           }

        Dim dic_15 As New Dictionary(Of String, String) From {
            {"ОбщаяПлощадьЛесов", "Общая площадь лесов, тыс.га"},
            {"ЛЗПокрытые", "Покрытые, всего, тыс.га"}
         }

        Using db As New OleDbConnection(String.Format(strConnBD, strBD))
            db.Open()

            ' tabPartName persists across every query in both passes, so a subject's header is
            ' repeated only when another subject's rows came in between.
            Dim tabPartName As String = ""
            codeSub = ""

            Dim sqlQuery As String
            ' Column "50" sums codes 50–54: that IIf has no false part, so other rows yield Null,
            ' which Sum skips. Column "23" sums code 23, and HAVING keeps subjects where the two
            ' differ at all. For example, 100.0 for code 23 against 98.5 for codes 50–54 differs
            ' by 1.5 and produces one message.
            Dim sqlString As String = "SELECT SL.НаименованиеСубъектаРФ, " _
                                          & "Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}])) AS 50, " _
                                          & "Sum(IIf([КодЦН]='23',[{0}],0)) AS 23 " _
                                          & "FROM Данные_1ГЛР_суб as D1 INNER JOIN Словарь_СубъектовРФ as SL ON D1.КодСубъектаРФ = SL.КодСубъектаРФ " _
                                          & "GROUP BY SL.НаименованиеСубъектаРФ " _
                                          & " HAVING (((Sum(IIf([КодЦН]='23',[{0}],0))-Sum(IIf([КодЦН]='51' Or [КодЦН]='52' Or [КодЦН]='53' Or [КодЦН]='54' Or [КодЦН]='50',[{0}],0)))<>0));"


            ' The placeholder order differs from the column order: {1} takes reader column 1
            ' (codes 50–54) and {2} takes column 2 (code 23).
            Dim errorString As String = "В графе '{0}' строка 15 ({2} га) НЕ РАВНА сумме строк 16-20 ({1} га)."
            Dim cmd_15 As New OleDbCommand
            Dim dr15 As OleDbDataReader

            If File.Exists(fileErrors) Then
                For Each pr_oldTXT As Process In Process.GetProcessesByName("notepad")
                    If pr_oldTXT.MainWindowTitle.Contains(Path.GetFileNameWithoutExtension(fileErrors)) Then pr_oldTXT.Kill()
                Next
            End If

            WriterTXT(fileErrors, "-".PadLeft(30), False)
            ' Reset once for both passes, so the flag ends True if either pass found anything.
            isDirty = False

            For Each item In dicDetail
                'Первая проверка. Корректность суммы строк 16-20.
                sqlQuery = String.Format(sqlString, item.Key)
                cmd_15 = New OleDbCommand(sqlQuery, db)
                dr15 = cmd_15.ExecuteReader

                While (dr15.Read)
                    If isDirty = False Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    If tabPartName <> dr15(0).ToString Then
                        tabPartName = dr15(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, dr15(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(errorString, item.Value, dr15(1).ToString, dr15(2).ToString), True)
                    isDirty = True
                End While
                dr15.Close()
            Next

            'Вторая проверка
            Dim dicNewSum As New Dictionary(Of String, String) From {
                {"44", "30"},
                {"42", "31"}
            }

            ' The two query texts are identical and only the message templates in dicErrorNote
            ' differ in wording. {0} is the column and {1} the compared code, 44 or 42.
            Dim dicSQLString = New String() {"SELECT Sl.НаименованиеСубъектаРФ, Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " _
                       & "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " _
                       & "FROM Данные_1ГЛР_суб as D1 INNER JOIN Словарь_СубъектовРФ as SL ON D1.КодСубъектаРФ = SL.КодСубъектаРФ " _
                       & "GROUP BY Sl.НаименованиеСубъектаРФ " _
                       & "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));",
                        "SELECT Sl.НаименованиеСубъектаРФ, Sum(IIf([КодЦН]='43',[{0}],0)) AS 43, " _
                       & "Sum(IIf([КодЦН]='{1}',[{0}],0)) AS 42 " _
                       & "FROM Данные_1ГЛР_суб as D1 INNER JOIN Словарь_СубъектовРФ as SL ON D1.КодСубъектаРФ = SL.КодСубъектаРФ " _
                       & "GROUP BY Sl.НаименованиеСубъектаРФ " _
                       & "HAVING (((Sum(IIf([КодЦН]='43',[{0}],0))-Sum(IIf([КодЦН]='{1}',[{0}],0)))<0));"
                                 }

            Dim dicErrorNote = New String() {
                                            "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строки 32 ({1} га).",
                                            "В графе '{0}' строка {3} ({2} га) должна быть МЕНЬШЕ или РАВНА строке 32 ({1} га)."
                                           }

            ' index pairs the n-th dicNewSum entry with the n-th query and message, following the
            ' dictionary's enumeration order.
            Dim index As Integer = 0
            For Each item1 In dicNewSum
                For Each item2 In dic_15
                    ' sqlString is overwritten here. Each query flags subjects whose code 43 sum
                    ' is below the compared code's sum. For example, code 43 at 50 and code 44 at
                    ' 60 gives −10 and is reported as row 30 (60 га) exceeding row 32 (50 га).
                    sqlString = String.Format(dicSQLString(index), item2.Key, item1.Key)
                    cmd_15 = New OleDbCommand(sqlString, db)
                    dr15 = cmd_15.ExecuteReader
                    While (dr15.Read)
                        If isDirty = False Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        If tabPartName <> dr15(0).ToString Then
                            tabPartName = dr15(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, dr15(0).ToString.ToUpper, True)
                        End If
                        ' {3} is the dictionary value (30 or 31) printed as the row number, {1} is
                        ' the code 43 sum, and {2} is the compared code's sum.
                        WriterTXT(fileErrors, String.Format(dicErrorNote(index), item2.Value, dr15(1).ToString, dr15(2).ToString, item1.Value), True)
                        isDirty = True
                    End While
                    dr15.Close()
                Next
                index += 1
            Next
        End Using

    End Sub

End Class
