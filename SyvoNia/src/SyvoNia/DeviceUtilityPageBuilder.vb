' Holds the state of a device utility page builder; its only code is a constructor that passes the
' page name to the clsPageBuilder base.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder

    Dim VD_temp As clsSelector.clsViewSortStateData = Nothing

    Public Const PAGE_NAME As String = "deviceutility"

    Private checkedDevices As New ArrayList

    Private PostBusy As Boolean

    Private backto As String = "devices.html"

    Private pollDeviceCollection As New Queue
    Private pollBusy As Boolean

    Private UserSort As Hashtable = New Hashtable
    Dim UserSortFileLockObj As Object = New Object

    ''' <summary>
    ''' Shared, so every DeviceUtilityPageBuilder instance reads and writes this one value instead
    ''' of keeping its own.
    ''' </summary>
    Public Shared iUnique As Integer

    Public Sub New(ByVal pagename As String)
        ' The name given to the constructor goes to the base unchanged; PAGE_NAME is not applied
        ' here, so callers must supply the name themselves.
        MyBase.New(pagename)
    End Sub

    Private idindex As Integer
    Private rowindex As Integer

End Class
End Namespace
