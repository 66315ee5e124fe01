' Stands in for System.Diagnostics.Process on Mono, for the members the program calls. Mono 6.8 opens no document or
' folder by Process.Start(path): its shell-execute finds xdg-open but never runs it and throws ("Access denied" for a
' file, "Cannot find the specified file" for a folder). Start hands the path to xdg-open (xdg-utils); the runtime's
' own Process does the rest.
Namespace Global.System.Diagnostics
    Friend Class Process
        Private Shared ReadOnly Runtime As Type = GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process")
        Private ReadOnly Real As Object

        Private Sub New(real As Object)
            Me.Real = real
        End Sub

        Public Shared Sub Start(fileName As String)
            Dim opener As Object = Activator.CreateInstance(Runtime)
            opener.StartInfo = New ProcessStartInfo("xdg-open", """" & fileName.Replace("\", "/") & """")
            opener.Start()
        End Sub

        Public Shared Function GetProcessesByName(processName As String) As Process()
            Dim found As Object() = Runtime.GetMethod("GetProcessesByName", {GetType(String)}).Invoke(Nothing, {processName})
            Return found.Select(Function(p) New Process(p)).ToArray()
        End Function

        Public ReadOnly Property MainWindowTitle As String
            Get
                Return Real.MainWindowTitle
            End Get
        End Property

        Public Sub Kill()
            Real.Kill()
        End Sub
    End Class
End Namespace
