Imports Scheduler

Namespace SyvoNia
''' <summary>
''' One instance is registered as "Timers", "Counters" and "GlobalVariables" (see
''' PageBuilderInit.InitPages). Each name opens timerscounters.html, rendered by the default page,
''' with the matching tab selected; the page's posts go to TimersCountersPost.
''' </summary>
Public Class GVars_Timers_Counters_PageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim name As String = state.Link
        If name.Contains("?") Then name = name.Substring(0, name.IndexOf("?"))
        name = name.Trim("/"c).ToLower
        Select Case name
            Case "timers", "counters"
                Global_UtilsVALBEDEX.functions.timers_counters_selected_tab = name
            Case "globalvariables"
                Global_UtilsVALBEDEX.functions.timers_counters_selected_tab = "globals"
        End Select

        state.htmlpage = "timerscounters.html"
        Dim pb As Scheduler.PageBuilderAndMenu.clsPageBuilder = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
        If pb Is Nothing Then Return MyBase.GetPage(state, queryString)
        pb.PageUserName = state.UserName
        Me.ContentType = pb.ContentType
        Return pb.GetPage(state, queryString)
    End Function

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        state.htmlpage = "timerscounters.html"
        Dim pb As Scheduler.PageBuilderAndMenu.clsPageBuilder = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
        If pb Is Nothing Then Return MyBase.postBackProc(state, Data)
        Return pb.postBackProc(state, Data)
    End Function

End Class
End Namespace
