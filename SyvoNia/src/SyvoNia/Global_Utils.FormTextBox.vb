Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>
    ''' A label followed by a text input whose id and name are both the given name.
    ''' </summary>
    Public Function FormTextBox(ByVal label As String, ByVal name As String, ByVal defaultText As String, ByVal size As Integer) As String
        Return label & Scheduler.PageBuilderAndMenu.clsPageBuilder.TextBox(name, name, "text", defaultText, size)
    End Function
End Module
End Namespace
