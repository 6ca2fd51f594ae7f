Namespace SyvoNia
Partial Public Class eventsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' The page's controls post here ('/Events'): a control's form, or its id with its value. Every
    ''' handler reads the fields that name its controls and passes the others by. A group rename, an
    ''' event's deletion or its delete dialog ends the post there. The queued div updates and page
    ''' commands go back to the page.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)

        postBackProc_Selectors(parts, Data)
        If Not postBackProc_Group(state, parts, Data) AndAlso Not postBackProc_Events(parts, Data, state) Then
            postBackProc_EventTriggers(parts, Data)
        End If

        Return MyBase.postBackProc(state, Data)
    End Function

End Class
End Namespace
