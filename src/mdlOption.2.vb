Partial Module mdlOption

    ''' <summary>
    ''' Rebuilds the region's summary rows for the form selected by номерГЛР_безООПТ ("1", "12" or
    ''' "13"). Any other value commits an empty transaction and changes nothing.
    ''' </summary>
    Public Sub ПересчитатьСубъект(ByVal codeSub As String)

        ' Areas are summed per code and stored in thousands to three decimals, so 12345 becomes
        ' 12.345. The HAVING code list must match the count and the DELETE below, or summary rows
        ' get duplicated or left stale.
        Dim strSQL_1 As String = "SELECT Данные_1ГЛР.КодСубъектаРФ, Данные_1ГЛР.КодЦН, " & _
          " Round(Sum(Данные_1ГЛР.ОбщаяПлощадьЛесов)/1000,3) AS d1, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗПокрытые)/1000,3) AS d2, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗПокрытыеЛесКультуры)/1000,3) AS d3, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗННесомкнувшиеся)/1000,3) AS d4, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗНПитомники)/1000,3) AS d5, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗНРедины)/1000,3) AS d6, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВГари)/1000,3) AS d7, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВПогибшие)/1000,3) AS d8, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВВырубки)/1000,3) AS d9, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВПрогалины)/1000,3) AS d10, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВЛесовосстановлениеИтого)/1000,3) AS d11, " & _
          " Round(Sum(Данные_1ГЛР.ЛЗВсего)/1000,3) AS d12, " & _
          " Round(Sum(Данные_1ГЛР.НЗПашни)/1000,3) AS d13, " & _
          " Round(Sum(Данные_1ГЛР.НЗСенокосы)/1000,3) AS d14, " & _
          " Round(Sum(Данные_1ГЛР.НЗПастбища)/1000,3) AS d15, " & _
          " Round(Sum(Данные_1ГЛР.НЗВоды)/1000,3) AS d16, " & _
          " Round(Sum(Данные_1ГЛР.НЗСады)/1000,3) AS d17, " & _
          " Round(Sum(Данные_1ГЛР.НЗДороги)/1000,3) AS d18, " & _
          " Round(Sum(Данные_1ГЛР.НЗУсадьбы)/1000,3) AS d19, " & _
          " Round(Sum(Данные_1ГЛР.НЗБолота)/1000,3) AS d20, " & _
          " Round(Sum(Данные_1ГЛР.НЗПески)/1000,3) AS d21, " & _
          " Round(Sum(Данные_1ГЛР.НЗЛедники)/1000,3) AS d22, " & _
          " Round(Sum(Данные_1ГЛР.НЗПрочие)/1000,3) AS d23, " & _
          " Round(Sum(Данные_1ГЛР.НЗВсего)/1000,3) AS d24" & _
          " FROM Данные_1ГЛР WHERE (((Данные_1ГЛР.[КодСубъектаРФ])=?))" & _
          " GROUP BY Данные_1ГЛР.КодСубъектаРФ, Данные_1ГЛР.КодЦН" & _
            " HAVING (((Данные_1ГЛР.КодЦН)='50' Or (Данные_1ГЛР.КодЦН)='51' Or (Данные_1ГЛР.КодЦН)='52' Or (Данные_1ГЛР.КодЦН)='53' Or (Данные_1ГЛР.КодЦН)='54' Or (Данные_1ГЛР.КодЦН)='42' Or (Данные_1ГЛР.КодЦН)='44'));"


        ' КодСЛ is compared as text, so >= '50' admits any code that sorts at or after '50', such
        ' as '6' or '500'.
        Dim strSQL_12 As String = "SELECT Данные_12ГЛР.КодСубъектаРФ, Данные_12ГЛР.КодСЛ, " & _
           "Round(Sum(Данные_12ГЛР.ЛЗВГари)/1000,3) AS d7, " & _
           " Round(Sum(Данные_12ГЛР.ЛЗВПогибшие)/1000,3) AS d8, " & _
           " Round(Sum(Данные_12ГЛР.ЛЗВВырубки)/1000,3) AS d9, " & _
           " Round(Sum(Данные_12ГЛР.ЛЗВПрогалины)/1000,3) AS d10, " & _
           " Round(Sum(Данные_12ГЛР.ЛЗВЛесовосстановлениеИтого)/1000,3) AS d11, " & _
           " Round(Sum(Данные_12ГЛР.НЗБолота)/1000,3) AS d20, " & _
           " Round(Sum(Данные_12ГЛР.НЗПески)/1000,3) AS d21, " & _
           "Round(Sum(Данные_12ГЛР.НЗПрочие)/1000,3) AS d23, " & _
           " Round(Sum(Данные_12ГЛР.НЗИтого)/1000,3) AS d24 " & _
           "FROM Данные_12ГЛР " & _
           "WHERE (((Данные_12ГЛР.КодСубъектаРФ)=?)) " & _
           "GROUP BY Данные_12ГЛР.КодСубъектаРФ, Данные_12ГЛР.КодСЛ " & _
             "HAVING (((Данные_12ГЛР.КодСЛ)='05' or (Данные_12ГЛР.КодСЛ)>='50'));"

        ' The code list here must stay the same as in the count and the DELETE for form 13.
        Dim strSQL_13 As String = "SELECT Данные_13ГЛР.КодСубъектаРФ, Данные_13ГЛР.КодЛесКультуры, " & _
            "Round(Sum(Данные_13ГЛР.ЛесНасажденияВсегоПО)/1000,3) AS d1, " & _
            " Round(Sum(Данные_13ГЛР.НесомкнувшиесяВсегоПО)/1000,3) AS d2, " & _
            " Round(Sum(Данные_13ГЛР.ЛесНасажденияПГ)/1000,3) AS d3, " & _
            " Round(Sum(Данные_13ГЛР.ПогиблоПГ)/1000,3) AS d4, " & _
            " Round(Sum(Данные_13ГЛР.ВырубленоПГ)/1000,3) AS d5, " & _
            " Round(Sum(Данные_13ГЛР.ЛесНасажденияПринято)/1000,3) AS d6, " & _
            " Round(Sum(Данные_13ГЛР.НесомкнувшиесяПринято)/1000,3) AS d7, " & _
            "Round(Sum(Данные_13ГЛР.ЛесНасажденияПередано)/1000,3) AS d8, " & _
            " Round(Sum(Данные_13ГЛР.НесомкнувшиесяПередано)/1000,3) AS d9, " & _
            "Round(Sum(Данные_13ГЛР.ПроведеноЛВМероприятий)/1000,3) AS d10, " & _
            " Round(Sum(Данные_13ГЛР.ЛесНасаждения)/1000,3) AS d11, " & _
            " Round(Sum(Данные_13ГЛР.НесомкнувшиесяВсего)/1000,3) AS d12, " & _
            " Round(Sum(Данные_13ГЛР.НесомкнувшиесяНеуд)/1000,3) AS d13, " & _
            " Round(Sum(Данные_13ГЛР.Списано)/1000,3) AS d14 " & _
            "FROM Данные_13ГЛР" & _
            " WHERE (((Данные_13ГЛР.КодСубъектаРФ)=?))" & _
            " GROUP BY Данные_13ГЛР.КодСубъектаРФ, Данные_13ГЛР.КодЛесКультуры " & _
            "HAVING ((Данные_13ГЛР.КодЛесКультуры) in ('130','160','230','330','500','510','520','530'));"

        ' Each recalculation opens its own connection from strConnBD formatted with strBD. All
        ' statements below run on it inside one transaction, so the count, delete and insert for a
        ' form see the same data and are committed or undone together.
        Using olConn As New OleDb.OleDbConnection(String.Format(strConnBD,strBD))
            olConn.Open()
            Dim olTr As OleDb.OleDbTransaction = olConn.BeginTransaction(IsolationLevel.ReadCommitted)
            Try
                ' The command must be given the pending transaction as well as the connection. An
                ' OleDb command run on a connection with an open local transaction but no
                ' Transaction set raises an error instead of executing.
                Dim olCmd As New OleDb.OleDbCommand
                olCmd.Connection = olConn
                olCmd.Transaction = olTr
                ' Count, DELETE and INSERT all reuse this single parameter, so each statement must
                ' contain exactly one "?". Nothing is sent as an empty string.
                olCmd.Parameters.AddWithValue("?", If(codeSub, ""))

                ' The form is chosen by the module-level номерГЛР_безООПТ, not by an argument, so
                ' it must be set before this call. Only one branch runs per call, and only that
                ' form's _суб table is touched.
                If номерГЛР_безООПТ ="1" Then
                    ' The WHERE code list repeats the HAVING list of strSQL_1. A code added to
                    ' only one of them would either trigger a rebuild that inserts nothing for it
                    ' or leave its old summary row in place.
                    olCmd.CommandText = "Select Count(D1.КодСубъектаРФ) As кол From Данные_1ГЛР As D1 WHERE (((D1.КодЦН)='50' Or (D1.КодЦН)='51' Or (D1.КодЦН)='52' Or (D1.КодЦН)='53' Or (D1.КодЦН)='54' Or (D1.КодЦН)='42' Or (D1.КодЦН)='44') AND ((D1.КодСубъектаРФ)=?));"
                    ' If the region has no detail rows with these codes, its summary rows are left
                    ' as they are, neither deleted nor rebuilt.
                    Dim количество As Integer = olCmd.ExecuteScalar() 'если есть уже записи в этом субъекте
                    ' Count returns a number even when no rows match, so количество is 0 rather
                    ' than null for a region without detail rows.
                    If количество <> 0 Then
                        ' Delete and insert share one transaction. A failed insert rolls back the
                        ' delete, so the old summary survives.
                        olCmd.CommandText = "DELETE * FROM Данные_1ГЛР_суб WHERE (((Данные_1ГЛР_суб.КодЦН)='50' Or (Данные_1ГЛР_суб.КодЦН) = '51' Or (Данные_1ГЛР_суб.КодЦН) = '52' Or (Данные_1ГЛР_суб.КодЦН) = '53' Or (Данные_1ГЛР_суб.КодЦН) = '54' Or (Данные_1ГЛР_суб.КодЦН) = '42' Or (Данные_1ГЛР_суб.КодЦН) = '44') AND ((Данные_1ГЛР_суб.КодСубъектаРФ)=?));"
                        ' The old summary rows for this region and code list are removed first.
                        ' Without this, the INSERT below would add a second row for every КодЦН
                        ' already summarized.
                        olCmd.ExecuteNonQuery()
                        ' INSERT ... SELECT maps columns by position, not by alias. The 26 names
                        ' here must follow the order of strSQL_1's select list (region, code,
                        ' d1..d24). Reordering either side writes sums into the wrong columns. The
                        ' "?" inside strSQL_1 takes the shared region parameter.
                        olCmd.CommandText = "INSERT INTO  Данные_1ГЛР_суб ( КодСубъектаРФ, " & _
                            " КодЦН, " & _
                            " ОбщаяПлощадьЛесов, " & _
                            " ЛЗПокрытые, " & _
                            " ЛЗПокрытыеЛесКультуры, " & _
                            " ЛЗННесомкнувшиеся, " & _
                            " ЛЗНПитомники, " & _
                            " ЛЗНРедины, " & _
                            " ЛЗВГари, " & _
                            " ЛЗВПогибшие, " & _
                            " ЛЗВВырубки, " & _
                            " ЛЗВПрогалины, " & _
                            " ЛЗВЛесовосстановлениеИтого, " & _
                            " ЛЗВсего, " & _
                            " НЗПашни, " & _
                            " НЗСенокосы, " & _
                            " НЗПастбища, " & _
                            " НЗВоды, " & _
                            " НЗСады, " & _
                            " НЗДороги, " & _
                            " НЗУсадьбы, " & _
                            " НЗБолота, " & _
                            " НЗПески, " & _
                            " НЗЛедники, " & _
                            " НЗПрочие, " & _
                            " НЗВсего ) " & strSQL_1
                        ' Adds one row per КодЦН from the list that has detail rows for the
                        ' region. A code with no detail rows gets no summary row at all, not a
                        ' zero row.
                        olCmd.ExecuteNonQuery()
                    End If
                ElseIf номерГЛР_безООПТ="12" Then
                    ' Uses the same text comparison on КодСЛ as strSQL_12's HAVING, so the count,
                    ' delete and insert all cover the same set of codes.
                    olCmd.CommandText = "Select Count(D1.КодСубъектаРФ) As кол From Данные_12ГЛР As D1 WHERE ((D1.КодСЛ)='05' or (D1.КодСЛ)>='50') AND ((D1.КодСубъектаРФ)=?);"
                    Dim количество As Integer = olCmd.ExecuteScalar() 'если есть уже записи в этом субъекте
                    If количество <> 0 Then
                        ' Without a table prefix the column names refer to Данные_12ГЛР_суб. The
                        ' condition must stay equal to the count's and to strSQL_12's HAVING.
                        olCmd.CommandText = "DELETE * FROM Данные_12ГЛР_суб  WHERE (((КодСЛ)='05' or (КодСЛ)>='50') AND ((КодСубъектаРФ)=?));"
                        olCmd.ExecuteNonQuery()
                        ' The aliases in strSQL_12 skip numbers (d7..d11, d20, d21, d23, d24), but
                        ' only position matters. These eleven names must line up one to one with
                        ' its eleven selected columns.
                        olCmd.CommandText = "INSERT INTO  Данные_12ГЛР_суб ( КодСубъектаРФ, " & _
                            " КодСЛ, " & _
                            " ЛЗВГари, " & _
                            " ЛЗВПогибшие, " & _
                            " ЛЗВВырубки, " & _
                            " ЛЗВПрогалины, " & _
                            " ЛЗВЛесовосстановлениеИтого, " & _
                            " НЗБолота, " & _
                            " НЗПески, " & _
                            "   НЗПрочие, " & _
                            " НЗИтого ) " & strSQL_12
                        olCmd.ExecuteNonQuery()
                    End If
                ElseIf номерГЛР_безООПТ = "13" Then
                    ' The form-13 count uses IN with the same eight codes as strSQL_13 and the
                    ' DELETE below.
                    olCmd.CommandText = "Select Count(D1.КодСубъектаРФ) As кол From Данные_13ГЛР As D1 WHERE ((D1.КодЛесКультуры) in ('130','160','230','330','500','510','520','530')) AND ((D1.КодСубъектаРФ)=?);"
                    Dim количество As Integer = olCmd.ExecuteScalar() 'если есть уже записи в этом субъекте
                    If количество <> 0 Then
                        olCmd.CommandText = "DELETE * FROM Данные_13ГЛР_суб  WHERE (((КодЛесКультуры) IN ('130','160','230','330','500','510','520','530')) AND ((КодСубъектаРФ)=?));"
                        olCmd.ExecuteNonQuery()
                        ' Fourteen data columns after region and code, in the order of d1..d14 in
                        ' strSQL_13. ПересчитатьСубъектИные later balances these same fields in
                        ' Данные_13ГЛР_суб.
                        olCmd.CommandText = "INSERT INTO  Данные_13ГЛР_суб ( КодСубъектаРФ, " & _
                            " КодЛесКультуры, " & _
                            " ЛесНасажденияВсегоПО, " & _
                            " НесомкнувшиесяВсегоПО, " & _
                            " ЛесНасажденияПГ, " & _
                            " ПогиблоПГ, " & _
                            " ВырубленоПГ, " & _
                            " ЛесНасажденияПринято, " & _
                            " НесомкнувшиесяПринято, " & _
                            "   ЛесНасажденияПередано, " & _
                            " НесомкнувшиесяПередано, " & _
                            "ПроведеноЛВМероприятий, " & _
                             "ЛесНасаждения, " & _
                             "НесомкнувшиесяВсего, " & _
                             "НесомкнувшиесяНеуд, " & _
                             "Списано ) " & strSQL_13
                        olCmd.ExecuteNonQuery()
                    End If
                End If
                ' Commit also runs when no branch matched or the count was zero. In those cases
                ' nothing was written and the empty transaction simply closes.
                olTr.Commit()
            Catch ex As Exception
                ' Rolling back here restores any summary rows the DELETE removed, as long as the
                ' failure happened before Commit.
                olTr.Rollback()
                ' The error is only shown to the user and not rethrown, so the caller cannot tell
                ' that the recalculation failed.
                MsgBox("Что-то пошло не так при пересчет итоговых значений. " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Ошибка в данных")
            Finally
                ' The connection is closed in Finally, and Using disposes it again. Both run on
                ' success and on error.
                olConn.Close()
            End Try
        End Using

    End Sub

    Public Sub ПересчитатьСубъектИные(ByVal codeSub As String)

        ' Each field is balanced independently of the others. Every name must be a column of
        ' Данные_13ГЛР_суб.
        Dim listFields As New List(Of String)
        ' The list order is the order in which fields are clamped and then balanced. Both loops
        ' below walk the same list.
        listFields.Add("ЛесНасажденияВсегоПО")
        listFields.Add("НесомкнувшиесяВсегоПО")
        listFields.Add("ЛесНасажденияПГ")
        listFields.Add("ПогиблоПГ")
        listFields.Add("ВырубленоПГ")
        listFields.Add("ЛесНасажденияПринято")
        listFields.Add("НесомкнувшиесяПринято")
        listFields.Add("ЛесНасажденияПередано")
        listFields.Add("НесомкнувшиесяПередано")
        listFields.Add("ПроведеноЛВМероприятий")
        listFields.Add("ЛесНасаждения")
        listFields.Add("НесомкнувшиесяВсего")
        listFields.Add("НесомкнувшиесяНеуд")
        listFields.Add("Списано")

        Using olConn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            olConn.Open()
            ' There is no transaction here. Each UPDATE or INSERT stands on its own, so an error
            ' midway keeps the fields already balanced.
            Try
                Dim olCmd As New OleDb.OleDbCommand
                ' olCmd2 carries the writes and the 160-row count. olCmd meanwhile holds the
                ' reader over the pivot for the current field.
                Dim olCmd2 As New OleDb.OleDbCommand
                olCmd.Connection = olConn
                ' Every statement run through either command has exactly one "?", bound to this
                ' region code by position. Nothing is sent as an empty string.
                olCmd.Parameters.AddWithValue("?", If(codeSub, ""))
                ' Each command has its own parameter collection, so the region code is bound
                ' separately to both.
                olCmd2.Parameters.AddWithValue("?", If(codeSub, ""))

                Dim Reader As OleDb.OleDbDataReader
                ' Counts the line-100 rows. Only zero versus non-zero matters. It is a Decimal but
                ' holds whole numbers.
                Dim d_100 As Decimal = 0
                ' Reused across fields. Each branch that writes it assigns a fresh value before
                ' use.
                Dim sum As Decimal = 0
                Dim sSQL As String = "SELECT Данные_13ГЛР_суб.КодЛесКультуры FROM Данные_13ГЛР_суб WHERE " & _
                        " (((Данные_13ГЛР_суб.КодЛесКультуры)='100') AND ((Данные_13ГЛР_суб.КодСубъектаРФ)=?));"
                olCmd.CommandText = sSQL

                Reader = olCmd.ExecuteReader()

                ' Reading to the end counts the rows without a Count query. A region with two
                ' line-100 rows gives 2, which still just means "present".
                While Reader.Read
                    d_100 = d_100 + 1
                End While
                ' The reader must be closed before olCmd gets new text and runs another
                ' ExecuteReader.
                Reader.Close()
                ' Balancing runs only when the region has a line-100 row; otherwise nothing is
                ' changed.
                If d_100 <> 0 Then

                    ' Negative line-160 values are reset to 0 before anything is summed. This way,
                    ' the pivot's 160 column reflects the clamped values when it is tested for
                    ' zero below.
                    For Each s As String In listFields
                        ' {0} is only ever a name from listFields, which is why it can be placed
                        ' directly into the SQL text.
                        olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='160' and D.КодСубъектаРФ=? and D.{0}<0", s)
                        ' olCmd2 has no connection until here. It is set before its first use and
                        ' again in the balancing loop.
                        olCmd2.Connection = olConn
                        olCmd2.ExecuteNonQuery()
                    Next

                    d_100 = 0

                    For Each s As String In listFields
                        olCmd.CommandText = String.Format("SELECT D.КодСубъектаРФ, " & _
                        "Sum(IIf([КодЛесКультуры]='100',[{0}],0)) AS 100, " & _
                        "Sum(IIf([КодЛесКультуры]='110',[{0}],0)) AS 110, " & _
                        "Sum(IIf([КодЛесКультуры]='120',[{0}],0)) AS 120, " & _
                        "Sum(IIf([КодЛесКультуры]='130',[{0}],0)) AS 130, " & _
                        "Sum(IIf([КодЛесКультуры]='140',[{0}],0)) AS 140, " & _
                        "Sum(IIf([КодЛесКультуры]='150',[{0}],0)) AS 150, " & _
                        "Sum(IIf([КодЛесКультуры]='160',[{0}],0)) AS 160 " & _
                        "FROM Данные_13ГЛР_суб as D " & _
                        "WHERE  D.КодСубъектаРФ=? " & _
                        "GROUP BY D.КодСубъектаРФ;", s)
                        ' One reader per field. It must be closed before the next field's query
                        ' reuses olCmd.
                        Reader = olCmd.ExecuteReader()
                        ' Same connection as olCmd. The writes go through olCmd2 while this
                        ' field's reader is still open.
                        olCmd2.Connection = olConn

                        While Reader.Read
                            
                            If Reader.Item(1) = 0 Then ' нет записей по 100 строке 
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='110' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='120' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='130' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='140' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='150' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                                olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}=0 where D.КодЛесКультуры='160' and D.КодСубъектаРФ=?", s)
                                olCmd2.ExecuteNonQuery()
                            Else
                                If Reader.Item(4) = 0 Then 'для лесных площадей не покрытых лесной растительностью
                                    ' The remainder excludes 130 (it is 0) and 160 (about to be
                                    ' overwritten). Example: 100 = 50.0, 110 = 10.0, 120 = 5.0,
                                    ' 140 = 3.0, 150 = 2.0 gives 160 = 30.0, rounded to one
                                    ' decimal.
                                    sum = Math.Round(Reader.Item(1) - Reader.Item(2) - Reader.Item(3) - Reader.Item(5) - Reader.Item(6), 1)

                                    Dim cnt As Decimal
                                    ' Decides between updating an existing line-160 row and
                                    ' creating one.
                                    olCmd2.CommandText = "Select Count(КодСубъектаРФ) AS Cnt from  Данные_13ГЛР_суб  where КодЛесКультуры='160' and КодСубъектаРФ=?"
                                    cnt = olCmd2.ExecuteScalar

                                    If cnt <> 0 Then
                                        ' The number goes into the SQL as quoted text in the
                                        ' current culture's number format, and Jet converts it
                                        ' back to the field's type.
                                        olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}='" & Math.Round(sum, 1) & "' where D.КодЛесКультуры='160' and D.КодСубъектаРФ=?", s)
                                    Else
                                        ' A new 160 row gets only the region, the code '160' and
                                        ' this field. The remaining fields are filled as later
                                        ' iterations find the row and take the UPDATE path. The
                                        ' sum is written as quoted text, as in the UPDATE.
                                        olCmd2.CommandText = String.Format("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, {0}) VALUES(?,'{1}', '{2}')", s, 160, sum)
                                    End If

                                    olCmd2.ExecuteNonQuery()

                                ElseIf Reader.Item(7) = 0 Then

                                    sum = Reader.Item(1) - Reader.Item(2) - Reader.Item(3) - Reader.Item(5) - Reader.Item(6)
                                    olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}='" & sum & "' where D.КодЛесКультуры='130' and D.КодСубъектаРФ=?", s)
                                    olCmd2.ExecuteNonQuery()
                                Else
                                    ' Both 130 and 160 hold values, so 160 takes what is left
                                    ' after every other line, 130 included.
                                    sum = Reader.Item(1) - Reader.Item(2) - Reader.Item(3) - Reader.Item(4) - Reader.Item(5) - Reader.Item(6)

                                    olCmd2.CommandText = String.Format("UPDATE  Данные_13ГЛР_суб as D set {0}='" & sum & "' where D.КодЛесКультуры='160' and D.КодСубъектаРФ=?", s)

                                    olCmd2.ExecuteNonQuery()
                                End If
                            End If
                        End While
                        ' Closed before the next field's ExecuteReader reuses olCmd.
                        Reader.Close()
                    Next

                End If


            Catch ex As Exception

                ' With no transaction, nothing is rolled back. Fields processed before the error
                ' stay written, and the caller is not told the call failed.
                MsgBox("Что-то пошло не так при пересчет итоговых значений. " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Ошибка в данных")
            Finally
                ' Runs on success and on error, before Using disposes the connection.
                olConn.Close()
            End Try
        End Using


    End Sub

End Module
