Namespace SyvoNia
''' <summary>
''' Reads and writes settings by field name through reflection on the shared fields of Global_Vars
''' and Global_Vars2 in the SyvoNia and Scheduler assemblies.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class SettingsManager
    Private Shared SyvoNiaAss As Reflection.Assembly
    Private Shared moduleTypeSyvoNia As Type
    Private Shared moduleTypeSyvoNia2 As Type

    Private Shared schedulerAss As Reflection.Assembly
    Private Shared moduleTypeSched As Type
    Private Shared moduleTypeSched2 As Type

    ''' <summary>
    ''' Loads both assemblies by name. On failure the error is logged and the type fields stay
    ''' Nothing, so lookups that follow throw.
    ''' </summary>
    Private Shared Sub Init()
        Try
            SyvoNiaAss = Reflection.Assembly.Load("SyvoNia")
            moduleTypeSyvoNia = SyvoNiaAss.GetType("SyvoNia.Global_Vars")
            moduleTypeSyvoNia2 = SyvoNiaAss.GetType("SyvoNia.Global_Vars2")
            schedulerAss = Reflection.Assembly.Load("Scheduler")
            moduleTypeSched = schedulerAss.GetType("Scheduler.Global_Vars")
            moduleTypeSched2 = schedulerAss.GetType("Scheduler.Global_Vars2")
        Catch ex As Exception
            WriteMon("Error", "In SettingManager Init:" & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
        End Try
    End Sub

    Private Shared Function GetFieldInfo(ByVal [var] As String) As Reflection.FieldInfo
        ' Lazy load on first use. Only moduleTypeSyvoNia is tested, so Init reruns whenever that
        ' type could not be found.
        If moduleTypeSyvoNia Is Nothing Then Init()
        Dim fieldInfo As Reflection.FieldInfo
        Try
            fieldInfo = moduleTypeSyvoNia.GetField([var], Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic) 'bypass nonpublic check
        Catch ex As Exception
        End Try
        ' The search order is SyvoNia.Global_Vars, Scheduler.Global_Vars, SyvoNia.Global_Vars2,
        ' Scheduler.Global_Vars2. The first match wins. SyvoNia types are searched for non-public
        ' fields only, and Scheduler types for public and non-public ones.
        If fieldInfo Is Nothing Then
            fieldInfo = moduleTypeSched.GetField([var], Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        End If
        If fieldInfo Is Nothing Then 'not in the core check we check SyvoNia
            fieldInfo = moduleTypeSyvoNia2.GetField([var], Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic) 'bypass nonpublic check
        End If
        If fieldInfo Is Nothing Then
            fieldInfo = moduleTypeSched2.GetField([var], Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        End If
        Return fieldInfo
    End Function

    Public Shared Sub setVar(ByVal section As String, ByVal [var] As String, ByVal varValue As Object, ByVal saveInINI As Boolean, Optional ByVal inifile As String = "")
        Try
            Dim fieldInfo As System.Reflection.FieldInfo = GetFieldInfo([var])

            If fieldInfo Is Nothing Then Exit Sub 'Not Found!
            ' The value is converted to the field's type before SetValue. If conversion fails, the
            ' catch below logs it and neither the field nor the INI file changes. Other field
            ' types get the value exactly as passed.
            If fieldInfo.FieldType Is GetType(Boolean) Then
                varValue = CBool(varValue)
            ElseIf fieldInfo.FieldType Is GetType(String) Then
                varValue = Convert.ToString(varValue)
            ElseIf fieldInfo.FieldType Is GetType(Int32) Then
                varValue = Convert.ToInt32(varValue)
            ElseIf fieldInfo.FieldType Is GetType(Double) Then
                varValue = Convert.ToDouble(varValue)
            ElseIf fieldInfo.FieldType Is GetType(DateTime) Then
                varValue = CDate(varValue)
            ElseIf fieldInfo.FieldType Is GetType(TimeSpan) Then
                varValue = TimeSpan.Parse(CStr(varValue))
            End If
            fieldInfo.SetValue(Nothing, varValue)

            ' The in-memory field already holds the plain value. Only the copy written to the INI
            ' file is altered below.
            If saveInINI Then
                Select Case [var]
                    ' Password values are encrypted and hex-encoded before saving. The field keeps
                    ' the plain text.
                    Case "gSMTPPassword", "gGmailPass", "gPOPPassword", "speakerpass" ' passwords are encrypted
                        varValue = EncodeHex(Scheduler.CryptoAPI.EncryptData(varValue, Scheduler.CRYPTO_PW, "", ""), Nothing)
                    ' The longitude sign is inverted in the file, so "-71.5" is saved as "71.5"
                    ' and "71.5" as "-71.5".
                    Case "gLongitude"
                        varValue = varValue.Trim
                        If varValue.StartsWith("-") Then
                            varValue = varValue.Substring(1)
                        Else
                            varValue = "-" & varValue
                        End If
                End Select
                Scheduler.SaveConfigSetting("", section, [var], varValue, True, inifile)
            End If
        Catch ex As Exception
            WriteMon("Error", "In SettingManager setVar (" & [var] & "):" & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' True when any of the four types declares the field.
    ''' </summary>
    Public Shared Function checkIsVar(ByVal [var] As String) As Boolean
        Dim exists As Boolean
        Try
            Dim fieldInfo As System.Reflection.FieldInfo = GetFieldInfo([var])
            If fieldInfo Is Nothing Then Return False
            Return True
        Catch ex As Exception
            exists = False
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Returns 0 when the name is not found or reading fails, so a missing setting looks the same
    ''' as a stored 0.
    ''' </summary>
    Public Shared Function getVar(ByVal [var] As String) As Object

        Try
            Dim fieldInfo As System.Reflection.FieldInfo = GetFieldInfo([var])
            If fieldInfo Is Nothing Then Return 0
            Return fieldInfo.GetValue(Nothing)
        Catch ex As Exception
        End Try
        Return 0
    End Function

End Class

End Namespace
