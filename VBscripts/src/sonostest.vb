' Accepts a pipe-delimited string or a string array as its argument, then makes one
' hs.PluginFunction call to PlayMusic with an argument list fixed in the code.
Imports Scheduler
Imports HomeSeerAPI

Public Class sonostest

    Public Sub Main(ByVal Parms As Object)
        Dim Parm(0) As String
        If Parms.GetType.ToString = "System.String" Then
            Parm(0) = ""
            If Parms.ToString.Contains("|") = True Then
                Parm = Parms.ToString.Split(Convert.ToChar("|"))
            Else
                Parm(0) = Parms.ToString
            End If
        Else
            Parm = CType(Parms, String())
        End If

        hs.PluginFunction("Sonos4", "", "PlayMusic", {"RINCON_48A6B885868201400", "", "", "Bach", "", "", True, 0})

    End Sub

End Class
