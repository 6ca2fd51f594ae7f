Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports Scheduler
Namespace SyvoNia
''' <summary>
''' Wraps one ResourceManager over the "Scheduler.Resources" resources of the executing assembly and
''' fixes the culture once, so every lookup through GS uses that same culture.
''' </summary>
Friend Class HSResCode
    Private mvarRM As ResourceManager = Nothing
    Private mvarCult As CultureInfo

    ''' <summary>
    ''' The culture is required. If the ResourceManager cannot be created, the error is only logged
    ''' and mvarRM stays Nothing, so every later GS call for a non-empty tag falls into the generic
    ''' catch and returns an "Error getting resource" text.
    ''' </summary>
    Public Sub New(Cult As CultureInfo)
        If Cult Is Nothing Then
            Throw New Exception("The Culture information MUST be supplied when initializing this class.")
        End If
        mvarCult = Cult

        Try
            mvarRM = New ResourceManager("Scheduler.Resources", Assembly.GetExecutingAssembly)
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message, , 1, "Initializer of HSResCode")
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for a null or empty tag. If the resource set is missing, it returns the tag name
    ''' itself. ResourceManager.GetString returns Nothing for an unknown key, and that passes
    ''' through unchanged.
    ''' </summary>
    Public Function GS(ByRef TagName As String) As String
        If TagName Is Nothing Then Return ""

        If StringIsNullOrEmpty(TagName) Then Return ""

        Try
            Return mvarRM.GetString(TagName, mvarCult)
        Catch exM As MissingManifestResourceException
            Return TagName
        Catch ex As Exception
            Return "Error getting resource: " & ex.Message
        End Try

    End Function

End Class
End Namespace
