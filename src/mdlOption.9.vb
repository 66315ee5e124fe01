' Recalculates summary rows in the report tables of an OleDb database, and opens one of the
' application's working folders in the shell. The recalculation picks a report by номерГЛР_безООПТ
' and copies its data table into a work table named Данные_{N}ГЛР2. It then rebuilds totals in the
' copy, or from it, and writes them back to the original, all in one ReadCommitted transaction on
' a connection built from strConnBD and strBD. Both routines report problems to the user instead
' of throwing: one by a message box, the other by its returned string.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO

Partial Module mdlOption
    ''' <summary>
    ''' Does real work only for reports 4, 8, 15 and 17. Any other number commits a transaction
    ''' whose only possible change is dropping a leftover work table. Any failure rolls back every
    ''' step and shows a message, so the caller gets no exception and cannot tell success from
    ''' failure.
    ''' </summary>
    Public Sub m_ПересчитатьСуммы()
        ' Reports whose number contains ООПТ or MO are skipped unless their base number is 15. For
        ' example, a 15 report with ООПТ is still recalculated, while an 8 report with ООПТ is
        ' not.
        If (номерГЛР.Contains("ООПТ") Or номерГЛР.Contains("MO")) And номерГЛР_безООПТ <> "15" Then
            Exit Sub
        End If
        Using currentConnection As OleDbConnection = New OleDbConnection(String.Format(strConnBD, strBD))
            currentConnection.Open()
            Dim tran As OleDbTransaction 'объявление транзакции
            'Start a local transaction
            tran = currentConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            Try
                Dim Cmd2 As New OleDbCommand()
                Cmd2.Connection = currentConnection
                Cmd2.Transaction = tran

                ' Work table name, e.g. Данные_8ГЛР2 when номерГЛР_безООПТ is "8", or
                ' Данные_17ГЛР2 for "17".
                Dim Данные_2ГЛР2 As String = String.Format("Данные_{0}ГЛР2", номерГЛР_безООПТ)
                Dim существуеттаблица As Boolean = False
                ' Lists the database's user tables through the provider schema. The work table
                ' counts as present when a TABLE_NAME equals the built name exactly.
                Dim Tabl As DataTable = currentConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
                                         New Object() {Nothing, Nothing, Nothing, "TABLE"})
                For i As Integer = 0 To Tabl.Rows.Count - 1
                    For j As Integer = 0 To listTables.Count - 1
                        If Tabl.Rows(i)("TABLE_NAME").ToString = Данные_2ГЛР2 Then
                            существуеттаблица = True
                        End If
                    Next
                Next
                ' SELECT INTO below creates the work table and fails if that table already exists,
                ' so a copy left over from an earlier run is dropped first. The drop is part of
                ' the transaction.
                If существуеттаблица Then
                    Cmd2.CommandText = String.Format("DROP TABLE {0}", Данные_2ГЛР2)
                    Cmd2.ExecuteNonQuery()
                End If

                If номерГЛР_безООПТ = "4" Then
                    ' Report 4 keeps the copy's columns but clears its rows, so the copy ends up
                    ' holding only the freshly computed totals.
                    Cmd2.CommandText = String.Format("SELECT * INTO Данные_4ГЛР2 FROM Данные_4ГЛР")
                    Cmd2.ExecuteNonQuery()

                    Cmd2.CommandText = String.Format("DELETE FROM Данные_4ГЛР2")
                    Cmd2.ExecuteNonQuery()

                    ' Adds one ' ИТОГО' row per КодСубъектаРФ and КодЛесничества, summing every
                    ' row except existing totals. The leading space must match the stored name
                    ' exactly. E.g. two rows of one forestry with Площадь 10 and 5 give a total of
                    ' 15.
                    Cmd2.CommandText = "INSERT INTO Данные_4ГЛР2(КодСубъектаРФ, КодЛесничества, НаименованиеУчЛесничества, Площадь, КолКвартал, КолВыдел) " &
    "SELECT КодСубъектаРФ, КодЛесничества, ' ИТОГО' AS Наименование_, Sum(Площадь) AS SumПлощадь, Sum(КолКвартал) AS SumКолКвартал, Sum(КолВыдел) AS SumКолВыдел " &
    "FROM Данные_4ГЛР WHERE НаименованиеУчЛесничества<>' ИТОГО' GROUP BY КодСубъектаРФ, КодЛесничества, ' ИТОГО'"
                    Cmd2.ExecuteNonQuery()

                    ' Joining on all three keys matches only the ' ИТОГО' rows of the original, so
                    ' only those rows receive the new sums. A forestry that has no total row in
                    ' the original gains none.
                    Cmd2.CommandText = "UPDATE Данные_4ГЛР INNER JOIN Данные_4ГЛР2 ON Данные_4ГЛР.КодСубъектаРФ = Данные_4ГЛР2.КодСубъектаРФ AND Данные_4ГЛР.КодЛесничества = Данные_4ГЛР2.КодЛесничества AND Данные_4ГЛР.НаименованиеУчЛесничества = Данные_4ГЛР2.НаименованиеУчЛесничества SET Данные_4ГЛР.Площадь = Данные_4ГЛР2.Площадь, Данные_4ГЛР.КолКвартал=Данные_4ГЛР2.КолКвартал , Данные_4ГЛР.КолВыдел=Данные_4ГЛР2.КолВыдел"
                    Cmd2.ExecuteNonQuery()

                ElseIf номерГЛР_безООПТ = "8" Then
                    ' Report 8 strips the copy of the КодКЛ '3' rows and of the 100, 200 and 400
                    ' aggregate rows, leaving the detail rows from which those aggregates are
                    ' rebuilt.
                    Cmd2.CommandText = String.Format("SELECT * INTO Данные_8ГЛР2 FROM Данные_8ГЛР")
                    Cmd2.ExecuteNonQuery()

                    Cmd2.CommandText = String.Format("DELETE FROM Данные_8ГЛР2 WHERE КодКЛ='3' OR КодВидаРубок='100' Or Данные_8ГЛР2.КодВидаРубок='200' Or Данные_8ГЛР2.КодВидаРубок='400'")
                    Cmd2.ExecuteNonQuery()

                    Cmd2.CommandText = "UPDATE Данные_8ГЛР2 SET РЛОбъёмВсего = 0, РЛОбъёмХвИтого=0, РЛОбъёмТвИтого=0, РЛОбъёмМяИтого=0, " &
                        "ФОбъёмВсего=0, ФОбъёмХвИтого=0, ФОбъёмТвИтого=0, ФОбъёмМяИтого=0"
                    Cmd2.ExecuteNonQuery()

                    ' After the totals are zeroed, each row's Итого columns become the sum of that
                    ' group's species columns: three for Хв, four for Тв and four for Мя. Всего
                    ' becomes the sum of all eleven, done separately for the РЛ and Ф sets.
                    Cmd2.CommandText = "UPDATE Данные_8ГЛР2 SET РЛОбъёмХвИтого = (РЛОбъёмХвСосна + РЛОбъёмХвЕль + РЛОбъёмХвДругие), РЛОбъёмТвИтого = (РЛОбъёмТвДуб + РЛОбъёмТвБук+ РЛОбъёмТвЯсень+ РЛОбъёмТвДругие),  " &
                        "РЛОбъёмМяИтого = (РЛОбъёмМяБерёза + РЛОбъёмМяОсина + РЛОбъёмМяЛипа +РЛОбъёмМяДругие), " &
                        "РЛОбъёмВсего = (РЛОбъёмХвСосна + РЛОбъёмХвЕль + РЛОбъёмХвДругие + РЛОбъёмТвДуб + РЛОбъёмТвБук +РЛОбъёмТвЯсень+ РЛОбъёмТвДругие +РЛОбъёмМяБерёза + РЛОбъёмМяОсина +РЛОбъёмМяЛипа +РЛОбъёмМяДругие ), " &
                        "ФОбъёмХвИтого = (ФОбъёмХвСосна + ФОбъёмХвЕль + ФОбъёмХвДругие), " &
                        "ФОбъёмТвИтого = (ФОбъёмТвДуб + ФОбъёмТвБук+ ФОбъёмТвЯсень+ ФОбъёмТвДругие), " &
                        "ФОбъёмМяИтого = (ФОбъёмМяБерёза + ФОбъёмМяОсина + ФОбъёмМяЛипа +ФОбъёмМяДругие), " &
                        "ФОбъёмВсего = (ФОбъёмХвСосна + ФОбъёмХвЕль + ФОбъёмХвДругие + ФОбъёмТвДуб + ФОбъёмТвБук + ФОбъёмТвЯсень + ФОбъёмТвДругие + ФОбъёмМяБерёза + ФОбъёмМяОсина + ФОбъёмМяЛипа + ФОбъёмМяДругие) " &
                        "WHERE КодВидаРубок<>'100' Or КодВидаРубок<>'200' Or КодВидаРубок<>'400' AND КодКЛ<>'3';"
                    Cmd2.ExecuteNonQuery()

                    ' Adds one row per subject, forestry and КодКЛ, with КодВидаРубок built as
                    ' КодКЛ plus '00'. E.g. КодКЛ '1' gives '100' and '2' gives '200'. HAVING
                    ' leaves out КодКЛ '3', which is built next.
                    Cmd2.CommandText = "INSERT INTO Данные_8ГЛР2(КодСубъектаРФ, КодЛесничества, КодКЛ, КодВидаРубок, " &
                                    "РЛОбъёмВсего, РЛОбъёмХвИтого, РЛОбъёмХвСосна, РЛОбъёмХвЕль, РЛОбъёмХвДругие, РЛОбъёмТвИтого, РЛОбъёмТвДуб, РЛОбъёмТвБук, РЛОбъёмТвЯсень, РЛОбъёмТвДругие, РЛОбъёмМяИтого, РЛОбъёмМяБерёза, РЛОбъёмМяОсина, РЛОбъёмМяЛипа, РЛОбъёмМяДругие, " &
                                    "ФОбъёмВсего, ФОбъёмХвИтого, ФОбъёмХвСосна, ФОбъёмХвЕль, ФОбъёмХвДругие, ФОбъёмТвИтого, ФОбъёмТвДуб, ФОбъёмТвБук, ФОбъёмТвЯсень, ФОбъёмТвДругие, ФОбъёмМяИтого, ФОбъёмМяБерёза, ФОбъёмМяОсина, ФОбъёмМяЛипа, ФОбъёмМяДругие) " &
                                    "SELECT КодСубъектаРФ, КодЛесничества, КодКЛ, КодКЛ + '00' As КодВидаРубок, " &
                                    "Sum(РЛОбъёмВсего) AS SumРЛОбъёмВсего, Sum(РЛОбъёмХвИтого) AS SumРЛОбъёмХвИтого, Sum(РЛОбъёмХвСосна) AS SumРЛОбъёмХвСосна, Sum(РЛОбъёмХвЕль) AS SumРЛОбъёмХвЕль, Sum(РЛОбъёмХвДругие) AS SumРЛОбъёмХвДругие, Sum(РЛОбъёмТвИтого) AS SumРЛОбъёмТвИтого, Sum(РЛОбъёмТвДуб) AS SumРЛОбъёмТвДуб, Sum(РЛОбъёмТвБук) AS SumРЛОбъёмТвБук, Sum(РЛОбъёмТвЯсень) AS SumРЛОбъёмТвЯсень, Sum(РЛОбъёмТвДругие) AS SumРЛОбъёмТвДругие, Sum(РЛОбъёмМяИтого) AS SumРЛОбъёмМяИтого, Sum(РЛОбъёмМяБерёза) AS SumРЛОбъёмМяБерёза, Sum(РЛОбъёмМяОсина) AS SumРЛОбъёмМяОсина, Sum(РЛОбъёмМяЛипа) AS SumРЛОбъёмМяЛипа, Sum(РЛОбъёмМяДругие) AS SumРЛОбъёмМяДругие, " &
                                    "Sum(ФОбъёмВсего) AS SumФОбъёмВсего, Sum(ФОбъёмХвИтого) AS SumФОбъёмХвИтого, Sum(ФОбъёмХвСосна) AS SumФОбъёмХвСосна, Sum(ФОбъёмХвЕль) AS SumФОбъёмХвЕль, Sum(ФОбъёмХвДругие) AS SumФОбъёмХвДругие, Sum(ФОбъёмТвИтого) AS SumФОбъёмТвИтого, Sum(ФОбъёмТвДуб) AS SumФОбъёмТвДуб, Sum(ФОбъёмТвБук) AS SumФОбъёмТвБук, Sum(ФОбъёмТвЯсень) AS SumФОбъёмТвЯсень, Sum(ФОбъёмТвДругие) AS SumФОбъёмТвДругие, Sum(ФОбъёмМяИтого) AS SumФОбъёмМяИтого, Sum(ФОбъёмМяБерёза) AS SumФОбъёмМяБерёза, Sum(ФОбъёмМяОсина) AS SumФОбъёмМяОсина, Sum(ФОбъёмМяЛипа) AS SumФОбъёмМяЛипа, Sum(ФОбъёмМяДругие) AS SumФОбъёмМяДругие " &
                                    "FROM Данные_8ГЛР2 WHERE КодВидаРубок<>'100' And КодВидаРубок<>'200' And КодВидаРубок<>'400' " &
                                    "GROUP BY КодСубъектаРФ, КодЛесничества, КодКЛ " &
                                    "HAVING КодКЛ<>'3'"
                    Cmd2.ExecuteNonQuery()

                    ' Builds the КодКЛ '3' rows by merging the other КодКЛ values that share the
                    ' last two digits of КодВидаРубок. E.g. '110' and '210' both feed '310', and
                    ' the '100' and '200' rows just inserted feed '300'. This must run after the
                    ' previous insert for those subtotals to be included.
                    Cmd2.CommandText = "INSERT INTO Данные_8ГЛР2(КодСубъектаРФ, КодЛесничества, КодКЛ, КодВидаРубок, " &
                                    "РЛОбъёмВсего, РЛОбъёмХвИтого, РЛОбъёмХвСосна, РЛОбъёмХвЕль, РЛОбъёмХвДругие, РЛОбъёмТвИтого, РЛОбъёмТвДуб, РЛОбъёмТвБук, РЛОбъёмТвЯсень, РЛОбъёмТвДругие, РЛОбъёмМяИтого, РЛОбъёмМяБерёза, РЛОбъёмМяОсина, РЛОбъёмМяЛипа, РЛОбъёмМяДругие, " &
                                    "ФОбъёмВсего, ФОбъёмХвИтого, ФОбъёмХвСосна, ФОбъёмХвЕль, ФОбъёмХвДругие, ФОбъёмТвИтого, ФОбъёмТвДуб, ФОбъёмТвБук, ФОбъёмТвЯсень, ФОбъёмТвДругие, ФОбъёмМяИтого, ФОбъёмМяБерёза, ФОбъёмМяОсина, ФОбъёмМяЛипа, ФОбъёмМяДругие) " &
                                    "SELECT КодСубъектаРФ, КодЛесничества, '3' AS КодКЛ, '3'+Mid(КодВидаРубок,2,2) AS КодВидаРубок_, " &
                                    "Sum(РЛОбъёмВсего) AS SumРЛОбъёмВсего, Sum(РЛОбъёмХвИтого) AS SumРЛОбъёмХвИтого, Sum(РЛОбъёмХвСосна) AS SumРЛОбъёмХвСосна, Sum(РЛОбъёмХвЕль) AS SumРЛОбъёмХвЕль, Sum(РЛОбъёмХвДругие) AS SumРЛОбъёмХвДругие, Sum(РЛОбъёмТвИтого) AS SumРЛОбъёмТвИтого, Sum(РЛОбъёмТвДуб) AS SumРЛОбъёмТвДуб, Sum(РЛОбъёмТвБук) AS SumРЛОбъёмТвБук, Sum(РЛОбъёмТвЯсень) AS SumРЛОбъёмТвЯсень, Sum(РЛОбъёмТвДругие) AS SumРЛОбъёмТвДругие, Sum(РЛОбъёмМяИтого) AS SumРЛОбъёмМяИтого, Sum(РЛОбъёмМяБерёза) AS SumРЛОбъёмМяБерёза, Sum(РЛОбъёмМяОсина) AS SumРЛОбъёмМяОсина, Sum(РЛОбъёмМяЛипа) AS SumРЛОбъёмМяЛипа, Sum(РЛОбъёмМяДругие) AS SumРЛОбъёмМяДругие, " &
                                    "Sum(ФОбъёмВсего) AS SumФОбъёмВсего, Sum(ФОбъёмХвИтого) AS SumФОбъёмХвИтого, Sum(ФОбъёмХвСосна) AS SumФОбъёмХвСосна, Sum(ФОбъёмХвЕль) AS SumФОбъёмХвЕль, Sum(ФОбъёмХвДругие) AS SumФОбъёмХвДругие, Sum(ФОбъёмТвИтого) AS SumФОбъёмТвИтого, Sum(ФОбъёмТвДуб) AS SumФОбъёмТвДуб, Sum(ФОбъёмТвБук) AS SumФОбъёмТвБук, Sum(ФОбъёмТвЯсень) AS SumФОбъёмТвЯсень, Sum(ФОбъёмТвДругие) AS SumФОбъёмТвДругие, Sum(ФОбъёмМяИтого) AS SumФОбъёмМяИтого, Sum(ФОбъёмМяБерёза) AS SumФОбъёмМяБерёза, Sum(ФОбъёмМяОсина) AS SumФОбъёмМяОсина, Sum(ФОбъёмМяЛипа) AS SumФОбъёмМяЛипа, Sum(ФОбъёмМяДругие) AS SumФОбъёмМяДругие " &
                                    "FROM Данные_8ГЛР2 WHERE КодКЛ<>'3' " &
                                    "GROUP BY КодСубъектаРФ, КодЛесничества, '3'+Mid(КодВидаРубок,2,2);"
                    Cmd2.ExecuteNonQuery()


                    ' Copies every volume column back onto the original rows that match all four
                    ' keys. Rows built in the copy with no counterpart in Данные_8ГЛР are not
                    ' added, and original rows without a match keep their old values.
                    Cmd2.CommandText = "UPDATE Данные_8ГЛР INNER JOIN Данные_8ГЛР2 ON " &
                            "Данные_8ГЛР.КодСубъектаРФ = Данные_8ГЛР2.КодСубъектаРФ AND Данные_8ГЛР.КодЛесничества = Данные_8ГЛР2.КодЛесничества AND " &
                            "Данные_8ГЛР.КодКЛ = Данные_8ГЛР2.КодКЛ And Данные_8ГЛР.КодВидаРубок = Данные_8ГЛР2.КодВидаРубок " &
                            "SET " &
                            "Данные_8ГЛР.РЛОбъёмВсего = Данные_8ГЛР2.РЛОбъёмВсего, " &
                            "Данные_8ГЛР.РЛОбъёмХвИтого = Данные_8ГЛР2.РЛОбъёмХвИтого, " &
                            "Данные_8ГЛР.РЛОбъёмХвСосна = Данные_8ГЛР2.РЛОбъёмХвСосна, " &
                            "Данные_8ГЛР.РЛОбъёмХвЕль = Данные_8ГЛР2.РЛОбъёмХвЕль, " &
                            "Данные_8ГЛР.РЛОбъёмХвДругие = Данные_8ГЛР2.РЛОбъёмХвДругие, " &
                            "Данные_8ГЛР.РЛОбъёмТвИтого = Данные_8ГЛР2.РЛОбъёмТвИтого, " &
                            "Данные_8ГЛР.РЛОбъёмТвДуб = Данные_8ГЛР2.РЛОбъёмТвДуб, " &
                            "Данные_8ГЛР.РЛОбъёмТвБук = Данные_8ГЛР2.РЛОбъёмТвБук, " &
                            "Данные_8ГЛР.РЛОбъёмТвЯсень = Данные_8ГЛР2.РЛОбъёмТвЯсень, " &
                            "Данные_8ГЛР.РЛОбъёмТвДругие = Данные_8ГЛР2.РЛОбъёмТвДругие, " &
                            "Данные_8ГЛР.РЛОбъёмМяИтого = Данные_8ГЛР2.РЛОбъёмМяИтого, " &
                            "Данные_8ГЛР.РЛОбъёмМяБерёза = Данные_8ГЛР2.РЛОбъёмМяБерёза, " &
                            "Данные_8ГЛР.РЛОбъёмМяОсина = Данные_8ГЛР2.РЛОбъёмМяОсина, " &
                            "Данные_8ГЛР.РЛОбъёмМяЛипа = Данные_8ГЛР2.РЛОбъёмМяЛипа, " &
                            "Данные_8ГЛР.РЛОбъёмМяДругие = Данные_8ГЛР2.РЛОбъёмМяДругие, " &
                            "Данные_8ГЛР.ФОбъёмВсего = Данные_8ГЛР2.ФОбъёмВсего, " &
                            "Данные_8ГЛР.ФОбъёмХвИтого = Данные_8ГЛР2.ФОбъёмХвИтого, " &
                            "Данные_8ГЛР.ФОбъёмХвСосна = Данные_8ГЛР2.ФОбъёмХвСосна, " &
                            "Данные_8ГЛР.ФОбъёмХвЕль = Данные_8ГЛР2.ФОбъёмХвЕль, " &
                            "Данные_8ГЛР.ФОбъёмХвДругие = Данные_8ГЛР2.ФОбъёмХвДругие, " &
                            "Данные_8ГЛР.ФОбъёмТвИтого = Данные_8ГЛР2.ФОбъёмТвИтого, " &
                            "Данные_8ГЛР.ФОбъёмТвДуб = Данные_8ГЛР2.ФОбъёмТвДуб, " &
                            "Данные_8ГЛР.ФОбъёмТвБук = Данные_8ГЛР2.ФОбъёмТвБук, " &
                            "Данные_8ГЛР.ФОбъёмТвЯсень = Данные_8ГЛР2.ФОбъёмТвЯсень, " &
                            "Данные_8ГЛР.ФОбъёмТвДругие = Данные_8ГЛР2.ФОбъёмТвДругие, " &
                            "Данные_8ГЛР.ФОбъёмМяИтого = Данные_8ГЛР2.ФОбъёмМяИтого, " &
                            "Данные_8ГЛР.ФОбъёмМяБерёза = Данные_8ГЛР2.ФОбъёмМяБерёза, " &
                            "Данные_8ГЛР.ФОбъёмМяОсина = Данные_8ГЛР2.ФОбъёмМяОсина, " &
                            "Данные_8ГЛР.ФОбъёмМяЛипа = Данные_8ГЛР2.ФОбъёмМяЛипа, " &
                            "Данные_8ГЛР.ФОбъёмМяДругие = Данные_8ГЛР2.ФОбъёмМяДругие "
                    Cmd2.ExecuteNonQuery()
                ElseIf номерГЛР_безООПТ = "15" Then
                    ' Report 15 works the other way round: the copy is a snapshot of the source
                    ' rows, and the original receives the rebuilt totals. The copy must therefore
                    ' be taken before the delete.
                    Cmd2.CommandText = String.Format("SELECT * INTO Данные_15ГЛР2 FROM Данные_15ГЛР")
                    Cmd2.ExecuteNonQuery()

                    ' Removes from the original every row whose code appears as a Сумма or Сумма2
                    ' total code in Сп_ВидыМероприятий_15.
                    Cmd2.CommandText = "DELETE FROM Данные_15ГЛР WHERE  Данные_15ГЛР.КодВидыМероприятий IN (SELECT  Сумма FROM Сп_ВидыМероприятий_15) OR Данные_15ГЛР.КодВидыМероприятий IN (SELECT  Сумма2 FROM Сп_ВидыМероприятий_15);"
                    Cmd2.ExecuteNonQuery()

                    ' Sums the snapshot rows by the Сумма2 code that their КодВидыМероприятий maps
                    ' to. E.g. two codes mapped to the same Сумма2, with ОбъёмУстан 4 and 6, give
                    ' one row of 10. HAVING drops codes with no Сумма2, and old total rows still
                    ' in the snapshot are summed too if their code is itself listed in the lookup.
                    Cmd2.CommandText = "INSERT INTO Данные_15ГЛР (КодСубъектаРФ,КодЛесничества,КодВидыМероприятий,ОбъёмУстан,ОбъёмВыполнение,ОбъёмВыполнениеЛица) " &
                        "SELECT Dt.КодСубъектаРФ, Dt.КодЛесничества, Sl.Сумма2, Sum(Dt.ОбъёмУстан) AS SumОбъёмУстан, Sum(Dt.ОбъёмВыполнение) AS SumОбъёмВыполнение, Sum(Dt.ОбъёмВыполнениеЛица) AS SumОбъёмВыполнениеЛица " &
                            "FROM Данные_15ГЛР2 AS Dt INNER JOIN Сп_ВидыМероприятий_15 AS Sl ON Dt.КодВидыМероприятий = Sl.КодВидыМероприятий " &
                            "GROUP BY Dt.КодСубъектаРФ, Dt.КодСубъектаРФ, Dt.КодЛесничества, Sl.Сумма2 HAVING Not Sl.Сумма2 Is Null"
                    Cmd2.ExecuteNonQuery()
                    ' Same aggregation for the Сумма level. Both levels draw on the snapshot, not
                    ' on the rows inserted just above.
                    Cmd2.CommandText = "INSERT INTO Данные_15ГЛР (КодСубъектаРФ,КодЛесничества,КодВидыМероприятий,ОбъёмУстан,ОбъёмВыполнение,ОбъёмВыполнениеЛица) " &
                      "SELECT Dt.КодСубъектаРФ, Dt.КодЛесничества, Sl.Сумма, Sum(Dt.ОбъёмУстан) AS SumОбъёмУстан, Sum(Dt.ОбъёмВыполнение) AS SumОбъёмВыполнение, Sum(Dt.ОбъёмВыполнениеЛица) AS SumОбъёмВыполнениеЛица " &
                          "FROM Данные_15ГЛР2 AS Dt INNER JOIN Сп_ВидыМероприятий_15 AS Sl ON Dt.КодВидыМероприятий = Sl.КодВидыМероприятий " &
                          "GROUP BY Dt.КодСубъектаРФ, Dt.КодСубъектаРФ, Dt.КодЛесничества, Sl.Сумма HAVING Not Sl.Сумма Is Null "
                    Cmd2.ExecuteNonQuery()
                ElseIf номерГЛР_безООПТ = "17" Then
                    ' Report 17 first removes the old '00' total rows from both tables, so those
                    ' totals are not counted again.
                    Cmd2.CommandText = String.Format("SELECT * INTO Данные_17ГЛР2 FROM Данные_17ГЛР")
                    Cmd2.ExecuteNonQuery()

                    Cmd2.CommandText = "DELETE FROM Данные_17ГЛР WHERE  Данные_17ГЛР.КодТипаДороги='00';"
                    Cmd2.ExecuteNonQuery()
                    Cmd2.CommandText = "DELETE FROM Данные_17ГЛР2 WHERE  Данные_17ГЛР2.КодТипаДороги='00';"
                    Cmd2.ExecuteNonQuery()

                    ' Recomputes each row's totals in place. E.g. ЛВ values 2, 3, 0, 1, ЛХ values
                    ' 4, 0 and ВсегоОП 5 give ВсегоЛВ 6, ВсегоЛХ 4 and Всего 15. In Access SQL a
                    ' Null in any term makes that total Null.
                    Cmd2.CommandText = "UPDATE Данные_17ГЛР As D17 Set D17.ВсегоЛВ = [1ЛВ]+[2ЛВ]+[3ЛВ]+[4ЛВ], D17.ВсегоЛХ = [1ЛХ]+[2ЛХ], D17.Всего = [1ЛВ]+[2ЛВ]+[3ЛВ]+[4ЛВ]+[1ЛХ]+[2ЛХ]+[ВсегоОП];"
                    Cmd2.ExecuteNonQuery()

                    ' Adds one '00' row per subject and forestry, summing the refreshed rows. It
                    ' must follow the update so the sums use the new totals; Sum skips Nulls.
                    Cmd2.CommandText = "INSERT INTO Данные_17ГЛР (КодСубъектаРФ, КодЛесничества, КодТипаДороги, Всего, [1ЛВ], [2ЛВ], [3ЛВ], [4ЛВ], ВсегоЛВ, [1ЛХ], [2ЛХ], ВсегоЛХ, ВсегоОП, АрендаОП) " &
                        "SELECT D17.КодСубъектаРФ,D17.КодЛесничества, '00' AS КодТипаДороги, Sum(D17.[Всего]) AS [Sum-Всего], Sum(D17.[1ЛВ]) AS [Sum-1ЛВ], Sum(D17.[2ЛВ]) AS [Sum-2ЛВ], Sum(D17.[3ЛВ]) AS [Sum-3ЛВ], Sum(D17.[4ЛВ]) AS [Sum-4ЛВ], Sum(D17.ВсегоЛВ) AS [Sum-ВсегоЛВ], Sum(D17.[1ЛХ]) AS [Sum-1ЛХ], Sum(D17.[2ЛХ]) AS [Sum-2ЛХ], Sum(D17.ВсегоЛХ) AS [Sum-ВсегоЛХ], Sum(D17.ВсегоОП) AS [Sum-ВсегоОП], Sum(D17.АрендаОП) AS [Sum-АрендаОП] " &
                        "FROM Данные_17ГЛР as D17 GROUP BY D17.КодСубъектаРФ, D17.КодЛесничества, '00'"
                    Cmd2.ExecuteNonQuery()
                End If

                ' Commits all steps of the chosen report together. The work-table check and drop
                ' below run after this commit.
                tran.Commit()

                существуеттаблица = False
                Tabl = currentConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, _
                                         New Object() {Nothing, Nothing, Nothing, "TABLE"})
                For i As Integer = 0 To Tabl.Rows.Count - 1
                    For j As Integer = 0 To listTables.Count - 1
                        If Tabl.Rows(i)("TABLE_NAME").ToString = Данные_2ГЛР2 Then
                            существуеттаблица = True
                        End If
                    Next
                Next
                ' The work table is removed again so it does not stay in the database, and the
                ' next run can recreate it with SELECT INTO.
                If существуеттаблица Then
                    Cmd2.CommandText = String.Format("DROP TABLE {0}", Данные_2ГЛР2)
                    Cmd2.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' Rollback is attempted only while the transaction still reports a connection,
                ' which guards against calling it on a transaction that has already been
                ' completed.
                If tran.Connection IsNot Nothing Then tran.Rollback()
                ' The exception is swallowed here; only this message reaches the user.
                MsgBox("Что-то пошло не так при пересчет итоговых значений", MsgBoxStyle.Exclamation, "Ошибка в данных")
            Finally
                currentConnection.Close()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Maps numFolder 0, 1 and 2 to АрхивыДляПересылки, Загрузка and Выходные_документы under the
    ''' application folder, then opens the folder in the shell. Returns an empty string on success
    ''' and a message when the folder is missing. Otherwise it returns the exception message, e.g.
    ''' for numFolder 3 the list index is out of range.
    ''' </summary>
    Public Function m_OpenFolder(numFolder As Integer) As String
        Try
            Dim listDir = New List(Of String) From {"АрхивыДляПересылки", "Загрузка", "Выходные_документы"}
            Dim pathFolder = Application.StartupPath & "\" & listDir(numFolder)
            If System.IO.Directory.Exists(pathFolder) Then
                ' Passing a directory path to Process.Start lets the shell open it, normally in a
                ' file manager window.
                Process.Start(pathFolder)
            Else
                Return "Не существует папки " & pathFolder & ". Это не правильно!"
            End If
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
