Imports System.Reflection
Imports _0_ГЛР_DORRERA_24

''' <summary>
''' Starts the program as its application framework does, on a fresh copy of the database the build
''' made, and answers the program's message boxes from a WinForms timer.
''' </summary>
Public Module Harness
    ''' <summary>Answers for the next message boxes, in order; when empty, Yes (or OK) is pressed.</summary>
    Public ReadOnly Answers As New Queue(Of DialogResult)
    ''' <summary>The text of every message box shown since Fresh.</summary>
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Answerer As New Timer With {.Interval = 30}
    Private ReadOnly OpenedLog As String = Path.Combine(Dir, "opened.txt")

    Public ReadOnly Property Dir As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    ''' <summary>A new database from the build, empty work folders and protocols.</summary>
    Public Sub Fresh()
        Answers.Clear()
        Answerer.Start()
        CloseMain()
        File.Copy(Path.Combine(Dir, "clean", "БД_13_ГЛР_1.5.mdb"), Path.Combine(Dir, "БД_13_ГЛР_1.5.mdb"), True)
        For Each folder In {"Загрузка", "АрхивыДляПересылки", "Выходные_документы"}
            If Directory.Exists(Path.Combine(Dir, folder)) Then Directory.Delete(Path.Combine(Dir, folder), True)
        Next
        For Each txt In Directory.GetFiles(Dir, "Протокол*.txt")
            File.Delete(txt)
        Next
        If File.Exists(OpenedLog) Then File.Delete(OpenedLog)
        Directory.SetCurrentDirectory(Dir)
        Messages.Clear()
    End Sub

    ''' <summary>
    ''' What the program hands to the desktop's opener goes to a stand-in xdg-open, first in PATH, which logs the path.
    ''' </summary>
    Sub New()
        Dim bin = Path.Combine(Dir, "opener")
        Directory.CreateDirectory(bin)
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & OpenedLog & "'" & vbLf)
        Shell("chmod +x """ & Path.Combine(bin, "xdg-open") & """", AppWinStyle.Hide, True)
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>The paths given to the opener, once there are as many as expected (it runs beside the program).</summary>
    Public Function Opened(count As Integer) As String()
        For i = 1 To 100
            If File.Exists(OpenedLog) AndAlso File.ReadAllLines(OpenedLog).Length >= count Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Return If(File.Exists(OpenedLog), File.ReadAllLines(OpenedLog), {})
    End Function

    ''' <summary>The main form, created by the application's own OnCreateMainForm, shown and loaded.</summary>
    Public Function StartMain() As frmMain
        Dim appType = GetType(_0_ГЛР_DORRERA_24.My.MyApplication)
        Dim app = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(app, Nothing)
        Dim main As frmMain = appType.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(app)
        main.Show()
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>Fresh start confirmed as the subject and forestry ("*" for "(Все)").</summary>
    Public Function Workstation(subject As String, forestry As String) As frmMain
        Fresh()
        Dim main = StartMain()
        main.cmbox_СубъектРФ.SelectedValue = subject
        main.cmbox_Лесничество.SelectedValue = forestry
        main.btn_Подтвердить.PerformClick()
        Return main
    End Function

    ''' <summary>A row of Данные_13ГЛР (forestry) or Данные_13ГЛР_суб (subject): the culture code, then the 14
    ''' measures in table order, the missing ones 0.</summary>
    Public Function Row(forestry As String, culture As String, ParamArray measures() As Double) As String
        Return Insert("Данные_13ГЛР", "'" & forestry.Substring(0, 2) & "', '" & forestry & "'", culture, measures)
    End Function

    Public Function SubjectRow(subject As String, culture As String, ParamArray measures() As Double) As String
        Return Insert("Данные_13ГЛР_суб", "'" & subject & "'", culture, measures)
    End Function

    Public Function Insert(table As String, codes As String, culture As String, measures() As Double) As String
        Dim all = measures.Concat(Enumerable.Repeat(0.0, 14 - measures.Length)).Select(Function(m) m.ToString(Globalization.CultureInfo.InvariantCulture))
        Return String.Format("INSERT INTO {0} VALUES ({1}, '{2}', {3})", table, codes, culture, String.Join(", ", all))
    End Function

    ''' <summary>A protocol the program writes (cp1251), by default the imports' load protocol.</summary>
    Public Function Protocol(Optional name As String = "ПротоколЗагрузки.txt") As String
        Return File.ReadAllText(Path.Combine(Dir, name), Text.Encoding.GetEncoding(1251))
    End Function

    ''' <summary>Closes the open forms, the last opened first: a data form shows the main form again as it closes.</summary>
    Public Sub CloseMain()
        For Each f In Application.OpenForms.Cast(Of Form).Reverse().ToArray()
            f.Close()
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>Runs a query on the working database and returns its first column as text.</summary>
    Public Function Column(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Dir, "БД_13_ГЛР_1.5.mdb"))
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, cn), rd = cmd.ExecuteReader()
                While rd.Read()
                    result.Add(Convert.ToString(rd(0), Globalization.CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        Return result
    End Function

    Private Sub Answerer_Tick(sender As Object, e As EventArgs) Handles Answerer.Tick
        Dim boxType = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType() Is boxType).ToArray()
            Dim buttons = box.Controls.OfType(Of Button).ToList()
            Dim wanted = If(Answers.Count > 0, Answers.Peek(), If(buttons.Any(Function(b) b.Text = "Yes"), DialogResult.Yes, DialogResult.OK))
            ' Mono's message box buttons carry their answer in their text, not in DialogResult.
            Dim button = buttons.FirstOrDefault(Function(b) b.Text = wanted.ToString())
            If button Is Nothing Then Continue For
            If Answers.Count > 0 Then Answers.Dequeue()
            Messages.Add(boxType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
            button.PerformClick()
        Next
    End Sub
End Module
