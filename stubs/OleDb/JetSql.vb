' Part of the stand-in for System.Data.OleDb (Microsoft Jet 4.0 OLE DB provider): reads the Jet connection
' string and translates the Jet SQL this program sends into SQLite SQL, in one place.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Friend Module JetSql
        ''' <summary>
        ''' The file named by Data Source in a Jet connection string, quotes removed and "\" turned into "/".
        ''' </summary>
        Friend Function DataSource(connectionString As String) As String
            Dim b As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Return CStr(b("Data Source")).Replace("\", "/")
        End Function

        ''' <summary>
        ''' A Mono.Data.Sqlite connection string for a Jet one. Like Jet, opening a missing file fails.
        ''' </summary>
        Friend Function SqliteConnectionString(connectionString As String) As String
            Return New SqliteConnectionStringBuilder With {.DataSource = DataSource(connectionString), .FailIfMissing = True}.ConnectionString
        End Function

        ' String literals, [bracketed names] and #m/d/yyyy# dates, taken out before the rules below run on the rest.
        Private ReadOnly Tokens As New Regex("'(?:[^']|'')*'|\[[^\]]*\]|#\d{1,2}/\d{1,2}/\d{4}[^#]*#")

        ''' <summary>
        ''' Jet SQL to SQLite SQL: DELETE * FROM, ORDER BY before UNION, #m/d/yyyy# dates, numeric aliases
        ''' (AS 100) and quoted numbers in the current culture ('12,5').
        ''' </summary>
        Friend Function Translate(sql As String) As String
            Dim kept As New List(Of String)
            Dim s As String = Tokens.Replace(sql, Function(m)
                                                      kept.Add(TranslateToken(m.Value))
                                                      Return ChrW(1) & (kept.Count - 1) & ChrW(2)
                                                  End Function)
            s = Regex.Replace(s, "\bDELETE\s+\*\s*FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bAS\s+(\d\w*)", "AS [$1]", RegexOptions.IgnoreCase)
            ' SQLite allows ORDER BY only after the last SELECT of a compound: move it there.
            Dim m2 As Match = Regex.Match(s, "\s(ORDER\s+BY\s[^()]*?)\s+(UNION\s.*?)\s*(;?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m2.Success AndAlso s.Substring(0, m2.Index).Count(Function(c) c = "("c) = s.Substring(0, m2.Index).Count(Function(c) c = ")"c) Then
                s = s.Substring(0, m2.Index) & " " & m2.Groups(2).Value & " " & m2.Groups(1).Value & m2.Groups(3).Value
            End If
            Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m) kept(CInt(m.Groups(1).Value)))
        End Function

        Private Function TranslateToken(token As String) As String
            If token.StartsWith("#") Then
                Return "'" & Date.Parse(token.Trim("#"c), CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            ' Jet read a quoted number in the Windows locale: '12,5' is 12.5.
            Dim sep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If token.StartsWith("'") AndAlso sep <> "." AndAlso Regex.IsMatch(token, "^'-?\d+" & Regex.Escape(sep) & "\d+'$") Then
                Return token.Trim("'"c).Replace(sep, ".")
            End If
            Return token
        End Function

        ''' <summary>
        ''' For INSERT INTO t (c1, c2 …) VALUES (?|@p, …): the declared SQLite type of the column each
        ''' parameter goes into, in order; Nothing for any other statement.
        ''' </summary>
        Friend Function InsertColumnTypes(sql As String, connection As SqliteConnection) As List(Of String)
            Dim m As Match = Regex.Match(sql, "^\s*INSERT\s+INTO\s+(\S+?)\s*\(([^)]*)\)\s*VALUES\s*\(((?:\s*(?:\?|@[^,)\s]+)\s*,?)+)\)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using cmd As New SqliteCommand("PRAGMA table_info(""" & m.Groups(1).Value.Trim("["c, "]"c) & """)", connection), rd As SqliteDataReader = cmd.ExecuteReader()
                While rd.Read()
                    types(rd.GetString(1)) = rd.GetString(2)
                End While
            End Using
            Dim declared As String = Nothing
            Return m.Groups(2).Value.Split(","c).Select(Function(c) If(types.TryGetValue(c.Trim().Trim("["c, "]"c), declared), declared, "")).ToList()
        End Function

        ''' <summary>
        ''' Jet converted a text value into a number column by locale: "12,5" gives 12.5, "" gives Null.
        ''' </summary>
        Friend Function ToColumnType(value As Object, declaredType As String) As Object
            Dim d As Double
            If Not TypeOf value Is String OrElse Not Regex.IsMatch(declaredType, "INT|REAL|FLOA|DOUB|NUM|DEC", RegexOptions.IgnoreCase) Then Return value
            If CStr(value) = "" Then Return DBNull.Value
            If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            Return value
        End Function
    End Module
End Namespace
