Partial Module L_Отчёты

    Sub L_Форма_ГЛР()
        Dim sSQL As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim dr As OleDb.OleDbDataReader = Nothing
        Dim str1 As String = ""
        Dim str2 As String = ""

        sSQL = "SELECT Вход.КодСубъектаРФ, Вход.КодЛесничества FROM Вход;"

        cn.ConnectionString = String.Format(strConnBD, strBD)
        cn.Open()
        Try
            cmd = New OleDb.OleDbCommand(sSQL, cn)
            dr = cmd.ExecuteReader
            Do While dr.Read
                str1 = If(IsDBNull(dr(0)), "", CStr(dr(0))) 'код субъекта 
                str2 = If(IsDBNull(dr(1)), "", CStr(dr(1))) 'код лесничества 
                ' Only the first row of Вход is read. If the table is empty, both codes stay "" and
                ' the check below stops the report.
                Exit Do
            Loop
        Finally
            ' The reader is closed before the shared connection cn.
            If dr IsNot Nothing Then dr.Close()
            cn.Close()
        End Try

        ' Both codes are checked before any Excel workbook is closed, so a missing code leaves the
        ' user's open workbooks untouched.
        If str1 = "" Or str2 = "" Then
            MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
            Exit Sub
        End If

        KillEXCEL_V(False) 'закрываем все книги Excel на время обработки данных
        ' A form number other than "12", "13" or "1" builds nothing, though Excel has already been
        ' closed.
        Select Case номерГЛР

            ' A district code of "*" means all districts of the region. The region-level forms are
            ' built first, then the district forms, with "*" passed through. The same order holds
            ' for forms 13 and 1.
            Case Is = "12"
                'Проверяем наличие в одной БД за один прием всех лесничеств субъекта 
                If str2 = "*" Then
                    'ФГИС (суб) -> Форма 12-лес
                    L_Форма_12_суб(str1)
                    'ФГИС (суб) -> Форма 12-суб-лес
                    L_Форма_12_суб_лесн(str1)
                    'ФГИС (лесн) -> Форма 12 -ФГИС
                    L_Форма_12_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 12-лес 
                    L_Форма_12_лесн(str1, str2)
                Else
                    'ФГИС (лесн) -> Форма 12 -ФГИС
                    L_Форма_12_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 12-лес 
                    L_Форма_12_лесн(str1, str2)
                End If

            Case Is = "13"
                'Проверяем наличие в одной БД за один прием всех лесничеств субъекта 
                If str2 = "*" Then
                    'ФГИС (суб) -> Форма 13-лес
                    L_Форма_13_суб(str1)
                    'ФГИС (суб) -> Форма 13-суб-лес
                    L_Форма_13_суб_лесн(str1)
                    'ФГИС (лесн) -> Форма 13 -ФГИС
                    L_Форма_13_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 13-лес 
                    L_Форма_13_лесн(str1, str2)
                Else
                    'ФГИС (лесн) -> Форма 13 -ФГИС
                    L_Форма_13_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 13-лес 
                    L_Форма_13_лесн(str1, str2)
                End If

            Case Is = "1"
                'Проверяем наличие в одной БД за один прием всех лесничеств субъекта 
                If str2 = "*" Then
                    'ФГИС (суб) -> Форма 1-лес
                    L_Форма_1_суб(str1)
                    'ФГИС (суб) -> Форма 1-суб-лес
                    L_Форма_1_суб_лесн(str1)
                    'ФГИС (лесн) -> Форма 1 -ФГИС
                    L_Форма_1_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 1-лес 
                    L_Форма_1_лесн(str1, str2)
                Else
                    'ФГИС (лесн) -> Форма 1 -ФГИС
                    L_Форма_1_ФГИС_лесн(str1, str2)
                    'ФГИС (лесн) -> Форма 1-лес 
                    L_Форма_1_лесн(str1, str2)
                End If

        End Select

    End Sub


End Module
