Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Partial Module mdlOption

    ''' <summary>
    ''' Each index j is read from three lists at once: listQuerries gives the SELECT, listNumGLR
    ''' gives the numbers the entry applies to, and listNameTbl names the DataTable. The method
    ''' returns True after the loop finishes, and False on a count mismatch or on any exception.
    ''' </summary>
    Public Function m_ВзятьСловари() As Boolean
        Dim maxIndex As Integer
        Dim strSelect As String = ""
        Dim nGLR As String = ""

        Try
            ' Only listNameTbl and listQuerries are compared here. listNumGLR is indexed by the
            ' same j, so if it is shorter, the out-of-range read is caught below and turned into
            ' False.
            If listNameTbl.Count <> listQuerries.Count Then Return False

            ' One connection stays open for the whole loop. strBD fills the {0} slot of the
            ' strConnBD pattern.
            Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                conn.Open()
                'добавление словарей и ведущих таблиц в dataSet  ds()
                maxIndex = listNameTbl.Count - 1
                For j As Integer = 0 To maxIndex
                    strSelect = listQuerries(j)
                    nGLR = listNumGLR(j)

                    ' This is a substring test on the listNumGLR text. Entries that fail it are
                    ' skipped, and any table already stored under that name is left as it was.
                    If nGLR.Contains(номерГЛР_безООПТ) Then
                        Using adapter As New OleDb.OleDbDataAdapter(strSelect, conn)
                            Dim tab As New DataTable(listNameTbl(j))
                            adapter.Fill(tab)

                            ' DataSet.Tables.Add throws for a name that already exists. Removing
                            ' the old table first lets this method run again and replace each
                            ' table with freshly filled data.
                            If ds.Tables.Contains(listNameTbl(j)) Then ds.Tables.Remove(listNameTbl(j))
                            ds.Tables.Add(tab)
                        End Using
                    End If
                Next
            End Using

            Return True
        Catch ex As Exception
            ' Tables filled before the failing entry stay in ds, and the exception itself is
            ' discarded.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With param True and a non-empty codeSub, one row is stored in Вход and КодСубъекта is set.
    ''' m_ДоступнФормы(param) follows in every case. There is no Try here, so a failing open or
    ''' insert propagates to the caller and m_ДоступнФормы is not reached.
    ''' </summary>
    Public Sub ИзменитьВход(param As Boolean, codeSub As String, codeLesn As String)

        If param = True Then
            If Not String.IsNullOrEmpty(codeSub) Then
                Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                    conn.Open()
                    Dim CMD As New OleDbCommand With {.Connection = conn}

                    ' OleDb binds ? placeholders by position and ignores parameter names. Since no
                    ' column list is given, codeSub and codeLesn land in the first and second
                    ' columns of Вход in the order they are added.
                    CMD.CommandText = "INSERT INTO Вход VALUES(?, ?)"
                    CMD.Parameters.AddWithValue("@codeSub", codeSub)
                    ' A Nothing codeLesn is stored as an empty string, so this insert never passes
                    ' a null for the second column.
                    CMD.Parameters.AddWithValue("@codeLesn", If(codeLesn, ""))
                    CMD.ExecuteNonQuery()

                    КодСубъекта = codeSub
                End Using
            End If
        End If

        ' This also runs when param is False or codeSub is empty, so the form state always follows
        ' param.
        m_ДоступнФормы(param)
    End Sub

    ''' <summary>
    ''' Очистка таблиц БД
    ''' </summary>
    ''' <param name="tag_">
    ''' tag_=8 - очистка БД без таблиц Вход и ПериодОтчета, иначе - смена организации (удалить все данные)
    ''' </param>
    Public Function ОчиститьВход(ByVal tag_ As String) As Boolean
        ' The result is True only after the user confirms and every DELETE has run. Choosing No,
        ' or any error, gives False.
        Try
            Dim message As String

            ' The message text and the caption below use the same tag_ = 8 test as the table
            ' filter. ChrW(160) is a non-breaking space, which keeps the last word pair together
            ' when the message box wraps.
            message = "ВНИМАНИЕ!" & vbNewLine &
                        "При " & IIf(tag_ = 8, "очистке БД", "изменении наименования организации") & " будут удалены все данные! " & vbNewLine &
                        "Для продолжения нажмите ДА." & vbNewLine &
                        "Для отмены нажмите" & ChrW(160) & "НЕТ."

            Dim press As DialogResult = MessageBox.Show(message, IIf(tag_ = 8, "Очистка БД " & номерГЛР_безООПТ & "-ГЛР", "Смена организации"), MessageBoxButtons.YesNo, MessageBoxIcon.Information)

            ' Exit Function leaves the function's default result, False, and the database is not
            ' touched.
            If press = Windows.Forms.DialogResult.No Then Exit Function

            Dim CMD As New OleDbCommand

            Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                conn.Open()

                ' Each listTables entry is put into the SQL text as a table name, so the list must
                ' hold exact table names from the database.
                For Each column In listTables

                    If tag_ = 8 And {"Вход", "ПериодОтчета"}.Contains(column) Then Continue For

                    ' Each DELETE runs as its own command without a transaction. If a later table
                    ' fails, the tables emptied before it stay empty while the Catch reports
                    ' failure.
                    CMD = New OleDbCommand With {.Connection = conn}
                    CMD.CommandText = String.Format("DELETE FROM {0}", column)
                    CMD.ExecuteNonQuery()

                Next

            End Using

            ' fileProtocol is handled only after all deletes succeed, so an error in the loop
            ' skips this step.
            WriterTXT(fileProtocol, "", False)
            ' Only the non-8 path turns form access off. Clearing with 8 leaves the access state
            ' unchanged.
            If tag_ <> 8 Then m_ДоступнФормы(False)

            MsgBox(IIf(tag_ = 8, "Данные очищены", "Программа готова к настройке организации."), MsgBoxStyle.Information, "Выполнено")
            Return True
        Catch ex As Exception
            ' Any exception here, including one from opening the connection, is reduced to this
            ' message and a False result.
            MsgBox("Ошибка при попытке очистить БД", MsgBoxStyle.Exclamation, "Oшибка")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ReadLine is called until it returns Nothing, and each line is added to a new list without
    ''' its line break. An empty file gives an empty list. nameFile is ByRef but is never assigned.
    ''' </summary>
    Public Function ReaderTXT(ByRef nameFile As String) As List(Of String)
        ReaderTXT = New List(Of String)

        Dim lineTXT = ""
        Dim objReader As New System.IO.StreamReader(nameFile)

        Do
            lineTXT = objReader.ReadLine()

            ' The loop condition is tested only after the body runs, so this check keeps the final
            ' Nothing from ReadLine out of the list.
            If lineTXT IsNot Nothing Then ReaderTXT.Add(lineTXT)
        Loop While Not lineTXT Is Nothing
        objReader.Close()
    End Function

    ''' <summary>
    ''' Each name in nameFolders is checked under Application.StartupPath. "АрхивыДляПересылки" and
    ''' "Загрузка" are created when missing. Any other missing folder shows a message and returns
    ''' False at once, so later names are not checked. True means every folder exists.
    ''' </summary>
    Public Function m_ПроверкаСуществНеобхПапок() As Boolean
        For Each nameFolder In nameFolders
            If Directory.Exists(Application.StartupPath & "\" & nameFolder) = False Then
                If {"АрхивыДляПересылки", "Загрузка"}.Contains(nameFolder) = True Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\" & nameFolder)
                Else
                    MsgBox("Невозможно запустить программу: " + vbNewLine +
                           "в директории с программой нет папки " & nameFolder & ", необходимой для работы программы!", MsgBoxStyle.Exclamation, "Запуск")
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the first column of the first row of ПериодОтчета. It returns "" when the table has
    ''' no rows, or after showing a message when the query fails.
    ''' </summary>
    Public Function ВзятьПериодОтчета() As String
        Try
            Using Conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                Conn.Open()

                Dim sqlCmd As New OleDbCommand("SELECT * FROM ПериодОтчета", Conn)
                Dim sqlReader As OleDbDataReader = sqlCmd.ExecuteReader()

                If sqlReader.HasRows = True Then
                    While sqlReader.Read()
                        ' Returning inside the While uses only the first row. Leaving through the
                        ' Using block closes the connection.
                        Return sqlReader(0)
                    End While
                End If
            End Using
        Catch ex As Exception
            MsgBox("Ошибка при взятии инфо об периоде отчета: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The whole content of ПериодОтчета is replaced by a single date: every row is deleted first,
    ''' then dateReport is inserted. ВзятьПериодОтчета therefore reads back this value.
    ''' </summary>
    Public Sub ВводПериодОтчета(ByVal dateReport As String)
        Try
            Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
                conn.Open()
                Dim CMD As New OleDbCommand With {.Connection = conn}

                ' If the insert below fails, this delete has already run and is not undone, so the
                ' table is left empty.
                CMD.CommandText = String.Format("DELETE FROM ПериодОтчета")
                CMD.ExecuteNonQuery()

                ' Day, Month and Year fill slots {0}, {1} and {2}, and the pattern puts {1} first.
                ' So day 5, month 3, year Y becomes #3/5/Y#, a month-first literal. Date.Parse
                ' uses the current culture, and an unparsable dateReport throws into the Catch.
                CMD.CommandText = String.Format("INSERT INTO ПериодОтчета VALUES (#{1}/{0}/{2}#)",
                                                        Date.Parse(dateReport).Day,
                                                        Date.Parse(dateReport).Month,
                                                        Date.Parse(dateReport).Year)
                CMD.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            MsgBox("Ошибка при вводе отчета: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the column captions for the report chosen by номерГЛР_безООПТ, in column order. An
    ''' unmatched number falls through to {""}, which is a one-element array, not an empty one.
    ''' </summary>
    Public Function nameColumns() As String()
        If номерГЛР_безООПТ = 9 Then
            ' There are 25 captions: КС, КЛ, Лесничество and id, followed by 21 usage columns.
            Return {"КС", "КЛ", "Лесничество", "id",
                    "Право пользования", "Заготовка древесины, га",
                    "Заготовка древесины, тыс. куб. м", "Заготовка древесины при остальных видах, тыс. куб. м",
                    "Заготовка живицы, тонн", "Заготовка и сбор недревесных лесн. ресурсов, га",
                    "Заготовка пищевых лесн. ресурсов и сбор лек. растений, га", "Осуществление видов дея-ти в сфере охотнич. хоз-ва, га",
                    "Ведение сельского хоз-ва, га", "Осуществление научно- исследоват. дея-ти, га",
                    "Осуществление рекреационной дея-ти, га", "Создание лесн. плантаций и их экспл-ия, га",
                    "Выращивание лесн. плодовых, ягодных и пр. растений, га", "Осуществление геолог. изуч. недр, разведка и добыча пол. иск., га",
                    "Строительство и экспл-ия водохранилищ и иных вод. объектов, га", "Строительство, рекон-ия, экспл-ия лин. объектов, га",
                    "Переработка древесины и иных лесн. ресурсов, га", "Осуществление религиозной дея-ти, га",
                    "Выращивание посад. материала лесн. растений, тыс. шт", "Иные виды, га",
                    "Выполнение изыск. работ, га"}
        ElseIf номерГЛР_безООПТ = "15" Then
            ' There are 15 captions. Сумма, Сумма2, Меньше and НомерВкладки sit between the key
            ' columns and the three annual-volume columns.
            Return {"КС", "КЛ", "Лесничество", "КM",
                    "Виды мероприятий", "Ед. изм.", "Доступ", "Код стр.",
                    "Сумма", "Сумма2",
                    "Меньше", "НомерВкладки", "Годовой объем мероприятий, УСТАНОВЛЕННЫЙ лесным планом  или лесохозяйственным регламентом",
                    "Годовой объем мероприятий, ВЫПОЛНЕННЫЙ, всего",
                    "Годовой объем мероприятий, ВЫПОЛНЕННЫЙ, в том числе лицами, использующими леса"}
        ElseIf номерГЛР_безООПТ = "16" Then
            ' This is the same layout as "15", except that БольшеСуммы and Вкладка replace Сумма,
            ' Сумма2, Меньше and НомерВкладки, giving 13 captions.
            Return {"КС", "КЛ", "Лесничество", "КM",
                    "Виды мероприятий", "Ед. изм.", "Доступ", "Код стр.",
                    "БольшеСуммы", "Вкладка",
                    "Годовой объем мероприятий, УСТАНОВЛЕННЫЙ лесным планом  или лесохозяйственным регламентом",
                    "Годовой объем мероприятий, ВЫПОЛНЕННЫЙ, всего",
                    "Годовой объем мероприятий, ВЫПОЛНЕННЫЙ, в том числе лицами, использующими леса"}
        ElseIf номерГЛР_безООПТ = "2" Then
            Return {"КС", "КЛ", "Лесничество", "КодПороды", "Наименование", "Код стр.",
                    "Доступ", "Сумма", "Сумма2", "Вкладки",
                    "Возраст рубки", "Покрытые, всего, га", "в т.ч. молодняки 1 класса, га", "в т.ч. молодняки 2 класса, га",
                    "в т.ч. средневозрастные всего, га", "в т.ч. включенные в расчет главного пользования, га",
                    "в т.ч. приспеващие, га", "в т.ч. спелые и перестойные, га",
                    "в т.ч. перестойные, га", "Общий запас, всего, млн куб. м",
                    "Общий запас, молодняки 1 класса, млн куб. м", "Общий запас, молодняки 2 класса, млн куб. м",
                    "Общий запас, средневозрастные, млн куб. м", "Общий запас, приспеващие, млн куб. м",
                    "Общий запас, спелые и перестойные, млн куб. м", "Общий запас, в т.ч. перестойные, млн куб. м",
                    "Общий средний прирост, млн куб. м", "Средний возраст, лет"}
        ElseIf номерГЛР_безООПТ = "4" Then
            ' There are 12 captions. The two requisites appear as number/date pairs, each pair
            ' split into two columns.
            Return {"КС", "КЛ", "Лесничество", "Уч. лесничество",
                    "Реквизиты об определении лесничеств и их границ, номер",
                    "Реквизиты об определении лесничеств и их границ, дата",
                    "Реквизиты о внесении изменений в приказы о границах, номер",
                    "Реквизиты о внесении изменений в приказы о границах, дата",
                    "Площадь, га",
                    "Кол-во лесн. кварталов, шт.",
                    "Кол-во лесотаксац. выделов, шт",
                    "Кроме того площадь лесов, без лесоустр-ва, га"}
        ElseIf номерГЛР_безООПТ = "8" Then
            ' Unlike the other branches, Лесничество comes before КС. Eleven leading columns are
            ' followed by two blocks of 15, one for РАСЧЁТНОЙ and one for ФАКТИЧЕСКОГО, each in
            ' the same species order, for 41 captions.
            Return {"Лесничество", "КС", "КЛ", "КодКЛ", "КодВидаРубок", "Виды рубок", "Доступ",
                    "Сумма", "Сумма2", "Ед. изм.", "Код стр.",
                    "Объем РАСЧЁТНОЙ лесосеки, ВСЕГО",
                    "Объем РАСЧЁТНОЙ лесосеки по хвойному хоз-ву, ИТОГО",
                    "Объем РАСЧЁТНОЙ лесосеки по хвойному хоз-ву, в т.ч.: сосна",
                    "Объем РАСЧЁТНОЙ лесосеки по хвойному хоз-ву, в т.ч.: ель",
                    "Объем РАСЧЁТНОЙ лесосеки по хвойному хоз-ву, в т.ч.: др. породы",
                    "Объем РАСЧЁТНОЙ лесосеки по твёрдолиств. хоз-ву, ИТОГО",
                    "Объем РАСЧЁТНОЙ лесосеки по твёрдолиств. хоз-ву, в т.ч.: дуб",
                    "Объем РАСЧЁТНОЙ лесосеки по твёрдолиств. хоз-ву, в т.ч.: бук",
                    "Объем РАСЧЁТНОЙ лесосеки по твёрдолиств. хоз-ву, в т.ч.: ясень",
                    "Объем РАСЧЁТНОЙ лесосеки по твёрдолиств. хоз-ву, в т.ч.: др. породы",
                    "Объем РАСЧЁТНОЙ лесосеки по мягколиств. хоз-ву, ИТОГО",
                    "Объем РАСЧЁТНОЙ лесосеки по мягколиств. хоз-ву, в т.ч.: береза",
                    "Объем РАСЧЁТНОЙ лесосеки по мягколиств. хоз-ву, в т.ч.: осина",
                    "Объем РАСЧЁТНОЙ лесосеки по мягколиств. хоз-ву, в т.ч.: липа",
                    "Объем РАСЧЁТНОЙ лесосеки по мягколиств. хоз-ву, в т.ч.: др. породы",
                    "Объем ФАКТИЧЕСКОГО исп-ия, ВСЕГО",
                    "Объем ФАКТИЧЕСКОГО исп-ия по хвойному хоз-ву, ИТОГО",
                    "Объем ФАКТИЧЕСКОГО исп-ия по хвойному хоз-ву, в т.ч.: сосна",
                    "Объем ФАКТИЧЕСКОГО исп-ия по хвойному хоз-ву, в т.ч.: ель",
                    "Объем ФАКТИЧЕСКОГО исп-ия по хвойному хоз-ву, в т.ч.: др. породы",
                    "Объем ФАКТИЧЕСКОГО исп-ия по твёрдолиств. хоз-ву, ИТОГО",
                    "Объем ФАКТИЧЕСКОГО исп-ия по твёрдолиств. хоз-ву, в т.ч.: дуб",
                    "Объем ФАКТИЧЕСКОГО исп-ия по твёрдолиств. хоз-ву, в т.ч.: бук",
                    "Объем ФАКТИЧЕСКОГО исп-ия по твёрдолиств. хоз-ву, в т.ч.: ясень",
                    "Объем ФАКТИЧЕСКОГО исп-ия по твёрдолиств. хоз-ву, в т.ч.: др. породы",
                    "Объем ФАКТИЧЕСКОГО исп-ия по мягколиств. хоз-ву, ИТОГО",
                    "Объем ФАКТИЧЕСКОГО исп-ия по мягколиств. хоз-ву, в т.ч.: береза",
                    "Объем ФАКТИЧЕСКОГО исп-ия по мягколиств. хоз-ву, в т.ч.: осина",
                    "Объем ФАКТИЧЕСКОГО исп-ия по мягколиств. хоз-ву, в т.ч.: липа",
                    "Объем ФАКТИЧЕСКОГО исп-ия по мягколиств. хоз-ву, в т.ч.: др. породы"}
        ElseIf номерГЛР_безООПТ = "14" Then
            ' This branch has no Лесничество caption. Its key columns are КС, КЛ, КодОЛС, PRT and
            ' КодПороды.
            Return {"КС", "КЛ", "КодОЛС", "PRT", "КодПороды", "Объект лес. семеноводства", "Уч. лесничество", "Урочище", "Квартал", "Выделы",
                    "Площадь объекта лесного семеноводства, га", "Видовая порода", "Наличие аттестации (акт результатов)",
                    "Вступление в стадию семеношения", "Количество, шт."}
        ElseIf номерГЛР_безООПТ = "17" Then
            ' vbNewLine inside a caption splits the header text over two lines. "Лесовозная, " +
            ' vbNewLine + "всего" is one caption, not two.
            Return {"КС", "КЛ", "Лесничество", "id",
                    "Тип дороги / Назначение дорог", "Ед. изм.", "Доступ",
                    "Сумма", "Сумма2",
                    "Всего", "Лесовозная, I-ЛВ", "Лесовозная, II-ЛВ",
                    "Лесовозная, III-ЛВ", "Лесовозная, IV-ЛВ", "Лесовозная, " + vbNewLine +
                    "всего", "Лесо-" + vbNewLine + "хозяйственная, I-ЛХ", "Лесо-" + vbNewLine + "хозяйственная, II-ЛХ",
                    "Лесохозяйственная, всего", "Общего пользования, всего", "Общего пользования, в т.ч. на лесных участках в аренде"}
        ElseIf номерГЛР_безООПТ = "1" Then
            ' The land categories are the same as in nameColumnsSub for "1", but in га and with КЛ
            ' and Лесничество added after КС.
            Return {"КС", "КЛ", "Лесничество", "КодЦН", "Наименование", "Код стр.", "Общая площадь лесов, га", "Покрытые, всего, га", "в т.ч. лесные культуры, га", "несомкнув- шиеся лесные культуры, га",
                                       "питомники и лесные плантации, га", "естественные редины, га", "гари , га", "погибшие лесные насаждения, га",
                                       "вырубки, га", "прогалины, пустыри, га", "фонд лесо- восстанов- ления, итого, га", "всего лесных земель, га", "пашни, га",
                                       "сенокосы, га", "пастбища, га", "воды, га", "сады, тутовники, ягодники, га", "дороги, просеки, га", "усадьбы, объекты переработки, га",
                                       "болота, га", "пески, га", "ледники, га", "прочие земли, га", "всего нелесных земель, га"}
        ElseIf номерГЛР_безООПТ = "12" Then
            Return {"КС", "КЛ", "Лесничество", "КодСЛ", "Наименование", "Код стр.", "Сумма", "Сумма2", "гари , га", "погибшие лесные насаждения, га",
                                       "вырубки, га", "прогалины, пустыри, га", "фонд лесо- восстанов- ления, итого, га", "болота, га",
                                       "пески, га", "прочие земли, га", "нелесные земли, итого, га"}
        ElseIf номерГЛР_безООПТ = "13" Then
            Return {"КС", "КЛ", "Лесничество", "КодЛесКультуры", "Наименование", "Код стр.", "площадь переведенных ЛК предыдущ. отчёта, га", "площадь несомк- нув. ЛК предыдущ. отчёта, га",
                                       "переведенные ЛК, созданные до предыдущ. отчета, га", "погибло из ЛК, создан- ных до предыдущ. отчета, га",
                                       "вырублено из ЛК, созданных до предыдущ. отчета, га", "принято переведенных ЛК (в т.ч. уточн. при лесоустр.), га", "принято несомкнув. ЛК (в т.ч. уточн. при лесоустр.), га",
                                       "передано переведенных ЛК (в т.ч. уточн. при лесоустр.), га", "передано несомкнув. ЛК (в т.ч. уточн. при лесоустр.), га", "проведено лесовосст. меропр., га",
                                       "переведено в покрытые (из провед. меропр.), га", "несомкнув. -всего (из провед. меропр.), га", "несомкнув., в т.ч. неудовлетв. (из провед. меропр.), га", "списано (из провед. меропр.), га"}
        End If
        ' Reached for any номерГЛР_безООПТ that none of the branches above matches.
        Return {""}
    End Function

    ''' <summary>
    ''' Only "1", "12" and "13" have captions here. They match the same branches of nameColumns but
    ''' in тыс.га, without КЛ and Лесничество, and for "12" also without Сумма and Сумма2. Any other
    ''' number gives {""}.
    ''' </summary>
    Public Function nameColumnsSub() As String()
        If номерГЛР_безООПТ = "1" Then
            Return {"КС", "КодЦН", "Наименование", "Код стр.", "Общая площадь лесов, тыс.га", "Покрытые, всего, тыс.га", "в т.ч. лесные культуры, тыс.га", "несомкнув- шиеся лесные культуры, тыс.га", "питомники и лесные плантации , тыс.га", "естественные редины, тыс.га", "гари , тыс.га", "погибшие лесные насаждения, тыс.га", "вырубки, тыс.га", "прогалины, пустыри, тыс.га", "фонд лесо- восстанов- ления, итого, тыс.га", "всего лесных земель, тыс.га", "пашни, тыс.га", "сенокосы, тыс.га", "пастбища, тыс.га", "воды, тыс.га", "сады, тутовники, ягодники, тыс.га", "дороги, просеки, тыс.га", "усадьбы, объекты переработки , тыс.га", "болота, тыс.га", "пески, тыс.га", "ледники, тыс.га", "прочие земли, тыс.га", "всего нелесных земель, тыс.га"}
        ElseIf номерГЛР_безООПТ = "12" Then
            Return {"КС", "КодСЛ", "Наименование", "Код стр.", "гари , тыс.га", "погибшие лесные насаждения, тыс.га", "вырубки, тыс.га", "прогалины, пустыри, тыс.га", "фонд лесо- восстанов- ления, итого, тыс.га", "болота, тыс.га", "пески, тыс.га", "прочие земли, тыс.га", "нелесные земли, итого, тыс.га"}
        ElseIf номерГЛР_безООПТ = "13" Then
            Return {"КС", "КодЛесКультуры", "Наименование", "Код стр.", "площадь переведенных ЛК предыдущ. отчёта, тыс.га", "площадь несомк- нув. ЛК предыдущ. отчёта, тыс.га", "переведенные ЛК, созданные до предыдущ. отчета, тыс.га", "погибло из ЛК, создан- ных до предыдущ. отчета, тыс.га", "вырублено из ЛК, созданных до предыдущ. отчета, тыс.га", "принято переведенных ЛК (в т.ч. уточн. при лесоустр.), тыс.га", "принято несомкнув. ЛК (в т.ч. уточн. при лесоустр.), тыс.га", "передано переведенных ЛК (в т.ч. уточн. при лесоустр.), тыс.га", "передано несомкнув. ЛК (в т.ч. уточн. при лесоустр.), тыс.га", "проведено лесовосст. меропр., тыс.га", "переведено в покрытые (из провед. меропр.), тыс.га", "несомкнув. -всего (из провед. меропр.), тыс.га", "несомкнув., в т.ч. неудовлетв. (из провед. меропр.), тыс.га", "списано (из провед. меропр.), тыс.га"}
        End If
        Return {""}
    End Function

    ''' <summary>
    ''' Writes GZip data for nameFile to a file whose name is the full name with ".zip" appended;
    ''' File.Create overwrites an existing target. Hidden files and files already ending in ".zip"
    ''' are skipped, although the source is still opened for reading first.
    ''' </summary>
    Private Sub Compress(ByVal nameFile As String)
        Dim fi As New FileInfo(nameFile)

        Using originalFileStream As FileStream = fi.OpenRead()
            If (File.GetAttributes(fi.FullName) And
                  FileAttributes.Hidden) <> FileAttributes.Hidden And fi.Extension <> ".zip" Then
                Using compressedFileStream As FileStream = File.Create(fi.FullName & ".zip")
                    Using compressionStream As New GZipStream(compressedFileStream, CompressionMode.Compress)
                        originalFileStream.CopyTo(compressionStream)
                        Console.WriteLine("Compressed {0} from {1} to {2} bytes.", fi.Name, fi.Length.ToString(), compressedFileStream.Length.ToString())
                    End Using
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' This is the inverse of Compress: output written as "a.txt.zip" comes back as "a.txt" beside
    ''' it. File.Create overwrites any file of that name.
    ''' </summary>
    Private Sub Decompress(ByVal fi As FileInfo)
        ' Get the stream of the source file.
        Using originalFileStream As FileStream = fi.OpenRead()
            ' Remove the last extension, for example
            ' ".gz" from report.doc.gz.
            Dim currentFileName As String = fi.FullName
            Dim newFileName As String = currentFileName.Remove(currentFileName.Length - fi.Extension.Length)

            ' Create the decompressed file.
            Using decompressedFileStream As FileStream = File.Create(newFileName)
                Using decompressionStream As New GZipStream(originalFileStream, CompressionMode.Decompress)
                    decompressionStream.CopyTo(decompressedFileStream)
                    Console.WriteLine("Decompressed: {0}", fi.Name)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Appends one entry to zipStream in this order: an Int32 character count of sRelativePath,
    ''' each character as two bytes, an Int32 byte count of the file, then the file bytes. There are
    ''' no separators, so DecompressFile must read the fields in exactly this order. The whole file
    ''' is loaded into memory first.
    ''' </summary>
    Public Sub CompressFile(ByVal sDir As String, ByVal sRelativePath As String, ByVal zipStream As GZipStream)
        Dim namePostBession As Char()
        Dim filePostBession As Byte()

        'Compress filename
        namePostBession = sRelativePath.ToCharArray()

        ' Marshal.SizeOf(Int32) is 4, and BitConverter uses the machine's byte order. For
        ' "sub\a.txt" this writes the count 9, followed by 18 bytes of name.
        zipStream.Write(BitConverter.GetBytes(namePostBession.Length), 0, Marshal.SizeOf(GetType(System.Int32)))
        For Each ch As Char In namePostBession
            ' UnicodeEncoding.CharSize is 2, matching the two bytes BitConverter.GetBytes returns
            ' for a Char.
            zipStream.Write(BitConverter.GetBytes(ch), 0, UnicodeEncoding.CharSize)
        Next

        'Compress file content
        filePostBession = File.ReadAllBytes(Path.Combine(sDir, sRelativePath))
        ' The length field is an Int32, the same width DecompressFile reads back before copying
        ' the content.
        zipStream.Write(BitConverter.GetBytes(filePostBession.Length), 0, Marshal.SizeOf(GetType(System.Int32)))

        zipStream.Write(filePostBession, 0, filePostBession.Length)
    End Sub

    ''' <summary>
    ''' Reads one entry written by CompressFile and recreates the file under sDir, or under the
    ''' current directory when sDir is empty. It returns False when fewer than four bytes remain for
    ''' the name length, or when the path would land outside the base folder; otherwise it returns
    ''' True after writing.
    ''' </summary>
    Public Function DecompressFile(ByVal sDir As String, ByVal zipStream As GZipStream) As Boolean
        'Decompress filename
        Dim namePostBession As Byte() = New Byte(Marshal.SizeOf(GetType(System.Int32))) {}
        Dim nameSize As Integer = zipStream.Read(namePostBession, 0, Marshal.SizeOf(GetType(System.Int32)))

        ' A short read at this point is how the end of the entries shows up.
        If nameSize < Marshal.SizeOf(GetType(System.Int32)) Then
            Return False
        End If

        Dim filenameLength As Integer = BitConverter.ToInt32(namePostBession, 0)
        namePostBession = New Byte(Marshal.SizeOf(GetType(Char))) {}

        Dim sb As New StringBuilder()
        ' Each character is read as two bytes and rebuilt with BitConverter.ToChar, undoing the
        ' per-character loop in CompressFile.
        For i As Integer = 0 To filenameLength - 1
            zipStream.Read(namePostBession, 0, UnicodeEncoding.CharSize)
            Dim ch As Char = BitConverter.ToChar(namePostBession, 0)
            sb.Append(ch)
        Next
        Dim namePostFile As String = sb.ToString()

        'Decompress file content
        namePostBession = New Byte(Marshal.SizeOf(GetType(System.Int32))) {}
        zipStream.Read(namePostBession, 0, Marshal.SizeOf(GetType(Int32)))
        Dim fileLength As Integer = BitConverter.ToInt32(namePostBession, 0)

        namePostBession = New Byte(fileLength) {}
        Dim readTotal As Integer = 0
        ' GZipStream.Read may return fewer bytes than requested, so reads are added up until
        ' fileLength is reached. A read of 0 means the stream ended and stops the loop.
        Do While readTotal < fileLength
            Dim readCount As Integer = zipStream.Read(namePostBession, readTotal, fileLength - readTotal)
            If readCount = 0 Then Exit Do
            readTotal += readCount
        Loop

        ' The base path is made absolute, and the prefix always ends with a separator. For
        ' example, base "D:\out" gives the prefix "D:\out\", which a resolved path such as
        ' "D:\outer\x" does not match.
        Dim basePath As String = If(String.IsNullOrEmpty(sDir), Directory.GetCurrentDirectory(), Path.GetFullPath(sDir))
        Dim basePrefix As String = If(basePath.EndsWith(Path.DirectorySeparatorChar.ToString()), basePath, basePath & Path.DirectorySeparatorChar)
        Dim filePath As String = Path.GetFullPath(Path.Combine(basePath, namePostFile))

        ' Stored names with ".." segments, or rooted names that Path.Combine takes as they stand,
        ' can resolve outside the base. They are refused here before any folder or file is
        ' created.
        If Not filePath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim folderPath As String = Path.GetDirectoryName(filePath)

        ' Relative names with subfolders, such as "sub\a.txt", need their folder created before
        ' the file can be written.
        If Not Directory.Exists(folderPath) Then
            Directory.CreateDirectory(folderPath)
        End If

        ' FileMode.Create overwrites an existing file, and exactly fileLength bytes from the
        ' buffer are written.
        Using outFile As FileStream = New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
            outFile.Write(namePostBession, 0, fileLength)
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Every file under sInDir, subfolders included, is written through CompressFile as consecutive
    ''' entries in one GZip file sOutFile. Paths are stored relative to sInDir, so DecompressFile
    ''' can rebuild the tree under another folder. Empty folders produce no entry.
    ''' </summary>
    Public Sub CompressDirectory(ByVal sInDir As String, ByVal sOutFile As String)
        Dim sFiles As String() = Directory.GetFiles(sInDir, "*.*", System.IO.SearchOption.AllDirectories)
        ' This is the offset where the relative part begins. "D:\in" (length 5) gives 6, so
        ' "D:\in\sub\a.txt" becomes "sub\a.txt". "D:\in\" already ends in a separator and keeps
        ' its length of 6.
        Dim iDirLen As Integer = If(sInDir(sInDir.Length - 1) = Path.DirectorySeparatorChar, sInDir.Length, (sInDir.Length + 1))

        Using outFile = New FileStream(sOutFile, FileMode.Create, FileAccess.Write, FileShare.None)
            ' The GZipStream is closed before outFile, so all compressed data reaches the file
            ' before it is closed.
            Using str = New GZipStream(outFile, CompressionMode.Compress)
                For Each sFilePath As String In sFiles
                    Dim sRelativePath As String = sFilePath.Substring(iDirLen)
                    CompressFile(sInDir, sRelativePath, str)
                Next
            End Using
        End Using
    End Sub

End Module
