' Constructs the web UI page builder objects and keeps some of them in shared fields. One builder
' instance is registered by name for the timers, counters and global variables pages, and several
' others are flagged internal. The file also defines two small alignment enums.
Imports System.Web

Imports Scheduler

Namespace SyvoNia
Public Module PageBuilderAndMenu
    Public Class PageBuilderInit

        ''' <summary>
        ''' Set only by InitPages, so DeviceUtilityPage returns Nothing until InitPages has run.
        ''' </summary>
        Private Shared DeviceUtilityPageReal As DeviceUtilityPageBuilder
        Public Shared ReadOnly Property DeviceUtilityPage As DeviceUtilityPageBuilder
            Get
                Return DeviceUtilityPageReal
            End Get
        End Property

        Public Shared Sub InitPages()

            Dim GVarsTimersCounterstimer As New GVars_Timers_Counters_PageBuilder("Globals")

            If GVarsTimersCounterstimer IsNot Nothing Then
                ' All three names map to this one object, so any state it holds is shared by the
                ' Timers, Counters and GlobalVariables pages.
                Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Timers", GVarsTimersCounterstimer)
                Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Counters", GVarsTimersCounterstimer)
                Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("GlobalVariables", GVarsTimersCounterstimer)
            End If

            Dim eventPage As New eventsPageBuilder("events")
            eventPage.internal = True

            WebUIInterfacesPage = New WebUIInterfaces("Interfaces")
            WebUIInterfacesPage.internal = True

            DeviceUtilityPageReal = New DeviceUtilityPageBuilder("deviceutility")
            DeviceUtilityPageReal.internal = True

            WebUIEnergyPage = New WebUIEnergyPageBuilder("Energy")
            WebUIEnergyPage.internal = True

            WebUIJSONPage = New Web_UI_JSON("json")

            WebUIBootstrapDefaultPage = New Web_UI_BootstrapDefault("default")

            ' FilesPage, SetupPage and LogPage live only in locals; this method keeps no reference
            ' to them after it returns.
            Dim FilesPage As New filesPageBuilder("_files")
            FilesPage.internal = True

            Dim SetupPage As New WebUISetup(WebUISetup.PAGE_NAME)
            Dim LogPage As New Web_UI_Log(Web_UI_Log.PAGE_NAME)

        End Sub
    End Class
End Module
Friend Enum AlignH
    Left = 0
    Center = 1
    Right = 2
End Enum
Friend Enum AlignP
    Inside = 0
    Center = 1
    Outside = 2
End Enum
End Namespace
