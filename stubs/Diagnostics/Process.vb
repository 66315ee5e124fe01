' Stands in for System.Diagnostics.Process on Mono, for the members the program calls: Start(fileName),
' GetProcessesByName and Kill. Mono 6.8 opens no document or folder: its shell start gives up after the failed
' direct start ("Access denied", "Cannot find the specified file") and never reaches xdg-open. Start hands the
' path to xdg-open, the desktop's opener; the other members pass to Mono's class.
Namespace Global.System.Diagnostics
    Public Class Process
        Private Shared ReadOnly MonoProcess As Type = GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process")
        Private ReadOnly Inner As Object

        Private Sub New(inner As Object)
            Me.Inner = inner
        End Sub

        Public Shared Function Start(fileName As String) As Process
            Dim info As New ProcessStartInfo("xdg-open", """" & fileName.Replace("\", "/") & """") With {.UseShellExecute = False}
            Return New Process(MonoProcess.GetMethod("Start", {GetType(ProcessStartInfo)}).Invoke(Nothing, {info}))
        End Function

        Public Shared Function GetProcessesByName(processName As String) As Process()
            Dim found As Object() = MonoProcess.GetMethod("GetProcessesByName", {GetType(String)}).Invoke(Nothing, {processName})
            Return found.Select(Function(p) New Process(p)).ToArray()
        End Function

        Public Sub Kill()
            MonoProcess.GetMethod("Kill", Type.EmptyTypes).Invoke(Inner, Nothing)
        End Sub
    End Class
End Namespace
