Imports System.Data.OleDb
Imports System.Globalization

''' <summary>
''' Checks of the sheet "форма N ГЛР" that the Excel import opened, and loading of its rows into the
''' staging table the import then reads. The sheet holds, from its first data row (row 12; row 17 for
''' form 1) down to the first row whose column A is empty, one row per form line: A subject name,
''' B forestry name, C the line (КодЛесКультуры for form 13, the name from the line dictionary for
''' forms 1 and 12), then the values in the column order of the staging table. Each function returns
''' "" when the rows are loaded, otherwise the error text for the load protocol, and then nothing
''' reaches the staging table.
''' </summary>
Module mdlExcel

    Public Function ПроверкаExcel_13(ByVal myWS As Object, ByVal Лесничество As String, ByVal СубъектРФ As String) As String
        ' Lines entered by hand are kept by the import, so they are not staged (160 is left out
        ' by the import itself at subject level).
        Return ЗагрузитьЛист(myWS, Лесничество, СубъектРФ, 12, "Данные_13ГЛР_ppp_lesfond", "КодЛесКультуры",
                             "SELECT КодЛесКультуры, КодЛесКультуры FROM Сп_ЛесКультуры_13",
                             Function(код) {"130", "230", "330", "500", "510", "520", "530"}.Contains(код),
                             "ЛесНасажденияВсегоПО, НесомкнувшиесяВсегоПО, ЛесНасажденияПГ, ПогиблоПГ, ВырубленоПГ, ЛесНасажденияПринято, " &
                             "НесомкнувшиесяПринято, ЛесНасажденияПередано, НесомкнувшиесяПередано, ПроведеноЛВМероприятий, ЛесНасаждения, " &
                             "НесомкнувшиесяВсего, НесомкнувшиесяНеуд, Списано")
    End Function

    Public Function ПроверкаExcel_12(ByVal myWS As Object, ByVal Лесничество As String, ByVal СубъектРФ As String) As String
        Return ЗагрузитьЛист(myWS, Лесничество, СубъектРФ, 12, "Данные_12ГЛР_ppp_lesfond", "НаименованиеСЛ",
                             "SELECT Наименование, КодСЛ FROM Сп_СпособЛВ_12",
                             Function(код) код = "05" OrElse код >= "50",
                             "ЛЗВГари, ЛЗВПогибшие, ЛЗВВырубки, ЛЗВПрогалины, ЛЗВЛесовосстановлениеИтого, НЗБолота, НЗПески, НЗПрочие, НЗИтого")
    End Function

    Public Function ПроверкаExcel(ByVal myWS As Object, ByVal Лесничество As String, ByVal СубъектРФ As String) As String
        Return ЗагрузитьЛист(myWS, Лесничество, СубъектРФ, 17, "Данные_1ГЛР_ppp_lesfond", "НаименованиеЦН",
                             "SELECT Наименование, КодЦН FROM Сп_ЦелевоеНазначение_1",
                             Function(код) {"42", "44", "50", "51", "52", "53", "54"}.Contains(код),
                             "ОбщаяПлощадьЛесов, ЛЗПокрытые, ЛЗПокрытыеЛесКультуры, ЛЗННесомкнувшиеся, ЛЗНПитомники, ЛЗНРедины, ЛЗВГари, " &
                             "ЛЗВПогибшие, ЛЗВВырубки, ЛЗВПрогалины, ЛЗВЛесовосстановлениеИтого, ЛЗВсего, НЗПашни, НЗСенокосы, НЗПастбища, " &
                             "НЗВоды, НЗСады, НЗДороги, НЗУсадьбы, НЗБолота, НЗПески, НЗЛедники, НЗПрочие, НЗВсего")
    End Function

    ''' <summary>
    ''' словарь selects (line as written on the sheet, its code); lines whose code оставить accepts
    ''' are skipped. The names are staged as the dictionaries spell them, so the import's joins
    ''' find them; the forestry is compared only when one is selected.
    ''' </summary>
    Private Function ЗагрузитьЛист(ByVal ws As Object, ByVal Лесничество As String, ByVal СубъектРФ As String, ByVal первая As Integer,
                                   ByVal таблица As String, ByVal поле As String, ByVal словарь As String,
                                   ByVal оставить As Func(Of String, Boolean), ByVal графы As String) As String
        Dim n As Integer = графы.Split(","c).Length
        Dim строки As New List(Of Object())
        Dim линии As New Dictionary(Of String, String())(StringComparer.CurrentCultureIgnoreCase)

        Using conn As New OleDbConnection(String.Format(strConnBD, strBD))
            conn.Open()
            Dim rd As OleDbDataReader = New OleDbCommand(словарь, conn).ExecuteReader()
            While rd.Read
                линии(rd(0).ToString) = {rd(0).ToString, rd(1).ToString}
            End While
            rd.Close()

            Dim r As Integer = первая
            While Trim(CStr(ws.Cells(r, 1).Value)) <> ""
                Dim субъект As String = Trim(CStr(ws.Cells(r, 1).Value))
                Dim лесн As String = Trim(CStr(ws.Cells(r, 2).Value))
                Dim линия As String = Trim(CStr(ws.Cells(r, 3).Value))
                If StrComp(субъект, СубъектРФ, CompareMethod.Text) <> 0 Then
                    Return String.Format("Строка {0}: субъект «{1}» не совпадает с выбранным «{2}».", r, субъект, СубъектРФ)
                End If
                If Лесничество <> "(Все)" Then
                    If StrComp(лесн, Лесничество, CompareMethod.Text) <> 0 Then
                        Return String.Format("Строка {0}: лесничество «{1}» не совпадает с выбранным «{2}».", r, лесн, Лесничество)
                    End If
                    лесн = Лесничество
                End If
                If Not линии.ContainsKey(линия) Then
                    Return String.Format("Строка {0}: строки «{1}» нет в справочнике формы.", r, линия)
                End If

                Dim строка(n + 2) As Object
                строка(0) = СубъектРФ
                строка(1) = лесн
                строка(2) = линии(линия)(0)
                For i As Integer = 1 To n
                    Dim v As Object = ws.Cells(r, 3 + i).Value
                    Dim d As Double = 0
                    If TypeOf v Is Double Then
                        d = v
                    ElseIf Trim(CStr(v)) <> "" AndAlso Not Double.TryParse(Trim(CStr(v)).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                        Return String.Format("Строка {0}, графа {1}: «{2}» не число.", r, i, v)
                    End If
                    строка(2 + i) = d
                Next
                If Not оставить(линии(линия)(1)) Then строки.Add(строка)
                r += 1
            End While
            If r = первая Then Return String.Format("На листе нет строк с данными (с {0}-й строки).", первая)

            Using cmd As New OleDbCommand("DELETE FROM " & таблица, conn)
                cmd.ExecuteNonQuery()
            End Using
            Dim sql As String = String.Format("INSERT INTO {0} (НаименованиеСубъектаРФ, НаименованиеЛесничества, {1}, {2}) VALUES ({3})",
                                              таблица, поле, графы, String.Join(", ", Enumerable.Repeat("?", n + 3)))
            For Each строка In строки
                Using cmd As New OleDbCommand(sql, conn)
                    For i As Integer = 0 To строка.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, строка(i))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return ""
    End Function

End Module
