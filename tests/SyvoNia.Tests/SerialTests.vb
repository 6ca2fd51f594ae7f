Imports System.Text
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>
''' Serial ports: socat makes a pseudo-terminal at /dev/ttyS76 (the program's COM77) and holds its other end on
''' its own stdin/stdout; a plug-in opens COM77 through the application API, sends to it and receives from it.
''' </summary>
<Collection("program")>
Public Class SerialTests

    Public Sub New(prog As SharedProgram)
    End Sub

    <Fact>
    Public Sub ComPortSendsAndReceivesOnAPseudoTerminal()
        IO.File.Delete("/dev/ttyS76") ' a link an earlier run left behind
        Dim psi As New ProcessStartInfo("socat", "pty,link=/dev/ttyS76,raw,echo=0 stdio")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        Using socat As Process = Process.Start(psi),
              client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint("127.0.0.1", 10400), Nothing)
            Try
                RunningProgram.WaitFor(Function() IO.File.Exists("/dev/ttyS76"), 5)
                client.Connect()
                Dim hs As IHSApplication = client.ServiceProxy
                Assert.Equal("", hs.OpenComPort(77, "9600,n,8,1", 0, "", ""))

                hs.SendToComPort(77, "PING" & vbCr)
                Dim sent As New StringBuilder()
                Dim buf(63) As Byte
                Dim reading = socat.StandardOutput.BaseStream.ReadAsync(buf, 0, buf.Length)
                RunningProgram.WaitFor(Function()
                                           If reading.IsCompleted Then
                                               sent.Append(Encoding.ASCII.GetString(buf, 0, reading.Result))
                                               If sent.ToString() <> "PING" & vbCr Then reading = socat.StandardOutput.BaseStream.ReadAsync(buf, 0, buf.Length)
                                           End If
                                           Return sent.ToString() = "PING" & vbCr
                                       End Function, 5)

                socat.StandardInput.Write("PONG" & vbCrLf)
                socat.StandardInput.Flush()
                Dim got As New StringBuilder()
                RunningProgram.WaitFor(Function()
                                           got.Append(hs.GetComPortData(77))
                                           Return got.ToString() = "PONG" & vbCrLf
                                       End Function, 5)
                hs.CloseComPort(77)
            Finally
                ' end of its input ends socat, which then removes the link
                socat.StandardInput.Close()
                If Not socat.WaitForExit(3000) Then socat.Kill()
            End Try
        End Using
    End Sub

End Class
