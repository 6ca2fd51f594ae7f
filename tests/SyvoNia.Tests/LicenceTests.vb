Imports System.Collections.Concurrent
Imports HomeSeer.PluginSdk
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>The licence state the program reads from its store, where users and plug-ins see it.</summary>
<Collection("program")>
Public Class LicenceTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>A plug-in that needs a licence (access level 2), found by name by the core.</summary>
    Public Class LicensedPlugin
        Public ReadOnly Calls As New ConcurrentQueue(Of String)
        Public ReadOnly Property Id As String = "D9Licensed"
        Public ReadOnly Property Name As String = "D9Licensed"
        Public ReadOnly Property AccessLevel As Integer = 2
        Public ReadOnly Property HasSettings As Boolean = False

        Public Function InitIO() As Boolean
            Calls.Enqueue("InitIO")
            Return True
        End Function

        Public Sub ShutdownIO()
        End Sub
    End Class

    ''' <summary>The system without a licence shows unlicensed on about and register, is the Standard edition to plug-ins,
    ''' and a registration through the JSON API is refused; a plug-in that needs a licence and has none is refused and
    ''' disconnected, never started.</summary>
    <Fact>
    Public Sub UnregisteredStateIsShownAndLicenceIsEnforced()
        Assert.Contains("<td>License</td><td>Unlicensed</td>", prog.Http("/about.html"))
        Dim register As String = prog.Http("/register.html")
        Assert.Contains("(LicenseID=0)", register)
        Assert.Contains("not licensed", register)
        Using c = Connect(Of IHSApplication)()
            Assert.Equal(Enums.editions.HS4STANDARD, c.ServiceProxy.GetHSEdition())
        End Using
        Assert.StartsWith("{ ""Response"":""Error, Registration error ", prog.Http("/JSON?request=register&license=12345&password=pw"))

        Dim plugin As New LicensedPlugin()
        Using pc = ScsServiceClientBuilder.CreateClient(Of IHsController)(New ScsTcpEndPoint("127.0.0.1", 10400), plugin)
            pc.Connect()
            Assert.ThrowsAny(Of Exception)(Sub() pc.ServiceProxy.RegisterPlugin(plugin.Id, ""))
        End Using
        Threading.Thread.Sleep(1000)
        Assert.DoesNotContain("InitIO", plugin.Calls)
    End Sub

End Class
