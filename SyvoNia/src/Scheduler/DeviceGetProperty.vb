' Reads one EProperty of a legacy device: the read side of Scheduler.Modules.DeviceExtensions.SetPropertyByType, which hsapplication calls as d.GetPropertyByType(prop).
Imports HomeSeer.PluginSdk.Devices

Namespace Scheduler
Public Module DeviceGetProperty

    ''' <summary>
    ''' Returns the field that SetPropertyByType writes for propType. A property with no field
    ''' on the legacy device throws, as SetPropertyByType does.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPropertyByType(ByVal device As Classes.DeviceClass, ByVal propType As EProperty) As Object
        Select Case propType
            Case EProperty.Address
                Return device.HSAddress
            Case EProperty.AdditionalStatusData
                If device.HSAdditionalDisplayData Is Nothing Then Return New List(Of String)
                Return New List(Of String)(device.HSAdditionalDisplayData)
            Case EProperty.Attention
                Return device.MISC_Check(Nothing, CType(16384, HomeSeerAPI.Enums.dvMISC))
            Case EProperty.Interface
                Return device.HSInterface
            Case EProperty.LastChange
                Return device.HSLast_Change
            Case EProperty.Location
                Return device.HSLocation
            Case EProperty.Location2
                Return device.HSLocation2
            Case EProperty.Name
                Return device.HSName
            Case EProperty.Relationship
                Return device.HSRelationship
            Case EProperty.UserNote
                Return device.HSUserNote
            Case EProperty.UserRoles
                Return device.HSUserAccess
            Case EProperty.VoiceCommand
                Return device.HSVoiceCommand
            Case EProperty.Misc
                Return device.Misc
            Case EProperty.StatusString, EProperty.ControlString
                Return device.HSdevString
            Case EProperty.Value
                Return device.HSdevValue
            Case EProperty.Invalid
                Return device.InvalidValue
            Case EProperty.DisplayIndex
                Return device.DisplayIndex
            Case EProperty.DisplayType
                Return device.DisplayType
            Case EProperty.Version
                Return device.Version
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function

End Module
End Namespace
