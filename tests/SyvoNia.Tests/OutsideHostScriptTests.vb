Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The scripts in VBscripts that can only reach an outside or fixed LAN host (HttpToTablet, RunAlexaRoutine, DraroLix) run
''' through the example up to that call: the senders that take the address as a parameter are pointed at a listener on
''' 127.0.0.1; the entry points with a fixed address run only along paths that stop before it.
''' </summary>
<Collection("program")>
Public Class OutsideHostScriptTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    <Fact>
    Public Sub OutsideHostScriptsRunUpToTheirCall()
        Dim asked As New Concurrent.ConcurrentQueue(Of String)
        Dim http As HttpListener = ServeHttp(Function(ctx)
                                                 asked.Enqueue(ctx.Request.RawUrl)
                                                 Return Text.Encoding.UTF8.GetBytes(If(ctx.Request.RawUrl.StartsWith("/trigger"), "{""success"":true}", "ok"))
                                             End Function)
        Dim url As String = http.Prefixes.First()
        Try
            ' HttpToTablet upper-cases the reply before it looks for OK, SendToTablet doesn't
            Assert.Contains("Result: OK", ScriptTests.Runs("vb HttpToTablet SendPush """ & url & "beep"""))
            Assert.Contains("Result: ok" & vbLf, ScriptTests.Runs("vb SendToTablet SendPush """ & url & "sendmessage?message=hello"""))
            Assert.Contains("Result: {""success"":true}", ScriptTests.Runs("vb RunAlexaRoutine WebRequest """ & url & "trigger?device=x"""))
            Assert.Equal({"/beep", "/sendmessage?message=hello", "/trigger?device=x"}, asked.ToArray())
        Finally
            http.Stop()
        End Try
        ' nothing answers: the failure is logged and an empty result returned
        Assert.Contains("Result: " & Environment.NewLine, ScriptTests.Runs("vb HttpToTablet SendPush """ & url & "gone"""))
        ScriptTests.WaitForLog("HttpToTablet~!~HTTP Request Failed: ")
        ' caller ID: a number that isn't 10 digits stops before the fixed lookup host; no PBX device stops before the rest
        ScriptTests.Runs("vb GetCallerId Main ""5551234|x""")
        ScriptTests.WaitForLog("Supplied parameter not 10 digits exactly: 5551234")
        ScriptTests.WaitForLog("P=5551234  N=")
        ScriptTests.Runs("vb PbxRecordReceived Main x")
        ScriptTests.WaitForLog("Device tenHsPanPbx01 Not Found")
        ' a number with an asterisk keeps every digit before it
        Assert.Contains("Result: 314.555.1234" & vbLf, ScriptTests.Runs("vb PbxRecordReceived FormatPhoneNumber ""3145551234*2"""))
        ' the UPB export (path from UPBSpud.ini): both channels of a two-channel switch on the link are saved
        Dim export As String = IO.Path.Combine(prog.Folder, "upbexport.csv")
        IO.File.WriteAllLines(export, {"2,7,UpbRoombaLink", "2,8,UpbRestoreLink", "3,12,0,0,0,0,0,0,2,0,0,Upbroomba,Switch",
                                       "3,13,0,0,0,0,0,0,2,0,0,Upbrestore,Switch", "4,0,0,12,7", "4,0,0,13,8"})
        IO.File.WriteAllText(IO.Path.Combine(prog.Folder, "scripts", "MakeDevice.vb"), ScriptTests.MakeDeviceScript)
        For Each dev As String In {"Upbroomba Switch - Ch 1", "Upbroomba Switch - Ch 2", "Upbrestore Switch - Ch 1", "Upbrestore Switch - Ch 2"}
            ScriptTests.MakeDevice("Upb|Upb|" & dev)
        Next
        Using c = ScriptTests.Plugin()
            c.ServiceProxy.SaveINISetting("UPSTART", "export_file", export, "UPBSpud.ini")
        End Using
        ScriptTests.Runs("vb AlexaRoomba UpbRetrieveStatus UpbRoombaLink")
        ScriptTests.WaitForLog("Saving Current State for: Upbroomba Switch - Ch 2:")
        ScriptTests.Runs("vb UPBSaveAndRestore UpbRetrieveStatus UpbRestoreLink")
        ScriptTests.WaitForLog("Saving Current State for: Upbrestore Switch - Ch 2:")
    End Sub

End Class
