' Stand-in for Microsoft Excel's automation object "Excel.Application", which the reports and the
' Excel import create with CreateObject and call late-bound. Only the members the code calls exist.
' Workbooks are read and written as XML Spreadsheet 2003 (SpreadsheetML) whatever the file extension;
' formatting calls are accepted and not rendered. Every Row and Cell carries ss:Index once loaded.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Global.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As Workbooks
        Public Property ActiveWorkbook As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly app As Application

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        Public Function Open(Filename As String) As Workbook
            app.ActiveWorkbook = New Workbook(Filename)
            Return app.ActiveWorkbook
        End Function
    End Class

    Public Class Workbook
        Friend Shared ReadOnly ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        Private ReadOnly doc As XDocument
        Private ReadOnly list As New List(Of Worksheet)

        Friend Sub New(filename As String)
            Using f = File.OpenRead(filename)
                doc = XDocument.Load(f, LoadOptions.PreserveWhitespace)
            End Using
            ' Declared last, the default namespace is the one the saved elements use (no "ss:").
            Dim d = doc.Root.Attribute("xmlns")
            If d IsNot Nothing Then d.Remove() : doc.Root.Add(d)
            For Each x In doc.Root.Elements(ss + "Worksheet")
                list.Add(New Worksheet(x))
            Next
        End Sub

        ' A name is matched without regard to case, an index counts from 1.
        Public Function Sheets(Index As Object) As Worksheet
            If TypeOf Index Is String Then Return list.First(Function(w) String.Equals(w.Name, Index, StringComparison.CurrentCultureIgnoreCase))
            Return list(CInt(Index) - 1)
        End Function

        Public Sub SaveAs(Filename As String)
            Using f = File.Create(Filename)
                doc.Save(f, SaveOptions.DisableFormatting)
            End Using
        End Sub

        ' Changes are never written back to the opened file.
        Public Sub Close(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Worksheet
        Private Shared ReadOnly ss As XNamespace = Workbook.ss
        Private ReadOnly table As XElement
        Public ReadOnly Property Name As String

        Friend Sub New(x As XElement)
            Name = CStr(x.Attribute(ss + "Name"))
            table = x.Element(ss + "Table")
            ' The counts would be wrong once rows are inserted; both are optional.
            table.SetAttributeValue(ss + "ExpandedRowCount", Nothing)
            table.SetAttributeValue(ss + "ExpandedColumnCount", Nothing)
            Dim r = 0
            For Each row In table.Elements(ss + "Row")
                r = If(CType(row.Attribute(ss + "Index"), Integer?), r + 1)
                row.SetAttributeValue(ss + "Index", r)
                Dim c = 0
                For Each cell In row.Elements(ss + "Cell")
                    c = If(CType(cell.Attribute(ss + "Index"), Integer?), c + 1)
                    cell.SetAttributeValue(ss + "Index", c)
                    c += If(CType(cell.Attribute(ss + "MergeAcross"), Integer?), 0)
                Next
            Next
        End Sub

        Public Sub [Select]()
        End Sub

        Public Function Cells(RowIndex As Integer, ColumnIndex As Integer) As Global.Excel.Range
            Return New Global.Excel.Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
        End Function

        ' Range("A19:P48"), Range("A1") or Range(cell, cell).
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Global.Excel.Range
            Dim a = ToRange(Cell1)
            Dim b = If(Cell2 Is Nothing, a, ToRange(Cell2))
            Return New Global.Excel.Range(Me, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
        End Function

        Private Function ToRange(v As Object) As Global.Excel.Range
            If TypeOf v Is Global.Excel.Range Then Return v
            Dim p = CStr(v).Split(":"c).Select(Function(s) Regex.Match(s.Replace("$", "").ToUpper, "^([A-Z]+)(\d+)$")).ToList
            Dim rc = p.Select(Function(m) {CInt(m.Groups(2).Value), m.Groups(1).Value.Aggregate(0, Function(n, ch) n * 26 + AscW(ch) - 64)}).ToList
            Return New Global.Excel.Range(Me, rc(0)(0), rc(0)(1), rc.Last()(0), rc.Last()(1))
        End Function

        ' An empty cell gives Nothing.
        Friend Function GetValue(r As Integer, c As Integer) As Object
            Dim d = GetCell(r, c, False)?.Element(ss + "Data")
            If d Is Nothing Then Return Nothing
            Select Case CStr(d.Attribute(ss + "Type"))
                Case "Number" : Return Double.Parse(d.Value, CultureInfo.InvariantCulture)
                Case "Boolean" : Return d.Value = "1"
                Case "DateTime" : Return Date.Parse(d.Value, CultureInfo.InvariantCulture)
                Case Else : Return d.Value
            End Select
        End Function

        ' Nothing, DBNull and "" empty the cell; its style stays.
        Friend Sub SetValue(r As Integer, c As Integer, v As Object)
            Dim empty = v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "")
            Dim cell = GetCell(r, c, Not empty)
            If cell Is Nothing Then Return
            cell.Elements(ss + "Data").Remove()
            cell.SetAttributeValue(ss + "Formula", Nothing)
            If empty Then Return
            Dim type = "String", text = v.ToString
            If TypeOf v Is Boolean Then
                type = "Boolean" : text = If(CBool(v), "1", "0")
            ElseIf TypeOf v Is Date Then
                type = "DateTime" : text = CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
            ElseIf TypeOf v IsNot String AndAlso IsNumeric(v) Then
                type = "Number" : text = Convert.ToDouble(v).ToString("R", CultureInfo.InvariantCulture)
            End If
            cell.AddFirst(New XElement(ss + "Data", New XAttribute(ss + "Type", type), text))
        End Sub

        ' Rows r and below move down by n; the new rows take the cells' formats from the row below
        ' (fromBelow) or above, without values.
        Friend Sub InsertRows(r As Integer, n As Integer, fromBelow As Boolean)
            Dim src = Find(table, ss + "Row", If(fromBelow, r, r - 1))
            For Each row In table.Elements(ss + "Row")
                If CInt(row.Attribute(ss + "Index")) >= r Then row.SetAttributeValue(ss + "Index", CInt(row.Attribute(ss + "Index")) + n)
            Next
            For i = r To r + n - 1
                Dim row = If(src Is Nothing, New XElement(ss + "Row"), New XElement(src))
                row.Descendants(ss + "Data").Remove()
                For Each cell In row.Elements(ss + "Cell")
                    cell.SetAttributeValue(ss + "Formula", Nothing)
                Next
                Put(table, ss + "Row", i, row)
            Next
        End Sub

        Private Function GetCell(r As Integer, c As Integer, create As Boolean) As XElement
            Dim row = Find(table, ss + "Row", r)
            If row Is Nothing Then
                If Not create Then Return Nothing
                row = Put(table, ss + "Row", r, New XElement(ss + "Row"))
            End If
            Dim cell = Find(row, ss + "Cell", c)
            If cell Is Nothing AndAlso create Then cell = Put(row, ss + "Cell", c, New XElement(ss + "Cell"))
            Return cell
        End Function

        Private Shared Function Find(parent As XElement, name As XName, i As Integer) As XElement
            Return parent.Elements(name).FirstOrDefault(Function(e) CInt(e.Attribute(ss + "Index")) = i)
        End Function

        ' Adds e with ss:Index i before the first sibling of that name with a higher index (Rows
        ' are the last children of a Table, Cells the only ones of a Row).
        Private Shared Function Put(parent As XElement, name As XName, i As Integer, e As XElement) As XElement
            e.SetAttributeValue(ss + "Index", i)
            Dim nxt = parent.Elements(name).FirstOrDefault(Function(s) CInt(s.Attribute(ss + "Index")) > i)
            If nxt Is Nothing Then parent.Add(e) Else nxt.AddBeforeSelf(e)
            Return e
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Worksheet, R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.Sheet = sheet : Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub

        ' Reads the first cell; a write goes to every cell of the range.
        Public Property Value As Object
            Get
                Return Sheet.GetValue(R1, C1)
            End Get
            Set(v As Object)
                For r = R1 To R2
                    For c = C1 To C2
                        Sheet.SetValue(r, c, v)
                    Next
                Next
            End Set
        End Property

        ' Formulas are not evaluated: the text is stored as a value.
        Public Property FormulaR1C1 As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property

        Public Sub ClearContents()
            Value = Nothing
        End Sub

        ' Data is a recordset with GetRows() (fields × rows); its rows go here by position, from
        ' this cell right and down. Returns the number of rows written.
        Public Function CopyFromRecordset(Data As Object) As Integer
            Dim rows As Object(,) = Data.GetRows()
            For r = 0 To rows.GetUpperBound(1)
                For f = 0 To rows.GetUpperBound(0)
                    Sheet.SetValue(R1 + r, C1 + f, rows(f, r))
                Next
            Next
            Return rows.GetLength(1)
        End Function

        Public ReadOnly Property EntireRow As Global.Excel.Range
            Get
                Return New Global.Excel.Range(Sheet, R1, 1, R2, 16384)
            End Get
        End Property

        ' Inserts whole rows in place of this range's rows; CopyOrigin 1 (xlFormatFromRightOrBelow)
        ' takes the format from below, otherwise from above.
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            Sheet.InsertRows(R1, R2 - R1 + 1, CopyOrigin IsNot Nothing AndAlso CInt(CopyOrigin) = 1)
        End Sub

        Public Sub [Select]()
        End Sub

        Public ReadOnly Property Font As New Font
        Public Property HorizontalAlignment As Object
        Public Property VerticalAlignment As Object

        Public Function Borders(Optional Index As Object = Nothing) As Border
            Return New Border
        End Function
    End Class

    Public Class Font
        Public Property Bold As Object
    End Class

    Public Class Border
        Public Property LineStyle As Object
        Public Property ColorIndex As Object
        Public Property Weight As Object
    End Class

End Namespace
