' Checks the arithmetic consistency of the form 1.13 data grid and writes every broken rule as a
' Russian message into the text file named by fileErrors. It runs only when номерГЛР_безООПТ is
' "13". It makes sure the file exists, closes Notepad windows showing it, and writes a first line.
' It then checks each data column across the row codes, and each row across four named columns.
' The shared isDirty flag starts as False and becomes True on the first failure, so the header
' (timestamp, forestry name, blank line) is written only once per run.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Option Strict Off lets the Object cell values go straight into Math.Round and comparisons,
    ''' with the conversion done at run time.
    ''' </summary>
    Public Sub checkData_13()
        ' In each template, {0} is the column header, {1} is the parent row's value and {2} is the
        ' sum of its child rows.
        Dim err_msg_line10 As String = "В графе '{0}' строка 10 ({1} га) должна быть РАВНА сумме строк 11+12+13+14+15+16 ({2} га)."
        Dim err_msg_line20 As String = "В графе '{0}' строка 20 ({1} га) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} га)."
        Dim err_msg_line30 As String = "В графе '{0}' строка 30 ({1} га) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} га)."
        Dim err_msg_line50 As String = "В графе '{0}' строка 50 ({1} га) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} га)."
        Dim err_msg_line13 As String = "В графе '{0}' строка 13 ({1} га) должна быть БОЛЬШЕ или РАВНА строки 23 ({2} га)."

        Dim dict_err_msg As New Dictionary(Of String, String)

        Try
            ' Creates an empty error file if none exists, and closes the stream at once so no open
            ' handle is left before the later WriterTXT calls.
            If Not IO.File.Exists(fileErrors) Then
                Dim fs As FileStream = File.Create(fileErrors)
                fs.Close()
            End If

            Dim val10 As Decimal = 0 : Dim val20 As Decimal = 0 : Dim val30 As Decimal = 0 : Dim val50 As Decimal = 0 : Dim val13 As Decimal = 0
            Dim val11__16 As Decimal = 0 : Dim val21__24 As Decimal = 0 : Dim val31__34 As Decimal = 0 : Dim val51__53 As Decimal = 0 : Dim val23 As Decimal = 0
            Dim colName As String = "" : Dim colHead As String = "" : Dim colHeadName As String = "" : Dim colHeadOKATO As String = ""

            Dim codeLine As String = ""
            Dim val As Decimal = 0
            Dim indLines As Integer = 0

            ' The flag is reset before the form check, so for any other form the method leaves
            ' isDirty False and does nothing else.
            isDirty = False

            If Not {"13"}.Contains(номерГЛР_безООПТ) Then Exit Sub

            ' Only notepad processes whose window title shows the error file name are terminated.
            If IO.File.Exists(fileErrors) Then
                For Each p As Process In Process.GetProcessesByName("notepad")
                    ' Matches by a case-insensitive substring of the file name without its
                    ' extension, so any Notepad window whose title contains that name is closed.
                    If p.MainWindowTitle.IndexOf(Path.GetFileNameWithoutExtension(fileErrors), StringComparison.OrdinalIgnoreCase) >= 0 Then p.Kill()
                Next
            End If

            ' PadLeft(30) with the default pad character gives 29 spaces followed by one hyphen.
            WriterTXT(fileErrors, "-".PadLeft(30), False)

            '__проверка 10__20__30__50
            For c As Integer = indColStart To dtGrid.Columns.Count - 1

                ' Totals are reset for each column so that sums from one column do not carry into
                ' the next.
                val10 = 0 : val20 = 0 : val30 = 0 : val50 = 0 : val13 = 0 : val11__16 = 0 : val21__24 = 0 : val31__34 = 0 : val51__53 = 0 : val23 = 0
                colName = dtGrid.Columns(c).Name.ToString()
                colHead = Replace(dtGrid.Columns(c).HeaderText.ToString(), "- ", "")

                For r As Integer = 0 To dtGrid.Rows.Count - 1

                    ' These codes are overwritten on every row, so after the loop they hold the
                    ' last row's codes, which drive the forestry-name lookup below.
                    colHeadName = dtGrid.Rows(r).Cells("КодСубъектаРФ").Value.ToString()
                    colHeadOKATO = dtGrid.Rows(r).Cells("КодЛесничества").Value.ToString()
                    codeLine = dtGrid.Rows(r).Cells("КодСтроки").Value.ToString()

                    If {"10"}.Contains(codeLine) Then
                        ' A parent row's value is assigned, so the last row with that code wins,
                        ' while child rows accumulate. Values are rounded to whole hectares with
                        ' banker's rounding: 12.5 becomes 12 and 13.5 becomes 14.
                        val10 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    ElseIf {"11", "12", "13", "14", "15", "16"}.Contains(codeLine) Then
                        val11__16 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    End If

                    If {"20"}.Contains(codeLine) Then
                        val20 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    ElseIf {"21", "22", "23", "24"}.Contains(codeLine) Then
                        val21__24 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    End If

                    If {"30"}.Contains(codeLine) Then
                        val30 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    ElseIf {"31", "32", "33", "34"}.Contains(codeLine) Then
                        val31__34 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    End If

                    If {"50"}.Contains(codeLine) Then
                        val50 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    ElseIf {"51", "52", "53"}.Contains(codeLine) Then
                        val51__53 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    End If

                    ' The chains are independent If blocks, so row 13 also counts in the 11–16 sum
                    ' above. This pair is kept to three decimals: 5.0004 becomes 5.000 and 5.0006
                    ' becomes 5.001, so 13 < 23 is reported even though whole-hectare rounding
                    ' would show them as equal.
                    If {"13"}.Contains(codeLine) Then
                        val13 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 3)
                    ElseIf {"23"}.Contains(codeLine) Then
                        val23 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 3)
                    End If

                Next

                '__проверяем: строка 10 формы 1.13 должна быть РАВНа (сумме строк 11+12+13+14+15+16)
                Dim nameLesnich As Object = (From r_ In ds.Tables("Словарь_Лесничеств_БезВсе")
                                   Where r_.Field(Of String)("КодСубъектаРФ") = colHeadName And r_.Field(Of String)("КодЛесничества") = colHeadOKATO
                                   Select r_.Field(Of String)("НаименованиеЛесничества")).ToList()(0)

                If val10 <> val11__16 Then
                    ' isDirty stays True for the rest of the run, across columns and into the row
                    ' pass, so the header appears before the first message only.
                    If isDirty = False Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line10, colHead, val10, val11__16), True)

                    isDirty = True
                End If

                '__проверяем: строка 20 формы 1.13 должна быть БОЛЬШЕ ИЛИ РАВНа (сумме строк 21+22+23+24)
                If val20 < val21__24 Then
                    If isDirty = False Then

                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line20, colHead, val20, val21__24), True)

                    isDirty = True
                End If

                '__проверяем: строка 30 формы 1.13 должна быть БОЛЬШЕ ИЛИ РАВНа (сумме строк 31+32+33+34)
                If val30 < val31__34 Then
                    If isDirty = False Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line30, colHead, val30, val31__34), True)

                    isDirty = True
                End If

                '__проверяем: строка 50 формы 1.13 должна быть БОЛЬШЕ ИЛИ РАВНа (сумме строк 51+52+53)
                If val50 < val51__53 Then
                    If isDirty = False Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line50, colHead, val50, val51__53), True)

                    isDirty = True
                End If

                '__проверяем строка 13 формы 1.13 не должна быть меньше чем строка 23    
                If val13 < val23 Then
                    If isDirty = False Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line13, colHead, val13, val23), True)

                    isDirty = True
                End If

            Next

            ' The same variable is reused for the row-wise template, where {0} is the row's
            ' КодСтроки instead of a column header.
            err_msg_line10 = "В строке {0} ({1} га) графа 'проведено лесовосст. меропр, га' должна быть БОЛЬШЕ или РАВНА сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} га)."
            ' In the second pass, each row compares the column named ПроведеноЛВМероприятий
            ' against the sum of the ЛесНасаждения, НесомкнувшиесяВсего and Списано columns.
            ' Columns are matched by Name, not by header text.
            For r As Integer = 0 To dtGrid.Rows.Count - 1

                colHeadName = dtGrid.Rows(r).Cells("КодСубъектаРФ").Value.ToString()
                colHeadOKATO = dtGrid.Rows(r).Cells("КодЛесничества").Value.ToString()
                codeLine = dtGrid.Rows(r).Cells("КодСтроки").Value.ToString()

                ' val20 and val21__24 are reused here as per-row totals and are reset for each
                ' row.
                val20 = 0 : val21__24 = 0
                For c As Integer = indColStart To dtGrid.Columns.Count - 1
                    colName = dtGrid.Columns(c).Name.ToString()
                    colHead = Replace(dtGrid.Columns(c).HeaderText.ToString(), "- ", "")

                    If {"ПроведеноЛВМероприятий"}.Contains(colName) Then
                        val20 = Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    ElseIf {"ЛесНасаждения", "НесомкнувшиесяВсего", "Списано"}.Contains(colName) Then
                        val21__24 += Math.Round(dtGrid.Rows(r).Cells(c).Value, 0)
                    End If
                Next

                '__проверяем: графа 'проведено ЛВ мероприятий' должна быть БОЛЬШЕ ИЛИ РАВНа (сумме граф 'лес. насаждения', 'несомкнувшиеся всего' и 'списано')
                Dim nameLesnich As Object = (From r_ In ds.Tables("Словарь_Лесничеств_БезВсе")
                                   Where r_.Field(Of String)("КодСубъектаРФ") = colHeadName And r_.Field(Of String)("КодЛесничества") = colHeadOKATO
                                   Select r_.Field(Of String)("НаименованиеЛесничества")).ToList()(0)

                ' For example, 50 done against 30+15+10=55 is reported, while 55 against 55
                ' passes.
                If val20 < val21__24 Then
                    If isDirty = False Then
                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        WriterTXT(fileErrors, nameLesnich.ToString.ToUpper, True)
                        WriterTXT(fileErrors, "".PadLeft(30, " "), True)
                    End If

                    WriterTXT(fileErrors, String.Format(err_msg_line10, codeLine, val20, val21__24), True)

                    isDirty = True
                End If

            Next

            ' Reached only when neither pass found a failure, and it calls WriterTXT with an empty
            ' string and the same False flag as the first line. isDirty then stays False for
            ' anyone who reads it after the call.
            If isDirty = False Then
                WriterTXT(fileErrors, "", False)
            End If

        Catch ex As Exception
            ' Any exception stops the remaining checks and shows its message. Causes include a
            ' missing dictionary match, an empty key cell, or a cell value that cannot be rounded.
            ' Lines already written stay in the file.
            MsgBox(ex.Message, vbExclamation, "Ошибки при проверке данных")
        End Try

    End Sub

End Class
