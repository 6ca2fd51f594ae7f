Imports HomeSeerAPI
Imports HomeSeer
Imports HomeSeer.PluginSdk

Public Class FindDuplicateNames

    Public Sub Main(ByVal Parms As Object)
        Dim DeviceList As List(Of Integer)
        Dim HsDevice As Devices.AbstractHsDevice
        Dim dico As New Dictionary(Of String, Integer())
        Dim Address As String
        Dim ValuesAr(2) As Integer
        Dim p As String
        ' Deleting any earlier report first means each run writes a fresh file that WriteErrorLog
        ' appends to.
        p = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\HsDuplicateNames.txt"
        If IO.File.Exists(p) = True Then
            IO.File.Delete(p)
        End If

        WriteErrorLog("            These are the duplicate Device Names found", p)
        WriteErrorLog("  ", p)
        DeviceList = valbedex.GetAllRefs
        'Load the dictionary with the device name as the Key
        For Each devRef As Integer In DeviceList
            ' As in the other scans, non-device refs are tried as features, then as devices.
            If valbedex.IsRefDevice(devRef) = True Then
                HsDevice = valbedex.GetDeviceByRef(devRef)
            Else
                HsDevice = valbedex.GetFeatureByRef(devRef)
                If IsNothing(HsDevice) Then
                    HsDevice = valbedex.GetDeviceByRef(devRef)
                End If
            End If

            If IsNothing(HsDevice) Then
                Address = "********* Failed to get DevRef " & devRef.ToString
                Console.WriteLine(Address)
                WriteErrorLog(Address, p)
            Else
                ' The key is Location2, Location and Name joined with spaces but not trimmed and
                ' without any owner part, so empty Location2, Location "Den", Name "Lamp" gives "
                ' Den Lamp", and a device and a feature with the same three parts share one key.
                Address = HsDevice.Location2 & " " & HsDevice.Location & " " & HsDevice.Name
                If dico.ContainsKey(Address) Then
                    ' Append a new value to an existing array
                    ValuesAr = dico(Address)
                    ' ReDim Preserve returns a grown copy, e.g. {7} to {7, 0} before the new ref
                    ' fills the last slot, so it is stored again under the key.
                    ReDim Preserve ValuesAr(ValuesAr.Count)
                    ValuesAr(ValuesAr.Count - 1) = devRef
                    dico.Remove(Address)
                    dico.Add(Address, ValuesAr)
                Else
                    ' Add a new key with an array
                    ReDim ValuesAr(0)
                    ValuesAr(0) = devRef
                    dico.Add(Address, ValuesAr)
                End If
            End If
        Next

        'Search dictionary for more than one device Name
        Dim S, T As String
        For Each kvp As KeyValuePair(Of String, Integer()) In dico
            ' Only names held by two or more refs are written; the ref list keeps a trailing
            ' comma.
            If kvp.Value.Count > 1 Then
                S = ""
                For Each a As Integer In kvp.Value
                    S = S & a.ToString & ","
                Next
                T = "***** Duplicate Refs for Device Name""" & kvp.Key & """: " & S
                Console.WriteLine(T)
                WriteErrorLog(T, p)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Appends the text plus a newline, opening and closing the file on each call.
    ''' </summary>
    Friend Sub WriteErrorLog(ByVal s As String, ByVal p As String)
        ' Set a variable to the Desktop path.
        Dim mydocpath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

        ' Write the string to a file.
        IO.File.AppendAllText(p, s + Environment.NewLine)

    End Sub

End Class
