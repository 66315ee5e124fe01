' Checks form 17 data and handles several of the form's buttons. n_Контроль_17 finds rows whose
' leased general-use figure exceeds the general-use total and writes them to the error log file,
' grouped under each forestry unit's name. Before rewriting the log, any Notepad window showing it
' is closed. The shared isDirty flag makes the timestamp appear only before the first error row.
' The import button picks an import routine by the current report number.
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    'приемка
#Region "Контроли 17"


    Private Sub n_Контроль_17()

        Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            conn.Open()

            Dim vLes As String = ""
            ' {0} gets the road type name, {1} АрендаОП and {2} ВсегоОП; for example ВсегоОП 5 and
            ' АрендаОП 7 give a line saying 7 is greater than 5.
            Dim msgErr As String = "В строке  '{0}' графа 'Общего пользования, в т.ч. на лесных участках, {1}' БОЛЬШЕ графы 'Общего пользования, всего, {2}'."

            ' Selects only rows where ВсегоОП is less than АрендаОП, matching the forestry
            ' dictionary on both forestry code and subject code.
            Dim cmdSQL As New OleDb.OleDbCommand("SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сп_ТипДороги_17.Наименование, Данные_17ГЛР.ВсегоОП, Данные_17ГЛР.АрендаОП FROM (Сп_ТипДороги_17 INNER JOIN Данные_17ГЛР ON Сп_ТипДороги_17.КодТипаДороги = Данные_17ГЛР.КодТипаДороги) INNER JOIN Словарь_Лесничеств ON (Данные_17ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_17ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) WHERE (((Данные_17ГЛР.ВсегоОП)<[Данные_17ГЛР].[АрендаОП])) ORDER BY Словарь_Лесничеств.НаименованиеЛесничества, Данные_17ГЛР.КодТипаДороги;", conn)

            Dim readerSQL As OleDb.OleDbDataReader = cmdSQL.ExecuteReader

            '.3 закрываем блокнот, если он открыт
            If File.Exists(fileErrors) Then
                ' Kills the Notepad processes whose window title shows the error log file, so
                ' the log file can be rewritten. This happens only when the log file already
                ' exists.
                Dim process() = System.Diagnostics.Process.GetProcessesByName("notepad")
                For Each p In process
                    If p.MainWindowTitle.Contains(Path.GetFileNameWithoutExtension(fileErrors)) Then
                        p.Kill()
                    End If
                Next
            End If
            '/3

            WriterTXT(fileErrors, "-".PadLeft(30), False)
            ' isDirty stays False until the first error row is written, so a clean check leaves
            ' only the padded line (29 spaces and a dash) in the log.
            isDirty = False

            '---------------
            While readerSQL.Read
                ' The timestamp is written once, just before the first reported row.
                If Not isDirty Then
                    WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                End If

                ' Rows are ordered by forestry unit, then road type, so each unit's heading is
                ' written once.
                If vLes <> readerSQL(0).ToString Then
                    vLes = readerSQL(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, readerSQL(0).ToString.ToUpper, True)
                End If
                WriterTXT(fileErrors, String.Format(msgErr, readerSQL(1).ToString, readerSQL(2).ToString, readerSQL(3).ToString), True)

                isDirty = True
            End While
            ' The reader is closed before the connection; the Using block still disposes the
            ' connection if a query or write throws.
            readerSQL.Close()
            '--------------

            conn.Close()
        End Using
    End Sub

#End Region

#Region " Обработка событий формы "
    Private Sub btn_ИмпортPPP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_ИмпортPPP.Click
        Me.Cursor = Cursors.WaitCursor
        ' Only report numbers "1", "12" and "13" start an import; any other value only toggles the
        ' cursor. Choosing "(Все)" passes "*" as the forestry code.
        If (номерГЛР_безООПТ = "1") Then
            ИмпортExcel(cmbox_СубъектРФ.SelectedValue.ToString, IIf(cmbox_Лесничество.Text = "(Все)", "*", cmbox_Лесничество.SelectedValue.ToString))
        ElseIf номерГЛР_безООПТ = "12" Then
            ИмпортExcel_12(cmbox_СубъектРФ.SelectedValue.ToString, IIf(cmbox_Лесничество.Text = "(Все)", "*", cmbox_Лесничество.SelectedValue.ToString))
        ElseIf номерГЛР_безООПТ = "13" Then
            'импорт
            ИмпортExcel_13(cmbox_СубъектРФ.SelectedValue.ToString, IIf(cmbox_Лесничество.Text = "(Все)", "*", cmbox_Лесничество.SelectedValue.ToString))
            'костыль
            If cmbox_Лесничество.Text = "(Все)" And cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ПересчитатьСубъектИные(cmbox_СубъектРФ.SelectedValue.ToString)
            End If
        End If

        Me.Cursor = Cursors.Default
    End Sub

    'ввод субъектов 0000
    Private Sub btn_Ввод_суб_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Ввод_суб.Click
        Dim fhome As New frmContractsS()
        ' Opens the contracts form in mode 0 without blocking this form.
        fhome.modeForm = 0
        fhome.Show()
    End Sub

    Private Sub btn_ОбновитьСловари_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ОбновитьСловари.Click
        Me.Cursor = Cursors.WaitCursor
        m_ОбновитьСловари()
        ' Dictionaries are refreshed first, then reloaded; if reloading fails, MyException is
        ' thrown before the subject, forestry and period lists are rebuilt.
        If Not m_ВзятьСловари() Then
            Throw New MyException("Не могу взять словари!")
        End If
        m_ОбновлениеСписковСубЛесн(Me.cmbox_СубъектРФ, Me.cmbox_Лесничество, Me.cmbox_ПериодОтчета, 0, 4)
        Me.Cursor = Cursors.Default

    End Sub

#End Region

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer components are released only on an explicit dispose, and the base form is
            ' always disposed through Finally.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
