Imports System.Reflection
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

''' <summary>
''' Does the host's part for the user scripts of VBscripts (VB) and CSscripts (C#): connects to a running program on its plug-in
''' port as a plug-in does, hands the application objects to VBinit / CSinit and calls a script's method.
''' Usage: ScriptHost vb|cs ClassName [Method [Parameter]]   (program on 127.0.0.1:10400; Method defaults to Main)
''' </summary>
Public Module Program

    Public Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: ScriptHost vb|cs ClassName [Method [Parameter]]")
            Return 2
        End If
        Dim ep As New ScsTcpEndPoint("127.0.0.1", 10400)
        Dim hsClient = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IHSApplication)(ep)
        Dim sdkClient = ScsServiceClientBuilder.CreateClient(Of HomeSeer.PluginSdk.IHsController)(ep)
        hsClient.Connect()
        sdkClient.Connect()
        Try
            Dim scripts As Assembly
            Dim className As String = args(1)
            If args(0).ToLower = "vb" Then
                Call New VBscripts.VBinit().SetHsObject(hsClient.ServiceProxy, sdkClient.ServiceProxy)
                scripts = GetType(VBscripts.VBinit).Assembly
                className = "VBscripts." & className
            Else
                CSscripts.CSinit.hsobject = hsClient.ServiceProxy
                CSscripts.CSinit.hs4object = sdkClient.ServiceProxy
                scripts = GetType(CSscripts.CSinit).Assembly
            End If
            ' The script classes are made after VBinit / CSinit are set: C# scripts copy the objects when made.
            Dim script As Object = Activator.CreateInstance(scripts.GetType(className, True, True), True)
            Dim method As MethodInfo = script.GetType().GetMethod(If(args.Length > 2, args(2), "Main"),
                BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            Dim parms() As Object = If(method.GetParameters().Length = 0, {}, {If(args.Length > 3, args(3), "")})
            Console.WriteLine("Result: " & Convert.ToString(method.Invoke(script, parms)))
            Return 0
        Finally
            hsClient.Disconnect()
            sdkClient.Disconnect()
        End Try
    End Function

End Module
