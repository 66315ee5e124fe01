' Sets up global settings for the chosen form number and mode, lays out the main window's columns,
' and writes filtered rows of the in-memory "Данные" table back to the form's Access table.
' m_НастройкаГлобальныхПеременных either builds a database for each number in a fixed set, or
' recalculates sums and derives the version, project label and strBD path. m_ОбновитьДанные and
' m_ОбновитьДанныеSub then open strBD through strConnBD. Both read номерГЛР_безООПТ to pick a row
' filter and a target table. Both clear that table and reinsert the rows inside one transaction,
' so the table is either fully replaced or left unchanged.
Imports System.Data.OleDb
Partial Module mdlOption
    ''' <summary>
    ''' Table names for the dictionary tables. The 16 entries line up by position with the 16
    ''' queries in listQuerries and the 16 entries in listNumGLR, so an index taken in one array
    ''' must mean the same entry in the others.
    ''' </summary>
    Private listNameTbl() As String = {"Словарь_СубъектовРФ",
                                      "Словарь_Лесничеств",
                                      "Словарь_Лесничеств_БезВсе",
                                      "Сл_Период",
                                      "Сп_ВидПраваПользования",
                                      "Сп_ВидМероприятий_15",
                                      "Сп_ВидМероприятий_16",
                                      "Сп_КатегорииЛесов",
                                      "Словарь_УчЛесничеств",
                                      "Сп_ОбъектЛС_14",
                                      "Сп_Порода",
                                      "Сп_ТипДороги_17",
                                      "Сп_ЦелевоеНазначение_1",
                                      "Сп_СпособЛВ_12",
                                      "Сп_ЛесКультуры_13",
                                      "Сп_Порода_2"
                                     }
    ''' <summary>
    ''' SELECT text for each name in listNameTbl, in the same order. The UNION queries add one
    ''' synthetic "(Все)" row so a list can offer an all-items choice. The Сл_Период filter is fixed
    ''' only once, from номерГЛР_безООПТ as it stands when the module's fields are first
    ''' initialized, so a later change of that number does not alter this string.
    ''' </summary>
    Private listQuerries() As String = {"SELECT * FROM Словарь_СубъектовРФ ORDER BY НаименованиеСубъектаРФ;",
        "SELECT * FROM Словарь_Лесничеств ORDER BY НаименованиеЛесничества UNION SELECT '00','*','(Все)' FROM Словарь_Лесничеств;",
        "SELECT * FROM Словарь_Лесничеств ORDER BY НаименованиеЛесничества;",
        "SELECT * FROM Сл_Период" & IIf({"4", "8", "14"}.Contains(номерГЛР_безООПТ), " WHERE Month(ДатаПереода) = 1", "") & ";",
        "SELECT КодВидПраваПользования, ВидПраваПользования FROM Сп_ВидПраваПользования UNION SELECT '0' As КодВидПраваПользования, '(Все)' As ВидПраваПользования FROM Сп_ВидПраваПользования;",
        "SELECT DISTINCT НомерВкладки, Вкладки FROM Сп_ВидыМероприятий_15 ORDER BY НомерВкладки;",
        "SELECT DISTINCT НомерВкладки, Вкладки FROM Сп_ВидыМероприятий_16 ORDER BY НомерВкладки;",
        "SELECT КодКЛ, НаименованиеКЛ, КодСортировки FROM Сп_КатегорииЛесов  ORDER BY КодСортировки;",
        "SELECT КодСубъектаРФ, КодЛесничества, КодУчЛесничества, НаименованиеУчЛесничества FROM Словарь_УчастковыхЛесничеств;",
        "SELECT КодОбъектаЛС, Наименование FROM Сп_ОбъектЛС_14;",
        "SELECT КодПороды, Наименование FROM Сп_Порода;",
        "SELECT КодТипаДороги, Наименование FROM Сп_ТипДороги_17;",
        "SELECT Сп_ЦелевоеНазначение_1.КодЦН, Сп_ЦелевоеНазначение_1.Наименование FROM Сп_ЦелевоеНазначение_1;",
        "SELECT Сп_СпособЛВ_12.КодСЛ, Сп_СпособЛВ_12.Наименование FROM Сп_СпособЛВ_12;",
        "SELECT Сп_ЛесКультуры_13.КодЛесКультуры, Сп_ЛесКультуры_13.Наименование FROM Сп_ЛесКультуры_13;",
        "SELECT DISTINCT Сп_Порода_2.НомерВкладки, Сп_Порода_2.Вкладки FROM Сп_Порода_2 WHERE ((Not (Сп_Порода_2.НомерВкладки) Is Null)) ORDER BY Сп_Порода_2.НомерВкладки;"
    }

    ''' <summary>
    ''' Each entry is a comma-separated list of номерГЛР-style codes, including suffixed forms such
    ''' as "9_ООПТ". It lines up by position with listNameTbl. For example, the eighth entry "8"
    ''' pairs with Сп_КатегорииЛесов.
    ''' </summary>
    Private listNumGLR As New List(Of String) From {"4,8,9,15,16,14,17,1,12,13,2,9_ООПТ,15_ООПТ,16_ООПТ",
                                   "4,8,9,15,16,14,17,1,12,13,2,9_ООПТ,15_ООПТ,16_ООПТ",
                                   "4,8,9,15,16,14,17,1,12,13,2,9_ООПТ,15_ООПТ,16_ООПТ",
                                   "4,8,9,15,16,14,17,1,12,13,2,9_ООПТ,15_ООПТ,16_ООПТ",
                                   "9,9_ООПТ",
                                   "15,15_ООПТ",
                                   "16,16_ООПТ",
                                   "8",
                                   "14",
                                   "14",
                                   "14",
                                   "17",
                                   "1",
                                   "12",
                                   "13",
                                   "2"}


    ''' <summary>
    ''' Returns True only when the normal path completes. In create-new-version mode it returns
    ''' False after generating the databases, and it also returns False after any exception, which
    ''' it reports in a message box.
    ''' </summary>
    Public Function m_НастройкаГлобальныхПеременных() As Boolean
        Try
            ' In create-new-version mode the loops set номерГЛР and номерГЛР_безООПТ before each
            ' m_СоздатьБДПоНомеруГЛР call, so that routine sees one number at a time. The suffixed
            ' number keeps the mode, while the bare number drives file and table names.
            If mdlПараметры.СоздаемНовуюВерсию Then
                If mdlПараметры.ООПТ_МО_Или_Нет = "МО" Then
                    mdlПараметры.strBD = Application.StartupPath + "\БД_XXX_ГЛР_X.X_МО.mdb"

                    For Each num As String In {"9", "15", "16"}
                        mdlПараметры.номерГЛР = num & "_МО"
                        mdlПараметры.номерГЛР_безООПТ = num
                        m_СоздатьБДПоНомеруГЛР()
                    Next
                ElseIf mdlПараметры.ООПТ_МО_Или_Нет = "ООПТ" Then
                    mdlПараметры.strBD = Application.StartupPath + "\БД_XXX_ГЛР_X.X_ООПТ.mdb"

                    For Each num As String In {"9", "15", "16"}
                        mdlПараметры.номерГЛР = num & "_ООПТ"
                        mdlПараметры.номерГЛР_безООПТ = num
                        m_СоздатьБДПоНомеруГЛР()
                    Next
                ElseIf mdlПараметры.ООПТ_МО_Или_Нет = "ГЛ" Then
                    ' The ГЛ mode uses the same ООПТ template file name as the ООПТ branch. Only
                    ' the suffix written into номерГЛР differs.
                    mdlПараметры.strBD = Application.StartupPath + "\БД_XXX_ГЛР_X.X_ООПТ.mdb"

                    For Each num As String In {"9", "15", "16"}
                        mdlПараметры.номерГЛР = num & "_ГЛ"
                        mdlПараметры.номерГЛР_безООПТ = num
                        m_СоздатьБДПоНомеруГЛР()
                    Next
                Else
                    mdlПараметры.strBD = Application.StartupPath + "\БД_XXX_ГЛР_X.X.mdb"

                    For Each num As String In {"4", "8", "9", "14", "15", "16", "17"}
                        mdlПараметры.номерГЛР = num
                        mdlПараметры.номерГЛР_безООПТ = num
                        m_СоздатьБДПоНомеруГЛР()
                    Next
                End If
                ' The global settings are deliberately left unfinished here: no dictionary
                ' selection or path building takes place after database generation.
                Return False
            Else
                m_ПересчитатьСуммы()
            End If

            ' Picks the version, code and title dictionaries that match the mode. The lookup just
            ' below depends on dict_Version being the set for the current mode.
            If mdlПараметры.ООПТ_МО_Или_Нет = "МО" Then
                mdlПараметры.dict_CodesBD = mdlПараметры.dict_CodesBD_МО
                mdlПараметры.dict_Version = mdlПараметры.dict_Version_МО
                mdlПараметры.dict_Заголовок = mdlПараметры.dict_Заголовок_МО
            ElseIf mdlПараметры.ООПТ_МО_Или_Нет = "ООПТ" Then
                mdlПараметры.dict_CodesBD = mdlПараметры.dict_CodesBD_ООПТ
                mdlПараметры.dict_Version = mdlПараметры.dict_Version_ООПТ
                mdlПараметры.dict_Заголовок = mdlПараметры.dict_Заголовок_ООПТ
            ElseIf mdlПараметры.ООПТ_МО_Или_Нет = "ГЛ" Then
                mdlПараметры.dict_CodesBD = mdlПараметры.dict_CodesBD_ГЛ
                mdlПараметры.dict_Version = mdlПараметры.dict_Version_ГЛ
                mdlПараметры.dict_Заголовок = mdlПараметры.dict_Заголовок_ГЛ
            Else
                mdlПараметры.dict_CodesBD = mdlПараметры.dict_CodesBD_Base
                mdlПараметры.dict_Version = mdlПараметры.dict_Version_Base
                mdlПараметры.dict_Заголовок = mdlПараметры.dict_Заголовок_Base
            End If

            ' The lookup key is the suffixed номерГЛР, not the bare number. If the key is missing,
            ' TryGetValue sets appVersion to Nothing, and the project label and file name below
            ' then get an empty version part.
            mdlПараметры.dict_Version.TryGetValue(mdlПараметры.номерГЛР, mdlПараметры.appVersion)
            ' Builds the project label from four parts. For example, with номерГЛР_безООПТ "9",
            ' дефис_ООПТ "-", mode "ООПТ" and appVersion "v", the label is "9-ГЛР-ООПТ_v".
            mdlПараметры.appProject = String.Format("{0}-ГЛР{1}{2}_{3}", mdlПараметры.номерГЛР_безООПТ, mdlПараметры.дефис_ООПТ, mdlПараметры.ООПТ_МО_Или_Нет, mdlПараметры.appVersion)
            mdlПараметры.appInfoTech = String.Format("© ФГБУ «Brinevik», 2025 (версия {0}){1} Информационная поддержка (495) 555-01-23 доб. 100, 101{2}", mdlПараметры.appVersion, vbCrLf, vbCrLf)
            ' Replaces any template path set earlier with the real database file for this number,
            ' mode and version. With the same example values as above, it gives
            ' StartupPath\БД_9_ГЛР-ООПТ_v.mdb.
            mdlПараметры.strBD = String.Format("{0}\БД_{1}_ГЛР{2}{3}_{4}.mdb", Application.StartupPath, mdlПараметры.номерГЛР_безООПТ, mdlПараметры.дефис_ООПТ, mdlПараметры.ООПТ_МО_Или_Нет, mdlПараметры.appVersion)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the column widths of the main form's TableLayoutPanel7. Columns listed in dict_Columns
    ''' are shown by percent or hidden at absolute width 0. The remaining columns share the space by
    ''' percent.
    ''' </summary>
    Public Sub m_ВидГлавной(ByRef frm As frmMain)
        Dim Show_search As Boolean = False
        Dim SearchFieldPercent As Decimal = 0
        Try
            Show_search = False

            Dim dict_Columns As New Dictionary(Of Integer, Boolean) From {{0, Show_search},
                                                                          {3, False}}
            ' Show_search is False, so both conditions evaluate false and SearchFieldPercent stays
            ' 0.
            SearchFieldPercent = IIf(Show_search And 0, 25.0, IIf(Show_search Or 0, 33.0, 0))

            ' заполняем словарь данными для настройки ширины столбцов
            '  Стандарт => Процент, а Поиск =>Абсолют

            For Each kvp In dict_Columns
                ' ColumnStyle is a reference type, so changing colStyle changes the panel's own
                ' style. With both entries False, columns 0 and 3 become absolute width 0, which
                ' hides them.
                Dim colStyle As ColumnStyle = frm.TableLayoutPanel7.ColumnStyles(kvp.Key)
                colStyle.SizeType = IIf(kvp.Value, SizeType.Percent, SizeType.Absolute)
                colStyle.Width = IIf(kvp.Value, SearchFieldPercent, 0)
            Next

            ' заполняем настройками ширину столбцов, которых нет в словаре
            For i As Integer = 0 To 3
                ' Skips columns already handled by the dictionary. The loop bound 3 assumes the
                ' panel has at least four column styles, or indexing throws and the message box
                ' reports it.
                If dict_Columns.Keys.Contains(i) Then Continue For
                Dim colStyle As ColumnStyle = frm.TableLayoutPanel7.ColumnStyles(i)

                colStyle.SizeType = SizeType.Percent

                ' With SearchFieldPercent at 0, columns 1 and 2 each get 50 percent, so together
                ' they fill the width left by the two hidden columns.
                colStyle.Width = IIf(SearchFieldPercent <> 0, SearchFieldPercent, 50.0)
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибки при изменении вида главной страницы!")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the contents of Данные_&lt;n&gt;ГЛР with the rows of ds.Tables("Данные") that pass
    ''' the filter for номерГЛР_безООПТ. Display-only columns are dropped before the insert. Returns
    ''' False after a rolled-back failure.
    ''' </summary>
    Public Function m_ОбновитьДанные(ByRef frm As frmContracts) As Boolean
        ' Row filters in DataTable.Select syntax, keyed by the bare form number. A row is kept
        ' when at least one of its value columns is non-zero, non-empty or dated, so blank rows
        ' are not written.
        Dim dictNumGRL As New Dictionary(Of String, String) From {
            {
                "9", "Древесина<>0 OR ДревОст<>0 OR Живица<>0 Or НедрРес<>0 Or ПищРес<>0 OR Охота<>0 OR СелХоз<>0 OR Наука<>0 OR Рекреац<>0 OR ЛеснПлант<>0 OR ПлодЯгод<>0 OR Саженцы<>0 OR Геолог<>0 OR Водохран<>0 OR ЛинОбъект<>0 OR ДревИные<>0 OR Религия<>0 OR ИныеВиды<>0 OR ДревесинаГа<>0 or ИзыскательскиеРаботы<>0"
            },
            {
                "15", "ОбъёмУстан<>0 Or ОбъёмВыполнение<>0 Or ОбъёмВыполнениеЛица<>0"
            },
            {
                "16", "ОбъёмУстан<>0 Or ОбъёмВыполнение<>0 Or ОбъёмВыполнениеЛица<>0"
            },
            {
                "4", "РеквизитМатНомер <>'' OR Not (РеквизитМатДата IS NULL) OR РеквизитКоНомер<>'' OR NOT(РеквизитКоДата IS NULL) OR Площадь<>0 Or КолКвартал<>0 OR КолВыдел<>0 Or ПлощадьКроме<>0"
            },
            {
                "8", "РЛОбъёмВсего <> 0 OR РЛОбъёмХвИтого <> 0 OR РЛОбъёмХвСосна <> 0 OR РЛОбъёмХвЕль <> 0 OR РЛОбъёмХвДругие <> 0 OR РЛОбъёмТвИтого <> 0 OR РЛОбъёмТвДуб <> 0 OR РЛОбъёмТвБук <> 0 OR РЛОбъёмТвДругие <> 0 OR РЛОбъёмМяИтого <> 0 OR РЛОбъёмМяБерёза <> 0 OR РЛОбъёмМяОсина <> 0 OR РЛОбъёмМяДругие <> 0 OR ФОбъёмВсего <> 0 OR ФОбъёмХвИтого <> 0 OR ФОбъёмХвСосна <> 0 OR ФОбъёмХвЕль <> 0 OR ФОбъёмХвДругие <> 0 OR ФОбъёмТвИтого <> 0 OR ФОбъёмТвДуб <> 0 OR ФОбъёмТвБук <> 0 OR ФОбъёмТвДругие <> 0 OR ФОбъёмМяИтого <> 0 OR ФОбъёмМяБерёза <> 0 OR ФОбъёмМяОсина <> 0 OR ФОбъёмМяДругие <> 0"
            },
            {
                "14", ""
            },
            {
                "17", "[1ЛВ] <>0  Or [2ЛВ] <>0 Or [3ЛВ] <>0  Or [4ЛВ] <>0 Or ВсегоЛВ <>0  Or [1ЛХ] <>0  Or [2ЛХ] <>0 Or ВсегоЛХ <>0 Or ВсегоОП <>0 Or АрендаОП <>0 Or Всего <>0"
            },
            {
                "1", "ОбщаяПлощадьЛесов <>0 "
            },
            {
                "12", "ЛЗВЛесовосстановлениеИтого <>0 or НЗИтого <>0"
            },
            {
                "13", " ЛесНасажденияВсегоПО <>0 or  НесомкнувшиесяВсегоПО <>0 or  ЛесНасажденияПГ <>0 or  ПогиблоПГ <>0 or  ВырубленоПГ <>0 or  ЛесНасажденияПринято <>0 or  НесомкнувшиесяПринято <>0 or  ЛесНасажденияПередано <>0 or  НесомкнувшиесяПередано <>0 or  ПроведеноЛВМероприятий <>0 or  ЛесНасаждения <>0 or  НесомкнувшиесяВсего <>0 or  НесомкнувшиесяНеуд <>0 or  Списано  <>0"
            },
            {
                "2", "ВозрастРубки <>0 or ПлощадьВсего <>0 or ЗапасВсего <>0 or СреднийПриростОбщий <>0 or ВозрастСредний <>0"
            }
            }

        ' Display-only columns that are removed before the insert, because the target table is
        ' given only the data columns.
        Dim colФиксToDesign As New List(Of String) From {
            "ВидПраваПользования",
            "Наименование",
            "ЕдИзмЛ",
            "Доступ",
            "Сумма",
            "НомерВкладки",
            "Вкладки",
            "Сумма2",
            "Меньше",
            "КодСтроки",
            "БольшеСуммы"
        }

        Dim Querry, strColumns As String
        Querry = ""
        strColumns = ""
        ' Form 14 has an empty filter and is never written here. The early return happens before
        ' validation and before any database access.
        If mdlПараметры.номерГЛР = "14" Then
            Return True
        End If
        ' Validates the form's active control so that a value still being edited can reach the
        ' bound data before the rows are read.
        frm.Validate()

        Using oleconBD As New OleDbConnection(String.Format(strConnBD, strBD))
            oleconBD.Open()
            ' The delete and every insert share this transaction. A failure part-way rolls back to
            ' the previous table contents instead of leaving the table half filled.
            Dim tran As OleDbTransaction = oleconBD.BeginTransaction(IsolationLevel.ReadCommitted)
            Dim comand As New OleDbCommand

            Dim dtData As DataTable
            Dim rowsSelected() As DataRow

            comand.Connection = oleconBD
            comand.Transaction = tran
            Try

                ' The table name uses the bare number, so suffixed modes such as 9_ООПТ write to
                ' the same Данные_9ГЛР table.
                dictNumGRL.TryGetValue(номерГЛР_безООПТ, Querry)
                ' The delete runs whatever the filter finds. If no row qualifies, the commit
                ' leaves the table empty.
                comand.CommandText = "DELETE FROM Данные_" + номерГЛР_безООПТ + "ГЛР;"
                comand.ExecuteNonQuery()
                rowsSelected = ds.Tables("Данные").Select(Querry)
                If rowsSelected.Count > 0 Then
                    dtData = rowsSelected.CopyToDataTable
                    dtData.TableName = "Данные_"
                    ' Columns.Remove throws if the column is absent. That exception leads to a
                    ' rollback and a False result.
                    dtData.Columns.Remove("НаименованиеЛесничества")
                    ' Iterates backwards so that removing a column does not shift the indices
                    ' still to be visited.
                    For i As Integer = dtData.Columns.Count - 1 To 0 Step -1
                        If colФиксToDesign.Contains(dtData.Columns(i).ColumnName) Then
                            dtData.Columns.Remove(dtData.Columns(i).ColumnName)
                        End If
                    Next
                    Dim strColValue As String = ""
                    ' The column order here fixes both the INSERT column list and the parameter
                    ' order. OleDb binds "?" placeholders by position and ignores the "p" names.
                    Dim listCol As List(Of String) = (From col As DataColumn In dtData.Columns
                                                      Select (col.ColumnName)).ToList()
                    strColumns = String.Join(",", listCol)
                    For Each dr As DataRow In dtData.Rows

                        strColValue = ""
                        comand.Parameters.Clear()

                        Dim command As String
                        For i As Integer = 0 To dtData.Columns.Count - 1
                            ' One placeholder per column. For three columns, strColValue becomes
                            ' ",?,?,?", and Substring(1) trims the leading comma to give "?,?,?".
                            strColValue += ",?"
                            ' An empty value in a column whose name contains "Дата" is sent as
                            ' DBNull, so the date field gets no value rather than an empty string.
                            ' Every other value is sent as its text, for example 12.5 as "12.5".
                            comand.Parameters.AddWithValue("p" & i, IIf(dtData.Columns(i).ColumnName.ToString().Contains("Дата") And dr(i).ToString = "", DBNull.Value, dr(i).ToString))
                        Next
                        command = String.Format("INSERT INTO Данные_{0}ГЛР ({1}) VALUES ({2})", номерГЛР_безООПТ, strColumns, strColValue.Substring(1))
                        ' For form 8 with columns a, b, c, this produces "INSERT INTO Данные_8ГЛР
                        ' (a,b,c) VALUES (?,?,?)".
                        comand.CommandText = String.Format("INSERT INTO Данные_{0}ГЛР ({1}) VALUES ({2})", номерГЛР_безООПТ, strColumns, strColValue.Substring(1))
                        comand.ExecuteNonQuery()
                    Next
                End If
                tran.Commit()
            Catch ex As Exception
                ' The rollback restores the rows that the DELETE removed. Returning from inside
                ' Using still disposes the connection.
                tran.Rollback()
                MsgBox("Ошибка при обновлении данных: " + vbCrLf + ex.Message.ToString(), MsgBoxStyle.Exclamation, "Ошибка")
                Return False
            Finally
            End Try
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Same rewrite as m_ОбновитьДанные, but it targets the Данные_&lt;n&gt;ГЛР_суб tables and has
    ''' filters only for forms 1, 12 and 13. It keeps НаименованиеЛесничества and has no early
    ''' return for form 14.
    ''' </summary>
    Public Function m_ОбновитьДанныеSub(ByRef frm As frmContractsS) As Boolean
        Dim dictNumGRL As New Dictionary(Of String, String) From {
            {
                "1", "ОбщаяПлощадьЛесов <>0"
            },
            {
                "12", "ЛЗВЛесовосстановлениеИтого <>0 OR НЗИтого <>0"
            },
            {
                "13", " ЛесНасажденияВсегоПО <>0 or  НесомкнувшиесяВсегоПО <>0 or  ЛесНасажденияПГ <>0 or  ПогиблоПГ <>0 or  ВырубленоПГ <>0 or  ЛесНасажденияПринято <>0 or  НесомкнувшиесяПринято <>0 or  ЛесНасажденияПередано <>0 or  НесомкнувшиесяПередано <>0 or  ПроведеноЛВМероприятий <>0 or  ЛесНасаждения <>0 or  НесомкнувшиесяВсего <>0 or  НесомкнувшиесяНеуд <>0 or  Списано  <>0"
            }
            }

        Dim colФиксToDesign As New List(Of String) From {
            "ВидПраваПользования",
            "Наименование",
            "ЕдИзмЛ",
            "Доступ",
            "Сумма",
            "НомерВкладки",
            "Вкладки",
            "Сумма2",
            "Меньше",
            "КодСтроки",
            "БольшеСуммы"
        }


        Dim Querry, strColumns As String
        Querry = ""
        strColumns = ""

        frm.Validate()

        Using oleconBD As New OleDbConnection(String.Format(strConnBD, strBD))
            oleconBD.Open()
            Dim tran As OleDbTransaction = oleconBD.BeginTransaction(IsolationLevel.ReadCommitted)
            Dim comand As New OleDbCommand

            Dim dtData As DataTable
            Dim rowsSelected() As DataRow

            comand.Connection = oleconBD
            comand.Transaction = tran
            Try

                ' Uses the same bare-number key as the main update, so a suffixed mode still
                ' selects the filter and the _суб table of its base form.
                dictNumGRL.TryGetValue(номерГЛР_безООПТ, Querry)
                comand.CommandText = "DELETE FROM Данные_" + номерГЛР_безООПТ + "ГЛР_суб;"
                comand.ExecuteNonQuery()
                rowsSelected = ds.Tables("Данные").Select(Querry)
                If rowsSelected.Count > 0 Then
                    dtData = rowsSelected.CopyToDataTable
                    dtData.TableName = "Данные_"
                    ' Iterates backwards for the same reason as in the main update. Unlike there,
                    ' НаименованиеЛесничества is not removed first, so it stays in the column list
                    ' and the insert includes it.
                    For i As Integer = dtData.Columns.Count - 1 To 0 Step -1
                        If colФиксToDesign.Contains(dtData.Columns(i).ColumnName) Then
                            dtData.Columns.Remove(dtData.Columns(i).ColumnName)
                        End If
                    Next
                    Dim strColValue As String = ""
                    Dim listCol As List(Of String) = (From col As DataColumn In dtData.Columns
                                                      Select (col.ColumnName)).ToList()
                    strColumns = String.Join(",", listCol)
                    For Each dr As DataRow In dtData.Rows

                        strColValue = ""
                        comand.Parameters.Clear()

                        Dim command As String
                        For i As Integer = 0 To dtData.Columns.Count - 1
                            strColValue += ",?"
                            ' Applies the same date rule as the main update: an empty "Дата" value
                            ' becomes DBNull, and any other value is sent as text in column order.
                            comand.Parameters.AddWithValue("p" & i, IIf(dtData.Columns(i).ColumnName.ToString().Contains("Дата") And dr(i).ToString = "", DBNull.Value, dr(i).ToString))
                        Next
                        command = String.Format("INSERT INTO Данные_{0}ГЛР_суб ({1}) VALUES ({2})", номерГЛР_безООПТ, strColumns, strColValue.Substring(1))
                        comand.CommandText = String.Format("INSERT INTO Данные_{0}ГЛР_суб ({1}) VALUES ({2})", номерГЛР_безООПТ, strColumns, strColValue.Substring(1))
                        comand.ExecuteNonQuery()
                    Next
                End If
                ' The commit makes the delete and all inserts visible together. The catch below
                ' rolls back and reports the error instead.
                tran.Commit()
            Catch ex As Exception
                tran.Rollback()
                MsgBox("Ошибка при обновлении данных: " + vbCrLf + ex.Message.ToString(), MsgBoxStyle.Exclamation, "Ошибка")
                Return False
            Finally
            End Try
        End Using

        Return True
    End Function
End Module
