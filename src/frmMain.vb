' Main window that sets up global settings, checks the required folders, loads the saved entry
' codes and dictionaries, fills the subject, forestry and period combo boxes, and builds the list
' of data table names. All three combo boxes are refreshed through one shared routine, called with
' mode 0 on load and after clearing, and with mode 1 when the subject changes. Confirming saves
' the chosen subject and forestry codes, then rereads them into КодСубъекта and КодЛесничества.
' Export asks the user to confirm the period, recalculates sums, runs the checks for the current
' form, opens the error protocol when isDirty is True, and then builds the report.
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim codeSub As String
    Dim codeLesn As String
    ''' <summary>
    ''' Read by export: when True, the error protocol is copied next to the executable and opened
    ''' before the report is built.
    ''' </summary>
    Dim isDirty As Boolean = False
    Dim isKolLes As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim cn As ComboBox
        Dim do_do As ComboBox
        Dim ds As ComboBox
        Dim s As String


        Try


            ' If the global settings cannot be set up, loading stops here and the form stays open,
            ' unlike the folder check below.
            If Not m_НастройкаГлобальныхПеременных() Then Return

            Me.Text = appProject & " - Главная"
            Me.lbl_InfoTech.Text = appInfoTech

            s = ""
            ' On a missing key, s is reset to Nothing, which concatenates as an empty string, so
            ' the full-name label shows empty guillemets.
            dict_Заголовок.TryGetValue(номерГЛР_безООПТ, s)
            Me.lbl_Приказ.Text = strПриказ
            Me.lbl_НазваниеПрограммы.Text = strНазваниеПр
            lbl_ПояснениеКЗаголовку.Text = strПояснениеКЗаголовку
            Me.lbl_ПолноеНазвание.Text = "«" & s & "»"
            ' The "_ООПТ" suffix in номерГЛР marks the ООПТ variant, and the same test picks the
            ' wording for the remark and import labels.
            lbl_LesnName.Text = IIf(номерГЛР.Contains("_ООПТ"), "ООПТ", "Лесничество")
            lbl_Remark.Text = $"Внимание! Если данные вводятся  или объединяются в субъекте РФ, то в списке «{IIf(номерГЛР.Contains("_ООПТ"), "ООПТ", "Лесничество")}» выбирается пункт «(Все)»"
            lbl_Msg_Imp.Text = $"При объединении данных в одну базу (загрузка {IIf(номерГЛР.Contains("_ООПТ"), "ООПТ", "лесничеств")} в сводную базу по субъекту) или при  переходе на новую версию"

            Me.lbl_Form.Text = "Формирование формы " & номерГЛР_безООПТ & "-ГЛР"

            If Not m_ПроверкаСуществНеобхПапок() Then
                Me.Close()
                Return
            End If

            ' Failures from here on throw MyException; the handler shows the message and closes
            ' the form.
            If Not m_ВзятьИнфоВход(КодСубъекта, КодЛесничества) Then
                Throw New MyException("Не могу взять входные настройки!")
            End If

            If Not m_ВзятьСловари() Then
                Throw New MyException("Не могу взять словари!")
            End If


            cn = Me.cmbox_СубъектРФ
            do_do = Me.cmbox_Лесничество
            ds = Me.cmbox_ПериодОтчета
            ' The boxes are passed in and then assigned back to the form's fields, so whatever the
            ' routine leaves in the variables replaces them.
            m_ОбновлениеСписковСубЛесн(cn, do_do, ds, 0, 4)
            Me.cmbox_ПериодОтчета = ds
            Me.cmbox_Лесничество = do_do
            Me.cmbox_СубъектРФ = cn

            ' Form actions are enabled only when both a subject code and a forestry code are
            ' present.
            m_ДоступнФормы(КодСубъекта <> "" And КодЛесничества <> "")

            ' s is reused as the loop variable; each header key becomes a table name with "_ООПТ"
            ' removed, so a key "12_ООПТ" would give "Данные_12ГЛР".
            For Each s In dict_Заголовок.Keys.ToList()
                listTables.Add("Данные_" & s.Replace("_ООПТ", "") & "ГЛР")
            Next

            ' This test looks for "ООПТ" without the underscore, unlike the label tests above.
            If Not номерГЛР.Contains("ООПТ") Then
                listTables.Add("Данные_14ГЛР_Плюс")
                listTables.Add("Данные_1ГЛР_суб")
                listTables.Add("Данные_1ГЛР_ppp_lesfond")
                listTables.Add("Данные_12ГЛР_суб")
                listTables.Add("Данные_12ГЛР_ppp_lesfond")
                listTables.Add("Данные_13ГЛР_суб")
                listTables.Add("Данные_13ГЛР_ppp_lesfond")
            End If

            ' The control button is enabled only for forms 1, 12 and 13, the same forms whose
            ' checks run during export.
            If номерГЛР_безООПТ = 1 Or номерГЛР_безООПТ = 12 Or номерГЛР_безООПТ = 13 Then
                btn_Контроль.Enabled = True
            Else
                btn_Контроль.Enabled = False
            End If

        Catch ex As MyException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Column 2 of TableLayoutPanel7 is either shown at 16.67 percent or collapsed to an absolute
    ''' width of 0.
    ''' </summary>
    Private Sub ChangeViewMainForm(param As Boolean)
        'param = true - отображать контроль/анализ DORRERA-24
        'param = false - не отображать контроль/анализ DORRERA-24
        With Me.TableLayoutPanel7.ColumnStyles(2)
            .SizeType = IIf(param, SizeType.Percent, SizeType.Absolute)
            .Width = IIf(param, 16.67, 0)
        End With
    End Sub

    Private Sub cmbox_СубъектРФ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbox_СубъектРФ.SelectedIndexChanged
        Dim cn As ComboBox
        Dim do_do As ComboBox
        Dim ds As ComboBox

        cn = Me.cmbox_СубъектРФ
        do_do = Me.cmbox_Лесничество
        ds = Me.cmbox_ПериодОтчета

        ' Mode 1 is passed here, unlike mode 0 on load and after clearing.
        m_ОбновлениеСписковСубЛесн(cn, do_do, ds, 1, 4)

        Me.cmbox_ПериодОтчета = ds
        Me.cmbox_Лесничество = do_do
        Me.cmbox_СубъектРФ = cn
    End Sub

    Private Sub btn_Выход_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub


    Private Sub btn_Подтвердить_Click(sender As Object, e As EventArgs) Handles btn_Подтвердить.Click
        ' Codes are saved only when a subject is shown; both boxes' selected values are then read
        ' as the codes.
        If Not String.IsNullOrEmpty(Me.cmbox_СубъектРФ.Text) Then
            ИзменитьВход(True, Me.cmbox_СубъектРФ.SelectedValue.ToString, _
                                    Me.cmbox_Лесничество.SelectedValue.ToString)
            ' Rereading the codes keeps КодСубъекта and КодЛесничества in step with what was just
            ' saved.
            m_ВзятьИнфоВход(КодСубъекта, КодЛесничества)
        End If
    End Sub

    Private Sub btn_Изменить_Click(sender As Object, e As EventArgs) Handles btn_Изменить.Click, btn_ОчиститьВсе.Click
        ' One handler serves both buttons, and their Tag tells ОчиститьВход what to clear; a False
        ' result stops here.
        If Not ОчиститьВход(sender.Tag) Then Exit Sub
        ' With tag 8, the codes are not reread and the lists are not refreshed.
        If sender.tag <> 8 Then
            m_ВзятьИнфоВход(КодСубъекта, КодЛесничества)

            Dim cn As ComboBox = Me.cmbox_СубъектРФ
            Dim do_do As ComboBox = Me.cmbox_Лесничество
            Dim ds As ComboBox = Me.cmbox_ПериодОтчета
            m_ОбновлениеСписковСубЛесн(cn, do_do, ds, 0, 4)
            Me.cmbox_ПериодОтчета = ds
            Me.cmbox_Лесничество = do_do
            Me.cmbox_СубъектРФ = cn

            ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so
            ' ВводПериодОтчета is not called for this reset.
            Me.cmbox_ПериодОтчета.SelectedIndex = 0
        End If
    End Sub


    ''' <summary>
    ''' Fires only when the user commits a choice, and passes the period's value on to
    ''' ВводПериодОтчета.
    ''' </summary>
    Private Sub cmbox_ПериодОтчета_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cmbox_ПериодОтчета.SelectionChangeCommitted
        ВводПериодОтчета(Me.cmbox_ПериодОтчета.SelectedValue.ToString)
    End Sub

    Private Sub btn_Экспорт_Click(sender As Object, e As EventArgs) Handles btn_Экспорт.Click
        Try
            '**** проверка на соответствие выбранного периода значениям в таблице Данные_1ГЛР_суб, ppp_lesfond ******
            If MsgBox("Выбранная дата отчёта: " & vbCrLf & Me.cmbox_ПериодОтчета.Text.ToString & "." & _
                            vbCrLf & vbCrLf & "Если дата отчёта выбрана верно, нажмите ДА." & vbCrLf & _
                            "Для изменения даты отчёта нажмите НЕТ.", MsgBoxStyle.YesNo, "Период отчёта") = MsgBoxResult.No Then
                Exit Sub
            End If

            ' The cursor is set back to the arrow in Finally, whether export succeeds or fails.
            Me.Cursor = Cursors.AppStarting

            m_ПересчитатьСуммы()

            If номерГЛР_безООПТ = "1" Then n_Контроль_1()
            If номерГЛР_безООПТ = "12" Then n_Контроль_12()
            If номерГЛР_безООПТ = "13" Then n_Контроль_13()

            If isDirty Then
                Dim msg = n_strMsq()

                MsgBox("Есть ошибки, смотрите протокол контроля." & vbCrLf & msg, , "Ошибки!!!")

                ' The protocol in fileErrors is copied to the startup folder, and any earlier copy
                ' is deleted first.
                Dim fileErrorsInFolder = Application.StartupPath & "\ПротоколКонтроля.txt"

                If File.Exists(fileErrorsInFolder) Then
                    Kill(fileErrorsInFolder)
                End If

                FileCopy(fileErrors, fileErrorsInFolder)

                If File.Exists(fileErrorsInFolder) Then
                    ' Opens the copy with the program associated with .txt files.
                    Process.Start(fileErrorsInFolder)
                Else
                    MsgBox("Очень странно: ошибки есть, а файла ПротоколКонтроля.txt нет. Вы ничего не делали?")
                End If
            End If

            ' The report is built even when errors were found, after the user has been shown the
            ' protocol.
            L_Отчёты.L_Форма_ГЛР()

        Catch ex As Exception
            ' Any exception only shows its message; the form stays open, unlike failures during
            ' load.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

End Class
