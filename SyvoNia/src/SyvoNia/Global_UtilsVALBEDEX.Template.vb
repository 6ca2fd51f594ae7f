Imports Scheduler
Imports Scriban
Imports Scriban.Runtime

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    ''' <summary>
    ''' The context every page template renders with: the shared members of "functions" as global
    ''' names (snake_case, e.g. device_count_unfiltered()), with state and user_agent set from the
    ''' request first.
    ''' </summary>
    Friend Function GetDefautlTemplate(ByRef state As Scheduler.StateObject) As TemplateContext
        functions.state = state
        If state IsNot Nothing AndAlso state.hdrs IsNot Nothing Then
            For Each hdr As String In state.hdrs
                If hdr.ToLower.StartsWith("user-agent") Then
                    functions.user_agent = hdr.Substring(hdr.IndexOf(":") + 1).Trim
                    Exit For
                End If
            Next
        End If

        Dim obj As New ScriptObject
        obj.Import(GetType(functions))
        Dim context As New TemplateContext()
        context.PushGlobal(obj)
        Return context
    End Function

End Module
End Namespace
