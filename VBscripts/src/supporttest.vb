' Splits a pipe-delimited argument into Parm, or keeps the whole text in Parm(0) when there is no
' "|", then writes a fixed "Support Test" entry through hs.WriteLog.
Imports Scheduler
Imports HomeSeerAPI

Public Class supporttest

    Public Sub Main(ByVal Parms As Object)
        Dim a As Boolean = False
        Dim b As Boolean = False
        Dim c As Boolean = False
        Dim Parm(10) As String
        Parm(0) = ""

        If Parms.ToString.Contains("|") = True Then
            Parm = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            Parm(0) = Parms.ToString
        End If

        Dim s As String = ""
        hs.WriteLog("Test", "Support Test")

    End Sub

End Class
