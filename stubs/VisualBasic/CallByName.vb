' Stands in for one member of Visual Basic's run-time library on Mono: Interaction.CallByName.
' Mono's case-insensitive member lookup finds no member whose name is Cyrillic, so the library's
' CallByName fails on the forms' m_… methods. Method calls only, as the forms make them.
Imports System.Reflection

Module MonoCallByName
    Public Function CallByName(ObjectRef As Object, ProcName As String, UseCallType As CallType, ParamArray Args() As Object) As Object
        Dim method = ObjectRef.GetType().GetMethods().First(Function(m) String.Equals(m.Name, ProcName, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = Args.Length)
        Try
            Return method.Invoke(ObjectRef, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module
