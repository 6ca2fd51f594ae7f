Imports System.Reflection
Imports Scheduler

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Calls a method, or gets or sets a property or field, by name on ObjectRef (looked up on
    ''' ObjType, case-insensitive). Arguments beyond those the member takes are left out; a method
    ''' with one array parameter gets the whole argument array.
    ''' </summary>
    Friend Function CallByNameLocal(ByVal ObjectRef As Object, ByVal ObjType As Type, ByVal ProcName As String, ByVal UseCallType As CallType, ByVal Args() As Object) As Object
        Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase
        If Args Is Nothing Then Args = New Object() {}
        If UseCallType = CallType.Method Then
            Dim one As MethodInfo = Nothing
            For Each mi As MethodInfo In ObjType.GetMethods(flags)
                If Not String.Equals(mi.Name, ProcName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim ps() As ParameterInfo = mi.GetParameters()
                If ps.Length = Args.Length AndAlso (ps.Length <> 1 OrElse Not ps(0).ParameterType.IsArray OrElse ps(0).ParameterType.IsInstanceOfType(Args(0))) Then Return mi.Invoke(ObjectRef, Args)
                If ps.Length = 1 AndAlso ps(0).ParameterType.IsArray Then one = mi
            Next
            If one IsNot Nothing Then Return one.Invoke(ObjectRef, New Object() {Args})
            Throw New MissingMemberException(ObjType.Name, ProcName)
        End If
        Dim pi As PropertyInfo = ObjType.GetProperty(ProcName, flags)
        If pi IsNot Nothing Then
            Dim idx(pi.GetIndexParameters().Length - 1) As Object
            Array.Copy(Args, idx, Math.Min(idx.Length, Args.Length))
            If UseCallType = CallType.Get Then Return pi.GetValue(ObjectRef, idx)
            pi.SetValue(ObjectRef, Args(Args.Length - 1), idx)
            Return Nothing
        End If
        Dim fi As FieldInfo = ObjType.GetField(ProcName, flags)
        If fi Is Nothing Then Throw New MissingMemberException(ObjType.Name, ProcName)
        If UseCallType = CallType.Get Then Return fi.GetValue(ObjectRef)
        fi.SetValue(ObjectRef, Args(Args.Length - 1))
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the licences again from Config\licenses.bin (after an upgrade) and, when asked, logs
    ''' the registration state found.
    ''' </summary>
    Friend Sub Recheck_LF(ByVal LogStatus As Boolean)
        Try
            clsRegister.RestoreLicenses()
            If LogStatus Then WriteMon("Startup", "License information re-read, registration status: " & clsRegister.GetRegistrationStatus("valbedex").ToString)
        Catch ex As Exception
            WriteMon("Error", "Re-reading the license information: " & ex.Message)
        End Try
    End Sub

End Module
End Namespace
