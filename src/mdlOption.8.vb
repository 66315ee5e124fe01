Imports System.Data.OleDb
Imports System.IO

Partial Module mdlOption

#Region "Объединённые функции"

    Public Function m_ВзятьИнфоВход(ByRef КодСубъекта As String, ByRef КодЛесничества As String) As Boolean
        Dim myAns As Boolean = False

        Try
            КодСубъекта = "" : КодЛесничества = ""

            Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                cn.Open()
                ' Вход and Версия are cross-joined. With several rows, the last row read wins.
                Dim cm As New System.Data.OleDb.OleDbCommand("SELECT Вход.КодСубъектаРФ, Вход.КодЛесничества, Версия.Версия, Версия.КодБазы FROM Вход, Версия;", cn)
                Dim rd As OleDb.OleDbDataReader = cm.ExecuteReader
                If rd.HasRows Then
                    While rd.Read()
                        КодСубъекта = rd(0).ToString()
                        КодЛесничества = rd(1).ToString()
                        accVersionCur = rd(2).ToString
                        accCodeBase = rd(3).ToString
                    End While
                End If
                rd.Close()
            End Using

            myAns = True
        Catch ex As Exception
            myAns = False
        End Try

        m_ВзятьИнфоВход = myAns
    End Function

    Public Sub СжатьБазу()

        Try
            Dim oldBase As String = strBD
            ' Assumes a four-character extension. Example: "C:\d\base.mdb" gives
            ' "C:\d\base_Temp.mdb".
            Dim myTempFile As String = Left(oldBase, Len(oldBase) - 4) & "_Temp" & _
                            Right(oldBase, 4)

            Dim jetEng As New JRO.JetEngine

            ' Compacting cannot write over its source, so it goes to a temporary file that is then
            ' copied back and deleted.
            jetEng.CompactDatabase(" Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & oldBase & ";Jet OLEDB:Engine Type=5", _
                                " Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & myTempFile & ";Jet OLEDB:Engine Type=5")
            FileCopy(myTempFile, oldBase)
            Kill(myTempFile)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Param = True appends and False overwrites. Text is written in Windows code page 1251.
    ''' </summary>
    Public Sub WriterTXT(ByRef nameFile As String, ByRef strNew As String, Optional Param As Boolean = True)
        Try
            If Not File.Exists(nameFile) Then
                Dim tempForRead As FileStream = File.Create(nameFile)
                tempForRead.Close()
            End If

            Using sw As New StreamWriter(nameFile, Param, System.Text.Encoding.GetEncoding(1251))
                sw.WriteLine(strNew)
                sw.Dispose()
                sw.Close()
            End Using

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Public Function deleteFileTXT(nameFile As String) As Boolean
        Try
            If File.Exists(nameFile) Then
                ' Only a notepad process whose window title shows this file name is ended.
                Dim strProcess() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("notepad")
                Dim prcs As System.Diagnostics.Process
                For Each prcs In strProcess
                    If prcs.MainWindowTitle.Contains(Path.GetFileNameWithoutExtension(nameFile)) Then prcs.Kill()
                Next
                File.Delete(nameFile)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function checkData() As Boolean
        Dim iVal As Integer = 0
        Dim iValAll As Integer = 0
        ' The empty entry makes the base table always counted. For form 14 the _Плюс table is
        ' added, e.g. Данные_14ГЛР and Данные_14ГЛР_Плюс.
        Dim tabName As New List(Of String) From {""}

        If номерГЛР = "14" Then tabName.Add("_Плюс")

        Try
            Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                cn.Open()
                For Each nT As String In tabName
                    Dim cm As New System.Data.OleDb.OleDbCommand(String.Format("SELECT Count(КодСубъектаРФ) AS Cnt FROM Данные_{0}ГЛР{1};", номерГЛР_безООПТ, nT), cn)
                    iVal = CInt(cm.ExecuteScalar)
                    iValAll += iVal
                Next
            End Using
            Return iValAll > 0

        Catch ex As Exception
            ' A missing table also gives False, the same as having no data.
            Return False
        End Try

    End Function

#End Region

    Public Sub m_СоздатьБДПоНомеруГЛР()
        ' Works only while the open database is the template, whose path contains "XXX".
        If Not strBD.Contains("XXX") Then Exit Sub

        Dim strVersion As String = ""
        dict_Version.TryGetValue(номерГЛР, strVersion)
        Dim nType As String = CStr(IIf(номерГЛР.Contains("ООПТ"), "ООПТ", IIf(номерГЛР.Contains("МО"), "МО", "")))
        ' Example: form "16", type "ООПТ" and version "1.2" give "БД_16_ГЛР_ООПТ_1.2". An unknown
        ' form gives no version part.
        Dim strName As String = "БД_" & номерГЛР_безООПТ & "_ГЛР_" & nType & IIf(nType = "", "", "_") & strVersion
        Dim unicod As String = ""
        Dim nPath As String = Application.StartupPath
        'Проверим наличие целевой БД
        If File.Exists(nPath & "\" & strName & ".mdb") Then File.Delete(nPath & "\" & strName & ".mdb")

        If File.Exists(nPath & "\" & strName & ".mdb") Then Exit Sub
        'И наличие шаблона
        Dim check As String = nPath & "\БД_XXX_ГЛР_X.X" & IIf(nType = "", "", "_") & nType & ".mdb"
        If Not File.Exists(check) Then
            MsgBox("Нечего не могу сделать, пардон")
            Exit Sub
        End If
        'Сделаем копию
        File.Copy(strBD, nPath & "\" & strName & ".mdb")

        Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, nPath & "\" & strName & ".mdb"))
            cn.Open()
            Dim cm As New System.Data.OleDb.OleDbCommand
            cm.Connection = cn
            cm.CommandText = mySQL
            Try
                ' The copy is kept even if mySQL fails.
                cm.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox("Ошибка при создании копий БД: " & vbNewLine & ex.Message.ToString, MsgBoxStyle.Exclamation, "Ошибка")
            Finally
            End Try
        End Using

    End Sub

#Region "Услуги сторонних лиц"

    Public Sub m_ОбновитьСловари()
        ' Integer keys are stored as strings here and turned back into integers by GetColumns.
        ' Each value is both the target table name and the Excel sheet name.
        Dim dictTable As New Dictionary(Of String, String) From {{1, "Словарь_УчастковыхЛесничеств"},
                                                                 {3, "Словарь_СубъектовРФ"},
                                                                 {2, "Словарь_Лесничеств"}}
        Dim daLoadTable As New OleDbDataAdapter
        Dim strList As String = ""

        Try
            Dim iT As Integer
            Cursor.Current = Cursors.WaitCursor

            Dim opFD As OpenFileDialog = New OpenFileDialog With {
                .Title = "Выбор файла для загрузки словаря ",
                .InitialDirectory = Application.StartupPath,
                .Filter = "Microsoft Excel (*.xls)|*.xls",
                .FilterIndex = 1,
                .Multiselect = False,
                .RestoreDirectory = True,
                .AutoUpgradeEnabled = False
            }

            If opFD.ShowDialog() <> DialogResult.OK Then
                MsgBox("Загрузка отменена.", MsgBoxStyle.Information, "Обновление словарей")
                Exit Sub
            End If

            Cursor.Current = Cursors.WaitCursor
            Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                cn.Open()
                ' All three tables are cleared and refilled in one transaction, so an error rolls
                ' every table back. The Excel connection is not part of it.
                Dim myTrans As System.Data.OleDb.OleDbTransaction = cn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
                Dim cm As New System.Data.OleDb.OleDbCommand
                cm.Connection = cn
                cm.Transaction = myTrans
                Try
                    Dim strODBCconnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" &
                            opFD.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;"""

                    Using ObjCn As New OleDbConnection(strODBCconnect)
                        ObjCn.Open()

                        Dim sTable As String
                        Dim sDestTable As String
                        Dim strColumns As String
                        For Each kvp As KeyValuePair(Of String, String) In dictTable
                            sTable = "[" & kvp.Value & "$]"
                            sDestTable = kvp.Value & ""
                            strColumns = GetColumns(kvp.Key)
                            cm.CommandText = "DELETE * FROM " & sDestTable
                            cm.ExecuteNonQuery()

                            Dim objCmd = New OleDbCommand("SELECT " & strColumns & " FROM " & sTable, ObjCn)

                            Dim dt As New DataTable
                            Dim daLoad As New OleDbDataAdapter(objCmd)
                            daLoad.Fill(dt)
                            Dim strValues As String
                            Dim strInsertInto As String
                            For Each row As DataRow In dt.Rows
                                strValues = ""
                                For iV As Integer = 0 To dt.Columns.Count - 1
                                    ' Empty cells in columns whose name contains "Дата" become NULL.
                                    ' Every other value is inserted as a quoted string with single
                                    ' quotes doubled.
                                    strValues += IIf(dt.Columns(iV).ColumnName.ToString().Contains("Дата") And row(iV).ToString() = "", ", NULL", ",'" & row(iV).ToString().Replace("'", "''") & "'")
                                Next
                                strInsertInto = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", sDestTable, strColumns, strValues.Substring(1))
                                cm.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", sDestTable, strColumns, strValues.Substring(1))
                                cm.ExecuteNonQuery()
                            Next
                        Next

                        ' The log keeps only the latest import. The full file path goes into the
                        ' Статус column.
                        cm.CommandText = "DELETE * FROM Журнал_Загрузки_Словарей;"
                        cm.ExecuteNonQuery()
                        cm.CommandText = "INSERT INTO Журнал_Загрузки_Словарей (Имя_Файла, Дата_Загрузки, Статус) VALUES('" &
                                    Path.GetFileName(opFD.FileName).Replace("'", "''") & "', '" & Format(Now, "yyyy.MM.dd HH:mm") & "', '" & opFD.FileName.Replace("'", "''") & "')"
                        cm.ExecuteNonQuery()

                        myTrans.Commit()

                        ObjCn.Close()
                    End Using

                Catch ex As Exception
                    myTrans.Rollback()
                    MsgBox(ex.Message)

                Finally
                    cn.Close()
                    cm.Dispose()
                End Try
            End Using

            MsgBox("Работа завершена.", MsgBoxStyle.Information, "Обновление словарей")

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Загрузка словарей")
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string for an unknown number, which makes the SELECT built from it fail.
    ''' </summary>
    Public Function GetColumns(nm As Integer) As String
        Try
            Select Case nm
                Case 3
                    Return "КодСубъектаРФ, НаименованиеСубъектаРФ"
                Case 2
                    Return "КодСубъектаРФ, КодЛесничества, НаименованиеЛесничества"
                Case 1
                    Return "КодСубъектаРФ, КодЛесничества, КодУчЛесничества, НаименованиеУчЛесничества"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function deleteRow(modeDel As String, dtRow As DataGridViewRow) As Boolean
        Dim iVal As Integer = 0
        Dim fn As New List(Of String) From {"КодСубъектаРФ", "КодЛесничества", "КодОбъектаЛС", "PRT",
                                            "КодПороды", "Наименование", "НаименованиеУчЛесничества", "Урочище", "Квартал", "Выделы"}
        'Выдел
        Dim iCol_1 As New List(Of Integer) From {1, 2, 6, 7, 8, 9}
        'Эксплуатация
        Dim iCol_2 As New List(Of Integer) From {1, 4, 6, 7, 8, 9}

        Dim iCol As New List(Of Integer)

        ' The subject filter comes from КодСубъекта, not from the row. True is returned even when
        ' no row matched.
        Dim strSQL As String = "DELETE FROM Данные_14ГЛР" & IIf(modeDel = "1", "", "_Плюс") & " WHERE "
        strSQL += "КодСубъектаРФ='" & Replace(КодСубъекта, "'", "''") & "'"

        Try
            Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                cn.Open()
                ' The grid row must have exactly 15 cells. Cell indexes are used as indexes into
                ' fn, so the grid columns must keep that order.
                If dtRow.Cells.Count <> 15 Then Return False

                ' Mode "1" matches on КодЛесничества, КодОбъектаЛС, НаименованиеУчЛесничества,
                ' Урочище, Квартал and Выделы. Any other mode uses the _Плюс table and matches on
                ' КодПороды instead of КодЛесничества and КодОбъектаЛС.
                iCol = IIf(modeDel = "1", iCol_1, iCol_2)
                For Each iV As Integer In iCol
                    strSQL += String.Format(" AND {0} = '{1}'", fn(iV), dtRow.Cells(iV).Value.ToString().Replace("'", "''"))
                Next


                Dim cm As New System.Data.OleDb.OleDbCommand(strSQL, cn)
                cm.ExecuteNonQuery()

            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Обновление БД: 22-02-2022"

#Region "Изменения кода в форме 14-ГЛР"

    Public Function m_ИзменитьООПТ(mode As Boolean) As Boolean
        Dim tmpSQL As String = ""

        Try
            ОчиститьВход("1")

            Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                cn.Open()
                Dim cm As New System.Data.OleDb.OleDbCommand
                cm.Connection = cn

                For Each tn As String In {"Словарь_Лесничеств"}
                    'Удаляем
                    tmpSQL = String.Format("DROP TABLE {0};", tn)
                    cm.CommandText = tmpSQL
                    cm.ExecuteNonQuery()
                    'Копируем наном
                    'Если mode = true, то из таблиц ООПТ, иначе – из таблиц Лесн
                    tmpSQL = String.Format("SELECT * INTO {0} FROM {0}_{1};", tn, IIf(mode, "ООПТ", "Лесн"))
                    cm.CommandText = tmpSQL
                    cm.ExecuteNonQuery()
                Next

                cm.CommandText = String.Format("UPDATE Версия SET ООПТ={0}", IIf(mode, "True", "False"))
                cm.ExecuteNonQuery()

                cn.Close()
            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Удаление лишних"

    Public Sub n_УдалитьЛишнее()
        Dim codeSubj As String = frmMain.cmbox_СубъектРФ.SelectedValue.ToString()
        Dim codeLch As String = frmMain.cmbox_Лесничество.SelectedValue.ToString()

        Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            cn.Open()
            Try
                Dim cm As New System.Data.OleDb.OleDbCommand
                Dim cm2 As New System.Data.OleDb.OleDbCommand
                cm.Connection = cn
                cm.CommandText = String.Format("DELETE *  FROM Данные_{1}ГЛР where (((Данные_{1}ГЛР.КодСубъектаРФ) <>'{0}'));", codeSubj.Replace("'", "''"), номерГЛР_безООПТ)
                cm.ExecuteNonQuery()
                ' "*" means all forestries. In that case only other subjects are removed, and the
                ' _суб table is left untouched. The Finally block still closes the connection.
                If codeLch = "*" Then Exit Sub

                cm.CommandText = String.Format("DELETE *  FROM Данные_{1}ГЛР  WHERE ( ((Данные_{1}ГЛР.КодЛесничества)<>'{0}'));", codeLch.Replace("'", "''"), номерГЛР_безООПТ)
                cm.ExecuteNonQuery()
                cm.CommandText = String.Format("DELETE *  FROM Данные_{0}ГЛР_суб;", номерГЛР_безООПТ)
                cm.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
                MsgBox("Что-то пошло не так при пересчете значений строк", MsgBoxStyle.Exclamation, "Ошибка в данных")
            Finally
                cn.Close()
            End Try
        End Using
    End Sub

#End Region

#Region "Удаление 10200,10400,10600,10700,10300,10500 во вкладке «Создание условий для развития охотничьей фауны»"
    ''' <summary>
    ''' Runs only for form 16. Rows with codes 10200/10400, 10600/10700 and 10300/10500 are folded
    ''' into one row per pair under the first code of the pair. Rows with 11600 are deleted and
    ''' never re-added.
    ''' </summary>
    Public Sub n_УдалитьСтроки()
        If номерГЛР_безООПТ <> "16" Then Exit Sub

        Dim dict_10gr As New Dictionary(Of String, String) From {{"10200", "10400"},
                                                                 {"10600", "10700"},
                                                                 {"10300", "10500"}}
        Dim prosql As String = ""
        Dim iCnt As Integer = 0

        Using cn As New System.Data.OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            cn.Open()
            Dim trans As OleDbTransaction = Nothing
            Dim dr As OleDb.OleDbDataReader = Nothing

            Try

                Dim cm As New System.Data.OleDb.OleDbCommand
                Dim cm2 As New System.Data.OleDb.OleDbCommand
                cm.Connection = cn

                'Создадим копию таблицы
                cm.CommandText = "SELECT * INTO Данные_16ГЛР2 FROM Данные_16ГЛР"
                ' The copy has to come before the DELETE, because the sums below are read from it.
                ' SELECT INTO fails if Данные_16ГЛР2 already exists, for example if a previous run
                ' stopped before the DROP.
                cm.ExecuteNonQuery()

                trans = cn.BeginTransaction()
                cm.Transaction = trans
                cm2.Transaction = trans

                'Удаляем все строки, у которых КодВидыМероприятий – 11600, 10200,10400,10600,10700,10300 или 10500
                cm.CommandText = "DELETE * FROM Данные_16ГЛР WHERE ((Данные_16ГЛР.КодВидыМероприятий) IN ('11600','10200','10400','10600','10700','10300','10500'))"
                cm.ExecuteNonQuery()

                For Each kvp As KeyValuePair(Of String, String) In dict_10gr
                    ' Example: for one subject and forestry, a 10200 row with ОбъёмУстан 5 and a
                    ' 10400 row with 3 become a single 10200 row with 8.
                    prosql = "SELECT D16.КодСубъектаРФ, D16.КодЛесничества, " &
                                "Sum(D16.ОбъёмУстан) AS [Sum-ОбъёмУстан], " &
                                "Sum(D16.ОбъёмВыполнение) AS [Sum-ОбъёмВыполнение], " &
                                "Sum(D16.ОбъёмВыполнениеЛица) AS [Sum-ОбъёмВыполнениеЛица] " &
                                "FROM Данные_16ГЛР2 AS D16 " &
                                "WHERE (((D16.КодВидыМероприятий)='" & kvp.Key & "' Or (D16.КодВидыМероприятий)='" & kvp.Value & "')) " &
                                "GROUP BY D16.КодСубъектаРФ, D16.КодЛесничества;"

                    cm2.CommandText = prosql
                    cm2.Connection = cn
                    dr = cm2.ExecuteReader()

                    While dr.Read()
                        cm.CommandText = String.Format("INSERT INTO Данные_16ГЛР (ОбъёмУстан, ОбъёмВыполнение, ОбъёмВыполнениеЛица  " &
                                                       ", КодСубъектаРФ , КодЛесничества   , КодВидыМероприятий )  " &
                                                       "VALUES ({0},{1},{2},'{3}','{4}','{5}') ",
                                                       m_ЧислоSQL(dr.GetValue(2)),
                                                       m_ЧислоSQL(dr.GetValue(3)),
                                                       m_ЧислоSQL(dr.GetValue(4)),
                                                       dr.GetValue(0).ToString().Replace("'", "''"), dr.GetValue(1).ToString().Replace("'", "''"), kvp.Key)
                        cm.ExecuteNonQuery()
                    End While

                    dr.Close()
                Next

                trans.Commit()
                trans = Nothing
                cm.CommandText = "DROP  TABLE  Данные_16ГЛР2 "
                cm.ExecuteNonQuery()

            Catch ex As Exception
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
                If trans IsNot Nothing Then
                    trans.Rollback()
                    Dim cmDrop As New System.Data.OleDb.OleDbCommand("DROP  TABLE  Данные_16ГЛР2 ", cn)
                    cmDrop.ExecuteNonQuery()
                End If
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
                MsgBox("Что-то пошло не так при пересчете значений строк", MsgBoxStyle.Exclamation, "Ошибка в данных")
            Finally
                cn.Close()
            End Try
        End Using
    End Sub

    Private Function m_ЧислоSQL(v As Object) As String
        If IsDBNull(v) Then Return "NULL"
        Return Replace(v.ToString(), ",", ".")
    End Function

#End Region

#End Region

End Module
