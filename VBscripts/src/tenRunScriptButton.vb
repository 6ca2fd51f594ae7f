Imports Scheduler
Imports HomeSeerAPI
Public Class tenRunScriptButton

    ''' <summary>
    ''' Parms(0) is the button's device ref, and CInt throws if it is not numeric. Parms(1) is the
    ''' pipe-delimited Target text.
    ''' </summary>
    Public Sub Main(ByVal Parms() As Object)

        'Providing just the associated HS reference number when creating the button from the Status/Control screen.
        hs.WriteLog("tenRunScriptButton", "DeviceButton Ref:" & CInt(Parms(0)))


        'Providing any additional parameters to the VB Script in the 'Target' box in place of normal song details.
        Dim Parms1 As String = Parms(1).ToString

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
        ' "Script" alone splits into one part, so a call without at least one "|" is logged and
        ' stops here.
        If Params.Count < 2 Then
            hs.WriteLog("tenRunScriptButton", "You must specify at least 2 parameters, ScriptName and ScriptMethod")
            hs.WriteLog("tenRunScriptButton", "  Parms: " & Parms1.ToString)
            Exit Sub
        End If

        Dim scriptParms As String = ""

        ' Parts from the third on are rejoined only for logging. For example, "S|M|a|b" logs
        ' "a|b".
        If Params.Count > 2 Then

            For i = 2 To (Params.Count - 1)
                scriptParms = scriptParms & Params(i) & "|"
            Next

            ' Remove the extra | at the end
            scriptParms = scriptParms.Substring(0, scriptParms.Length - 1)
        End If

        hs.WriteLog("tenRunScriptButton", "Script: " & Params(0) & "       Method: " & Params(1))
        If Params.Count > 2 Then
            hs.WriteLog("tenRunScriptButton", "    Parms: " & scriptParms)
        End If

        Dim VBscripts As HomeSeerAPI.PluginAccess

        ' Confirm Plugin is Running and Connected
        Try
            ' A failure to build the plugin access object is logged, and the script exits.
            VBscripts = New PluginAccess(hs, "tenScripting4", "")
        Catch ex As Exception
            hs.WriteLog("tenRunScriptButton", "Exception Trying to access tenScripting4:" & ex.Message)
            Exit Sub
        End Try

        If IsNothing(VBscripts) Then
            hs.WriteLog("tenRunScriptButton", "Could not connect to tenScripting4.  Make sure it is running.")
            Exit Sub
        End If

        ' The access object can exist while the plugin is not connected, so this is checked before
        ' calling.
        If VBscripts.Connected Then
            hs.WriteLog("tenRunScriptButton", "Connected to tenScripting4.  Will now run " & Params(0))
        Else
            hs.WriteLog("tenRunScriptButton", "Failed to connect to tenScripting4. Make sure the tenScripting4 VS project is running.")
            Exit Sub
        End If

        ' The whole Parms1 string, not scriptParms, is sent as one item, so the plugin does its
        ' own splitting.
        Try
            ' Initiate the Call as PluginFunction:
            ' Execute the Script and pass it all parameters
            VBscripts.PluginFunction("AutoRunScript", {Parms1})
        Catch ex As Exception
            hs.WriteLog("tenRunScriptButton", "Exception calling tenScripting4.AutoRunScript:" & ex.Message)
        End Try

    End Sub

End Class
