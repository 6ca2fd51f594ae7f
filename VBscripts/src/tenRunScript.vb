Imports Scheduler
Imports HomeSeerAPI
Public Class tenRunScript

    Public Sub Main(ByVal Parms As Object)

        Dim Parms1 As String

        ' Parms will come through as string if called from
        ' action menu as an Action and from the EXEC function
        ' in a running script.  If called as a trigger then
        ' it will be array of Parms1
        If Parms.GetType.ToString = "System.String" Then
            ' Parms is an Object here, so the assignment converts it to a string at run time.
            Parms1 = Parms
        Else
            Dim arParms As String()
            arParms = CType(Parms, String())
            ' Only the first array element is used, and any further elements are ignored.
            Parms1 = arParms(0)
        End If

        ' here we assume that the script and name of the script to execute followed by parameters,
        ' if any, which are to be passed on to that script.
        '
        ' e.g. ScriptName|ScriptMethod|Param1|Param2|Param3
        '
        ' Param1  mandatory ScriptName - WriteLine (just like in the Util Script Plugin
        ' Param2  mandatory ScriptMethod, e.g. SampleScript1
        ' Param3  optional Message that is to be sent back to HS
        ' Param4  optional
        Dim Params() As String
        ' Confirm at least two atributes are set.  
        Params = Parms1.Split(Convert.ToChar("|"))
        ' Text with no "|" gives one part and is rejected, because both ScriptName and
        ' ScriptMethod are needed.
        If Params.Count < 2 Then
            hs.WriteLog("tenRunScript", "You must specify at least 2 parameters, ScriptName and ScriptMethod")
            hs.WriteLog("tenRunScript", "  Parms: " & Parms1)
            Exit Sub
        End If

        Dim scriptParms As String = ""

        ' Parts from the third on are rejoined with "|" only for the log line. For example,
        ' "S|M|a|b" gives "a|b".
        If Params.Count > 2 Then

            For i = 2 To (Params.Count - 1)
                scriptParms = scriptParms & Params(i) & "|"
            Next

            ' Remove the extra | at the end
            scriptParms = scriptParms.Substring(0, scriptParms.Length - 1)
        End If

        hs.WriteLog("tenRunScript", "Script: " & Params(0) & "       Method: " & Params(1))
        If Params.Count > 2 Then
            hs.WriteLog("tenRunScript", "    Parms: " & scriptParms)
        End If

        Dim VBscripts As HomeSeerAPI.PluginAccess

        ' Confirm Plugin is Running and Connected
        Try
            ' An exception while building the plugin access object is logged, and the script exits
            ' without calling it.
            VBscripts = New PluginAccess(hs, "tenScripting4", "")
        Catch ex As Exception
            hs.WriteLog("tenRunScript", "Exception Trying to access tenScripting4:" & ex.Message)
            Exit Sub
        End Try

        If IsNothing(VBscripts) Then
            hs.WriteLog("tenRunScript", "Could not connect to tenScripting4.  Make sure it is running.")
            Exit Sub
        End If

        ' The access object can exist while the plugin is not connected, so this is checked before
        ' any call is made.
        If VBscripts.Connected Then
            hs.WriteLog("tenRunScript", "Connected to tenScripting4.  Will now run " & Params(0))
        Else
            hs.WriteLog("tenRunScript", "Failed to connect to tenScripting4. Make sure the tenScripting4 VS project is running.")
            Exit Sub
        End If

        ' The full original string is passed as a single array item, leaving the plugin to split
        ' out script, method and parameters.
        Try
            ' Initiate the Call as PluginFunction:
            ' Execute the Script and pass it all parameters
            VBscripts.PluginFunction("AutoRunScript", {Parms1})
        Catch ex As Exception
            hs.WriteLog("tenRunScript", "Exception calling tenScripting4.AutoRunScript:" & ex.Message)
        End Try

    End Sub

End Class
