' Fills the sheet "9-ГЛР_лесничество" of an Excel template with sums from the Данные_9ГЛР table
' read over OleDb, and saves one .xls per forestry into a dated output folder. L_Форма_9_лесн
' takes a subject code and either one forestry code or "*", which means every forestry that has
' data rows for that subject. Each workbook goes through the same steps: unprotect, write the
' header cells, send five sum queries to CFRXLOut with their target rows, protect again, save and
' close. The shared rdr, myWB and myWS are not declared in this method and carry the current
' reader, workbook and sheet between those steps.
Imports System.Data.OleDb
Imports System.IO
Imports _0_ГЛР_DORRERA_24.L_program

Partial Module L_Отчёты

    ''' <summary>
    ''' mySub is a subject code and myLesn is a forestry code or "*". If either is empty, a message
    ''' is shown and nothing is built. Excel is driven late-bound through CreateObject, so every
    ''' workbook and cell call is resolved at run time.
    ''' </summary>
    Public Sub L_Форма_9_лесн(ByVal mySub As String, ByVal myLesn As String)
        ' Open runs before the Try, so an error while opening the connection goes to the caller
        ' and not to the Catch below.
        Dim cn As New OleDbConnection
        cn.ConnectionString = String.Format(strConnBD, strBD)
        cn.Open()
        Try
            Dim strSQL As String = ""
            Dim sim As Integer = 14
            Dim i As Integer = 1
            Dim fpath As String
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim Sub_1 As String = ""
            Dim Lesn_1 As String = ""

            Dim FI As Integer

            Dim curDir_ As String = Directory.GetCurrentDirectory
            ' The template is looked up under the current working directory. This is not
            ' necessarily the folder the program was started from.
            fpath = curDir_ & "\" & "Шаблоны" & "\" & Shablon_GLR_lesn
            ' Dir returns an empty string when no file matches. The method has no Finally block,
            ' so each early exit closes the connection itself.
            If (Dir(fpath) = "") Then
                MsgBox("В текущей директории не найден файл шаблона " & Shablon_GLR_lesn)
                cn.Close()
                Exit Sub
            End If
            L_СозданиеПапки()
            ' The arguments are checked only after the template check and the L_СозданиеПапки
            ' call, so both of those run even when the arguments are rejected.
            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                cn.Close()
                Exit Sub
            End If

            ' Excel is started only after every early exit has been passed, so those exits leave
            ' no Excel instance behind.
            Dim myXLST = CreateObject("Excel.Application")
            If myLesn = "*" Then
                strSQL = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & _
                    " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)=?);"
                cmd = New OleDbCommand(strSQL, cn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                ' Only the first row is used. If the subject code matches nothing, Sub_1 stays
                ' empty and an empty subject name is written into the header.
                rdr = cmd.ExecuteReader
                While rdr.Read
                    Sub_1 = rdr(0)
                    Exit While
                End While
                rdr.Close()
                L_Выполнение_ПБ.Show()
                ' The join matches on both the forestry code and the subject code, so a forestry
                ' code is resolved inside its own subject. DISTINCT gives one row per forestry,
                ' however many data rows it has.
                strSQL = "SELECT DISTINCT Данные_9ГЛР.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & _
                         " FROM Данные_9ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_9ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) " & _
                         "AND (Данные_9ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                         " WHERE (((Данные_9ГЛР.КодСубъектаРФ)=?));"
                Dim Raw_count As Integer = 0
                cmd = New OleDbCommand(strSQL, cn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    Raw_count = Raw_count + 1
                End While
                rdr.Close()
                ' The same query is run a second time because the first reader was used up by the
                ' counting pass, and an OleDbDataReader can only move forward.
                cmd = New OleDbCommand(strSQL, cn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                ' This reader stays open for the whole loop body. In that body, rdr(0) is the
                ' forestry code used in the queries and rdr(1) is the name used in the header and
                ' the file name.
                rdr = cmd.ExecuteReader
                While rdr.Read
                    ' A fresh copy of the template is opened for each forestry, so values written
                    ' for one forestry never reach the next. The copy is closed without saving at
                    ' the end of the iteration.
                    Dim objLesn = myXLST.Workbooks().Open(filename:=fpath)

                    myWB = objLesn
                    ' ActiveWorkbook is the workbook just opened, so the sheet always belongs to
                    ' the current copy.
                    myWS = myXLST.ActiveWorkbook.Sheets("9-ГЛР_лесничество")
                    myWS.select()
                    ' The sheet must be unprotected before any cell is written. It is protected
                    ' again just before saving.
                    myWS.UNPROTECT()
                    FI = 0
                    ' Cells takes row and column, so (11, 7) is G11. The subject name goes to G11,
                    ' the forestry name to G13 and the report period from the main form to G8.
                    myWS.cells(11, 7).value = Sub_1
                    myWS.cells(13, 7).value = rdr(1)
                    myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text

                    ' One query is sent per КодВидПраваПользования value from 1 to 3, each with
                    ' target row 17 + i. For example, i = 2 filters on '2' and passes row 19, so
                    ' the three results go to rows 18, 19 and 20.
                    For i = 1 To 3
                        strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                        "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                        "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                        "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                        "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                        "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                        "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                        "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                        "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                        "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                        "[Sum-ИзыскательскиеРаботы] " & _
                        " FROM Данные_9ГЛР " & _
                        " HAVING (((Данные_9ГЛР.КодВидПраваПользования)='" & i & "') AND ((Данные_9ГЛР.КодЛесничества)='"
                        ' The subject code is quoted with its apostrophes doubled. The forestry
                        ' code is appended exactly as the reader returned it.
                        strSQL = strSQL & rdr(0) & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                        CFRXLOut(myWS, strSQL, 17 + i, 2)
                    Next
                    ' Codes '4' and '5' are summed together in one query: the WHERE filters the
                    ' rows first, then the HAVING keeps the totals for this forestry and subject.
                    ' The target row is 21.
                    strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                        "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                        "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                        "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                        "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                        "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                        "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                        "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                        "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                        "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                        "[Sum-ИзыскательскиеРаботы] " & _
                        " FROM Данные_9ГЛР " & _
                        " where ((Данные_9ГЛР.КодВидПраваПользования)='4') or ((Данные_9ГЛР.КодВидПраваПользования)='5')" & _
                        " HAVING ( ((Данные_9ГЛР.КодЛесничества)='" & rdr(0) & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                    CFRXLOut(myWS, strSQL, 21, 2)

                    ' With no use-type filter, this query gives the total over all codes for the
                    ' forestry, and it is passed row 17, above the rows for each code.
                    strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                        "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                        "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                        "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                        "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                        "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                        "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                        "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                        "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                        "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                        "[Sum-ИзыскательскиеРаботы] " & _
                        " FROM  Данные_9ГЛР " & _
                        " HAVING (((Данные_9ГЛР.КодЛесничества)='" & rdr(0) & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                    CFRXLOut(myWS, strSQL, 17, 2)

                    myWS.PROTECT()
                    Dim KataLF As String
                    ' The folder name is built from year, month and day with no zero padding, so
                    ' month 3 appears as "3" and not "03".
                    KataLF = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                    Dim svFN
                    ' The file name is made of "9-ГЛР_", the value of ООПТ_МО_Или_Нет plus "_"
                    ' when that value is not empty, the first 30 characters of the forestry name
                    ' passed through Кавычки, "_", the period text and ".xls".
                    svFN = Directory.GetCurrentDirectory & "\" & "Выходные_документы" & "\" & KataLF & "\" & "9-ГЛР_" _
                    & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Кавычки(Left(rdr(1), 30)) & "_" & _
                    frmMain.cmbox_ПериодОтчета.Text & ".xls"

                    ' When the full path is longer than 255 characters, this forestry is not
                    ' saved. Its workbook is still closed below and the loop continues.
                    If Len(svFN) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        ' Any file with the same name is deleted first, so SaveAs never meets an
                        ' existing file.
                        If Dir(svFN) <> "" Then Kill(svFN)
                        myWB.SaveAs(Filename:=svFN)
                    End If
                    ' Passing False discards the changes. The copy was already saved above, or
                    ' deliberately not saved.
                    myWB.close(False)
                    myWS = Nothing
                    myWB = Nothing
                End While
                ' The progress form is closed only after every forestry has been processed.
                L_Выполнение_ПБ.Close()
            Else
                ' In the single-forestry branch, the template is opened before the names are
                ' looked up, and only one workbook is made.
                Dim objLesn = myXLST.Workbooks().Open(filename:=fpath)

                myWB = objLesn
                myWS = myXLST.ActiveWorkbook.Sheets("9-ГЛР_лесничество")
                myWS.UNPROTECT()

                ' Both names are looked up with the two codes as parameters, and only the first
                ' row is used. If nothing matches, Sub_1 and Lesn_1 stay empty.
                strSQL = "Select Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств On Словарь_СубъектовРФ.КодСубъектаРФ = " & _
                "Словарь_Лесничеств.КодСубъектаРФ " & _
                " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?) AND ((Словарь_Лесничеств.КодЛесничества)=?));"
                cmd = New OleDbCommand(strSQL, cn)
                cmd.Parameters.AddWithValue("@КодСубъектаРФ", mySub)
                cmd.Parameters.AddWithValue("@КодЛесничества", myLesn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    Sub_1 = rdr(0)
                    Lesn_1 = rdr(1)
                    Exit While
                End While
                L_Выполнение_ПБ.Show()
                rdr.Close()
                myWS.cells(11, 7).value = Sub_1
                myWS.cells(13, 7).value = Lesn_1
                myWS.cells(8, 7).value = frmMain.cmbox_ПериодОтчета.Text
                ' Here the progress label names the one forestry being filled.
                L_Выполнение_ПБ.LabelFile.Text = "Заполняется отчёт по " & vbCrLf & Lesn_1

                strSQL = "SELECT ПериодОтчета.ДатаОтчета FROM ПериодОтчета;"
                cmd = New OleDbCommand(strSQL, cn)
                rdr = cmd.ExecuteReader

                myWS = myXLST.ActiveWorkbook.Sheets("9-ГЛР_лесничество")
                myWS.select()

                ' These are the same per-code queries as in the "*" branch, but the forestry code
                ' comes from myLesn, with its apostrophes doubled like the subject code. They go
                ' to rows 18 to 20, then 21, then 17.
                For i = 1 To 3
                    strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                    "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                    "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                    "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                    "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                    "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                    "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                    "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                    "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                    "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                    "[Sum-ИзыскательскиеРаботы] " & _
                    " FROM Данные_9ГЛР " & _
                    " HAVING (((Данные_9ГЛР.КодВидПраваПользования)='" & i & "') AND ((Данные_9ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                    CFRXLOut(myWS, strSQL, 17 + i, 2)
                Next

                strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                    "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                    "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                    "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                    "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                    "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                    "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                    "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                    "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                    "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                    "[Sum-ИзыскательскиеРаботы] " & _
                    " FROM Данные_9ГЛР " & _
                    " where ((Данные_9ГЛР.КодВидПраваПользования)='4') or ((Данные_9ГЛР.КодВидПраваПользования)='5')" & _
                    " HAVING ( ((Данные_9ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                CFRXLOut(myWS, strSQL, 21, 2)

                strSQL = "SELECT Sum(Данные_9ГЛР.ДревесинаГа) AS [Sum-ДревесинаГа], Sum(Данные_9ГЛР.Древесина) AS [Sum-Древесина], " & _
                    "Sum(Данные_9ГЛР.ДревОст) AS [Sum-ДревОст], Sum(Данные_9ГЛР.Живица) AS [Sum-Живица], " & _
                    "Sum(Данные_9ГЛР.НедрРес) AS [Sum-НедрРес], Sum(Данные_9ГЛР.ПищРес) AS [Sum-ПищРес], " & _
                    "Sum(Данные_9ГЛР.Охота) AS [Sum-Охота], Sum(Данные_9ГЛР.СелХоз) AS [Sum-СелХоз], " & _
                    "Sum(Данные_9ГЛР.Наука) AS [Sum-Наука], Sum(Данные_9ГЛР.Рекреац) AS [Sum-Рекреац], " & _
                    "Sum(Данные_9ГЛР.ЛеснПлант) AS [Sum-ЛеснПлант], Sum(Данные_9ГЛР.ПлодЯгод) AS [Sum-ПлодЯгод], " & _
                    "Sum(Данные_9ГЛР.Геолог) AS [Sum-Геолог], Sum(Данные_9ГЛР.Водохран) AS [Sum-Водохран], " & _
                    "Sum(Данные_9ГЛР.ЛинОбъект) AS [Sum-ЛинОбъект], Sum(Данные_9ГЛР.ДревИные) AS [Sum-ДревИные], " & _
                    "Sum(Данные_9ГЛР.Религия) AS [Sum-Религия], Sum(Данные_9ГЛР.Саженцы) AS [Sum-Саженцы], " & _
                    "Sum(Данные_9ГЛР.ИныеВиды) AS [Sum-ИныеВиды], Sum(Данные_9ГЛР.ИзыскательскиеРаботы) AS " & _
                    "[Sum-ИзыскательскиеРаботы] " & _
                    " FROM  Данные_9ГЛР " & _
                    " HAVING (((Данные_9ГЛР.КодЛесничества)='" & Replace(myLesn, "'", "''") & "') AND ((Данные_9ГЛР.КодСубъектаРФ)='" & Replace(mySub, "'", "''") & "'));"
                CFRXLOut(myWS, strSQL, 17, 2)

                myWS.PROTECT()
                Dim KataLF As String
                KataLF = Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now)
                Dim svFN
                ' The file name follows the same pattern as in the "*" branch. The forestry part
                ' is taken from the looked-up Lesn_1 and not from the code.
                svFN = Directory.GetCurrentDirectory & "\" & "Выходные_документы" & "\" & KataLF & "\" & "9-ГЛР_" _
                & IIf(ООПТ_МО_Или_Нет = "", "", ООПТ_МО_Или_Нет & "_") & Кавычки(Left(Lesn_1, 30)) & "_" & _
                frmMain.cmbox_ПериодОтчета.Text & ".xls"

                ' An existing file with this name is removed so the save goes to a path with no
                ' file on it.
                If Dir(svFN) <> "" Then Kill(svFN)
                myWB.SaveAs(Filename:=svFN)
                ' The workbook was saved just above, so closing it without an argument does not
                ' change the saved file.
                myWB.close()
                myWS = Nothing
                myWB = Nothing
                L_Выполнение_ПБ.Close()
            End If
            ' Both branches end here: the Excel instance is told to quit and its reference is
            ' dropped before KillEXCEL_V and the final message.
            myXLST.quit()
            myXLST = Nothing
            KillEXCEL_V(True)
            cn.Close()
            ' The reported folder is built again from Now with the same year_month_day pattern
            ' used for svFN.
            MsgBox("Файлы сохранены в папку " & Directory.GetCurrentDirectory & "\" & "Выходные_документы" & "\" _
            & Year(Now) & "_" & Month(Now) & "_" & DateAndTime.Day(Now))
        Catch ex As Exception
            ' On any error, the Catch closes the connection and the progress form, shows the
            ' exception text and calls KillEXCEL_V. It does not call Quit on the Excel instance.
            cn.Close()
            L_Выполнение_ПБ.Close()
            MsgBox(ex.Message)
            KillEXCEL_V(True)
        End Try
    End Sub

End Module
