' Turns a device's value into status text, status HTML and an image path, and into a key
' describing its set of status states. GetCapiStatus, LegacyGetStatus and GetStatus deal with an
' invalid value and the no-status-display flag first. They then prefer a non-blank string already
' stored on the device, then the device's value-status pairs, and for devices of version 4 or
' later a label or displayed status from the feature that Converters.ToModernFeature builds.
' GetCapiStatus hands older devices to LegacyGetStatus, which also picks a CSS class and can
' search the html folders for an image file. HasDiscreteStates and StatusShapeKey read the same
' state definitions, modern graphics first with the legacy pairs as fallback, and StatusShapeKey
' hashes them through HashKey.
Imports System.Globalization
Imports System.Text
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.VSVGPairs
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.Classes

Namespace Util.Devices
''' <summary>
''' Holds only shared functions and one culture field, so nothing is kept per device between calls.
''' </summary>
Public Module Status

    ''' <summary>
    ''' Invariant culture for the numbers written into StatusShapeKey text, so the key does not
    ''' change with the machine's locale. A decimal comma would otherwise change the text and the
    ''' hash.
    ''' </summary>
    Private ReadOnly InvC As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary> Returns the Status (HTML and Plain Text), and Image for a device </summary>
    ''' <param name="dv"> Device to use (DeviceClass) </param>
    ''' <returns> CAPI Status (class) </returns>
    ''' <remarks> </remarks>
    Public Function GetCapiStatus(ByVal dv As DeviceClass) As CAPIStatus
        ' Devices below version 4 take the legacy path, which also sets a CSS class from the
        ' value's control use and may look for image files on disk.
        If dv.Version < 4 Then
            Return LegacyGetStatus(dv)
        Else
            Dim cs As New CAPIStatus()
            Try
                ' The value is copied before the invalid test, so even an unknown status reports
                ' the raw number.
                cs.Value = dv.HSdevValue
                ' An invalid value ends here with fixed text and the unknown image. ClassName is
                ' set only on this path, so other results keep whatever CAPIStatus starts with.
                If dv.InvalidValue Then
                    cs.ClassName = "tablecellunknown"
                    cs.Status = "Unknown/Invalid"
                    cs.StatusHTML = "Unknown/Invalid"
                    cs.ImageFile() = "/images/HomeSeer/status/unknown.png"
                    Return cs
                End If

                Dim shtml As String
                'Check to see if we are using Misc value no value so blank the status
                If Not dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) Then
                    ' A non-blank string already stored on the device wins, and neither the pairs
                    ' nor the feature are consulted.
                    shtml = dv.HSdevString
                    If String.IsNullOrWhiteSpace(shtml) Then
                        ' The null-conditional makes a missing VSPairs collection skip this block
                        ' instead of throwing.
                        If dv.VSPairs?.CountStatus > 0 Then
                            shtml = If(dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData), "")
                            ' A leading tilde on pair text is dropped, so "~Off" shows as "Off".
                            If shtml.StartsWith("~") Then shtml = shtml.Substring(1)
                        End If
                        Dim modernFeature As HsFeature = Nothing
                        ' If the modern feature cannot be built, a warning naming the device is
                        ' logged and the pair text from above is kept.
                        Try
                            modernFeature = Converters.ToModernFeature(dv)
                        Catch ex As Exception
                            WriteMon(ELogType.Warning, "HomeSeer", "Error displaying device (1) " & DeviceName(dv, False, False, False) &
                                ":" & ex.Message & " Check with the owner of the plugin that created this device.")
                        End Try
                        ' A non-empty DisplayedStatus replaces the pair text, so for version 4
                        ' devices the feature decides whenever the device string is blank.
                        If Not modernFeature Is Nothing AndAlso modernFeature.DisplayedStatus IsNot Nothing AndAlso
                           modernFeature.DisplayedStatus <> "" Then
                            shtml = modernFeature.DisplayedStatus
                        End If
                    End If
                    cs.StatusHTML = shtml
                    ' Each <br> becomes a line break before tags are stripped, so multi-line HTML
                    ' stays multi-line in the plain text.
                    cs.Status = StripHTML(shtml.Replace("<br>", vbNewLine), True)
                Else
                    ' With status display off both texts are empty, which sends the image step
                    ' below to the value graphic.
                    cs.Status = ""
                    cs.StatusHTML = ""
                End If

                ' Lowercased copy used to find an embedded image tag; a path cut from it comes
                ' back lowercase. Any other status, including an empty one, takes its image from
                ' the device's value-graphic pairs for the current value.
                Dim ltemp As String = cs.StatusHTML.Trim.ToLower

                'ltemp should now contain the status
                If ltemp.StartsWith("<img") Then
                    'this is the old HTML style, try old way of extracting it
                    Dim p1 As Integer = InStr(ltemp.ToLower, "src=")
                    ' InStr is 1-based and returns 0 when not found. Adding 5 skips "src=" and the
                    ' opening quote: for <img src='a.png'>, "src=" is at 6, so p1 becomes 11 (the
                    ' a). The closing quote is at 16, and Mid(ltemp, 11, 5) gives "a.png".
                    If p1 >= 1 Then
                        p1 += 5
                        Dim p2 As Integer = InStr(p1, ltemp, "'")
                        ' The closing delimiter is looked for as a single quote, then a double
                        ' quote, then a backtick; if none is found the image is left empty.
                        If p2 = 0 Then
                            p2 = InStr(p1, ltemp, Chr(34))
                            If p2 = 0 Then
                                p2 = InStr(p1, ltemp, "`")
                            End If
                        End If
                        If p2 = 0 Then
                            cs.ImageFile() = ""
                        Else
                            cs.ImageFile() = Mid(ltemp, p1, p2 - p1)
                        End If
                    Else
                        cs.ImageFile() = ""
                    End If
                Else
                    ' This is preffered method
                    cs.ImageFile() = dv.VGPairs.GetGraphic(dv.HSdevValue)
                End If
            Catch ex As Exception
                ' Any exception is logged with the device name, and the partly filled status is
                ' still returned instead of being thrown.
                WriteMon(ELogType.Warning, "HomeSeer", "Error displaying device (2) " & DeviceName(dv, False, False, False) & ":" &
                    ex.Message)
            End Try
            Return cs
        End If
    End Function

    ''' <summary>
    ''' Returns the label of the status graphic matching the feature's own value, passing along its
    ''' additional status data. Returns Nothing when there is no graphic for that value, the lookup
    ''' fails or it throws, so callers must handle Nothing.
    ''' </summary>
    Friend Function GetStatusForFeature(ByVal feature As HsFeature) As String
        ' The Modern status returned by the "ToSDFeature"
        ' always uses the value of the device and its VGPairs.
        ' So if  graphic exists, we use it. 
        If feature.HasGraphicForValue(feature.Value) AndAlso (feature.StatusGraphics.Values.Count > 0) Then
            Dim hsGraphic As StatusGraphic = feature.StatusGraphics(feature.Value)
            If hsGraphic IsNot Nothing Then
                Dim displayString As String = Nothing
                Try
                    If hsGraphic.TryGetLabelForValue(displayString, feature.Value, feature.AdditionalStatusData?.ToArray) Then
                        Return displayString
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Determines whether the device has a small set of defined status states suitable for inline graphic widgets.
    ''' <para/>
    ''' Devices with anything that resembles a range of continuous status values will return <c>false</c>.
    ''' </summary>
    ''' <param name="dv">The device to check.</param>
    ''' <param name="maxStates">Maximum number of distinct status states allowed before treating as continuous.</param>
    Public Function HasDiscreteStates(ByVal dv As DeviceClass, Optional ByVal maxStates As Integer = 12) As Boolean
        ' A null device is never discrete.
        If dv Is Nothing Then
            Return False
        End If

        Try
            ' Devices that hide their status never count as discrete.
            If dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) Then
                Return False
            End If

            ' Version 4 devices are judged by their modern status graphics. If conversion throws
            ' or yields no graphics, the legacy pairs below decide instead.
            If dv.Version >= 4 Then
                Try
                    Dim feature As HsFeature = Converters.ToModernFeature(dv)
                    If feature IsNot Nothing AndAlso feature.StatusGraphics IsNot Nothing Then
                        Dim statusGraphicList = feature.StatusGraphics.Values
                        If statusGraphicList IsNot Nothing AndAlso statusGraphicList.Count > 0 Then
                            Dim stateCount As Integer = 0
                            For Each sg In statusGraphicList
                                If sg Is Nothing Then
                                    Continue For
                                End If
                                ' One range entry means continuous values, so the device is
                                ' rejected at once even if all other entries are single values.
                                If sg.IsRange Then
                                    Return False
                                End If
                                stateCount += 1
                            Next
                            ' Null entries are skipped and not counted. With the default maxStates
                            ' of 12, an Off/On pair gives 2 and True, a lone state gives False,
                            ' and thirteen states give False.
                            Return stateCount > 1 AndAlso stateCount <= maxStates
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Same rule applied to the legacy pairs, counting only the status pairs.
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                Dim stateCount As Integer = 0
                For Each p As VSPair In dv.VSPairs.GetStatusPairs
                    If p Is Nothing Then
                        Continue For
                    End If
                    If p.PairType = VSVGPairType.Range Then
                        Return False
                    End If
                    stateCount += 1
                Next
                Return stateCount > 1 AndAlso stateCount <= maxStates
            End If

        Catch ex As Exception

        End Try

        ' Reached when there are no definitions or when anything throws, so errors read as not
        ' discrete.
        Return False
    End Function

    ''' <summary>
    ''' Returns a compact hash-based key that changes whenever the status or status range
    ''' definitions for <paramref name="dv"/> change. The key is deterministic for the same
    ''' status configuration and safe to store/compare on client and server.
    ''' </summary>
    Public Function StatusShapeKey(ByVal dv As DeviceClass) As String
        ' A null device gives an empty key, as does a device for which neither path produces a
        ' key.
        If dv Is Nothing Then
            Return ""
        End If

        Try
            Dim sb As New StringBuilder()

            ' Modern graphics are used when available; an exception here falls through to the
            ' legacy pairs.
            If dv.Version >= 4 Then
                Try
                    Dim modernDevice As HsFeature = Converters.ToModernFeature(dv)
                    If modernDevice IsNot Nothing AndAlso modernDevice.StatusGraphics IsNot Nothing Then
                        Dim statusGraphicList = modernDevice.StatusGraphics.Values
                        If statusGraphicList IsNot Nothing AndAlso statusGraphicList.Count > 0 Then
                            For Each sg In statusGraphicList
                                If sg Is Nothing Then
                                    Continue For
                                End If
                                ' Each entry becomes a field list ended by a semicolon. A range is
                                ' written as R|min|max|offset|divisor|decimals|prefix|suffix, so a
                                ' 1 to 99 range with offset 0, divisor 1, no decimals and suffix %
                                ' gives "R|1|99|0|1|0||%;". The "R" format writes each double so
                                ' it reads back to the same value.
                                If sg.IsRange AndAlso sg.TargetRange IsNot Nothing Then
                                    Dim r = sg.TargetRange
                                    sb.Append("R|").Append(r.Min.ToString("R", InvC)).Append("|").Append(
                                        r.Max.ToString("R", InvC)).Append("|").Append(r.Offset.ToString("R", InvC)).Append(
                                        "|").Append(r.Divisor.ToString("R", InvC)).Append("|").Append(
                                        r.DecimalPlaces.ToString(InvC)).Append("|").Append(If(r.Prefix, "")).Append(
                                        "|").Append(If(r.Suffix, "")).Append(";")
                                Else
                                    ' A single value is written as S|value|label, so value 0
                                    ' labelled Off gives "S|0|Off;". Entries are appended in
                                    ' collection order, so reordering definitions changes the key.
                                    sb.Append("S|").Append(sg.Value.ToString("R", InvC)).Append("|").Append(
                                        If(sg.Label, "")).Append(";")
                                End If
                            Next

                            ' Returned whenever the modern collection is non-empty, without the
                            ' length check the legacy path applies.
                            Return HashKey(sb.ToString())
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Legacy pairs use the same layout, so modern and legacy definitions with equal
            ' numbers and texts hash to the same key.
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                For Each p As VSPair In dv.VSPairs.GetStatusPairs
                    If p Is Nothing Then
                        Continue For
                    End If
                    If p.PairType = VSVGPairType.Range Then
                        sb.Append("R|").Append(p.RangeStart.ToString("R", InvC)).Append("|").Append(
                            p.RangeEnd.ToString("R", InvC)).Append("|").Append(p.ValueOffset.ToString("R", InvC)).Append(
                            "|").Append(p.RangeStatusDivisor.ToString("R", InvC)).Append("|").Append(
                            p.RangeStatusDecimals.ToString(InvC)).Append("|").Append(If(p.RangeStatusPrefix, "")).Append(
                            "|").Append(If(p.RangeStatusSuffix, "")).Append(";")
                    Else
                        sb.Append("S|").Append(p.Value.ToString("R", InvC)).Append("|").Append(If(p.Status, "")).Append(
                            ";")
                    End If
                Next

                ' Only non-empty text is hashed here; otherwise the empty key is returned.
                If sb.Length > 0 Then
                    Return HashKey(sb.ToString())
                End If
            End If

        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' FNV-1a 32-bit hash over the characters of <paramref name="text"/>.
    ''' Deterministic, non-cryptographic, and adequate for change-detection keys.
    ''' </summary>
    Private Function HashKey(ByVal text As String) As String
        ' Starts from a fixed seed. For each UTF-16 code unit, the hash is XORed with the unit,
        ' multiplied by a fixed constant and masked to its low 32 bits. The product stays below
        ' 2^57, so the ULong arithmetic cannot overflow.
        Dim hash As ULong = &H811C9DC5UL
        For i As Integer = 0 To text.Length - 1
            hash = hash Xor CULng(AscW(text(i)) And &HFFFF)
            hash = (hash * &H1000193UL) And &HFFFFFFFFUL
        Next
        ' Lowercase hex padded to eight digits, so every key is eight characters; a hash of 255
        ' becomes "000000ff".
        Return hash.ToString("x8", InvC)
    End Function


    ''' <summary> Return a status for a given value. Used for Schedule subsystem </summary>
    ''' <param name="dv">Device DeviceClass</param>
    ''' <param name="value">Value to look for</param>
    ''' <returns>string with Status</returns>
    ''' <remarks>Modified from GetStatus</remarks>
    Public Function GetStatusForValue(ByVal dv As DeviceClass, ByVal value As Double) As String
        ' A null device gives empty text rather than a number.
        If dv Is Nothing Then
            Return ""
        End If
        Try
            ' With status display off, the number itself is returned as text, not an empty string.
            If dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) Then
                ' No Status
                Return (value.ToString)
            End If
            If dv.Version >= 4 Then
                Dim dev As HsFeature = Nothing
                Try
                    dev = Converters.ToModernFeature(dv)
                    ' Only a graphic defined for this exact value is used. Any exception in this
                    ' block falls through to the pairs.
                    If dev IsNot Nothing AndAlso dev.StatusGraphics IsNot Nothing AndAlso
                       dev.StatusGraphics.ContainsValue(value) Then
                        ' Additional data is optional; if reading it throws, the label is built
                        ' without it.
                        Dim addData As String() = Nothing
                        Try
                            If dev.AdditionalStatusData IsNot Nothing Then
                                addData = dev.AdditionalStatusData.ToArray
                            End If
                        Catch ex As Exception
                        End Try
                        Dim hsGraphic As StatusGraphic = dev.StatusGraphics(value)
                        If hsGraphic IsNot Nothing Then
                            Dim label As String = hsGraphic.GetLabelForValue(value, addData)
                            ' A label that is empty or only spaces is ignored, so the pairs or the
                            ' number can supply text instead.
                            If Not String.IsNullOrEmpty(label) AndAlso Not String.IsNullOrEmpty(label.Trim) Then
                                Return StripHTML(label.Replace("<br>", vbCrLf), True)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                ' The pairs resolve the given value, not the device's current one, using the
                ' device's scale text and additional display data.
                Dim sstatus As String = dv.VSPairs.GetString(value, dv.HSScaleText, dv.HSAdditionalDisplayData)
                If sstatus Is Nothing Then sstatus = ""
                If sstatus.StartsWith("~") Then sstatus = sstatus.Substring(1)
                sstatus = StripHTML(sstatus.Replace("<br>", vbCrLf), True)
                ' Blank pair text falls through to the number.
                If Not String.IsNullOrEmpty(sstatus.Trim) Then Return sstatus
            End If
        Catch ex As Exception
        End Try
        ' Final fallback, also reached after any exception: a value of 50 with no definitions
        ' returns "50".
        Return value.ToString
    End Function

    ''' <summary> Returns the Status ( Image HTML and Plain Text) for a device </summary>
    ''' <param name="dv">Pointer to device (DeviceClass Object)</param>
    ''' <returns>Enhanced CAPIStatus (CLASS)</returns>
    ''' <remarks></remarks>
    Friend Function LegacyGetStatus(ByVal dv As DeviceClass) As CAPIStatus

        Dim VSPair As ePairControlUse = ePairControlUse.Not_Specified
        Dim reqStatusString As String

        Dim returnStatus As New CAPIStatus
        ' Default class, kept when the value's control use is not On, Off or Dim and the device
        ' string is blank. A null device returns only this.
        returnStatus.ClassName = "tablecelldefault"

        If dv Is Nothing Then
            Return returnStatus
        End If

        reqStatusString = dv.HSdevString
        If reqStatusString Is Nothing Then reqStatusString = ""
        returnStatus.Value() = dv.HSdevValue
        Try
            ' Invalid values give "Unknown" here, not "Unknown/Invalid" as in GetCapiStatus, and
            ' return before any image search.
            If dv.InvalidValue Then
                returnStatus.ClassName = "tablecellunknown"
                returnStatus.Status() = "Unknown"
                returnStatus.StatusHTML() = "Unknown"
                returnStatus.ImageFile() = "/images/HomeSeer/status/unknown.png"
                Return returnStatus
            End If

            ' On and alternate On map to tablecellon, Off to tablecelloff and Dim to tablecelldim;
            ' any other use keeps the default class.
            VSPair = dv.VSPairs.GetControlUse(dv.HSdevValue)
            Select Case VSPair
                Case ePairControlUse._On, ePairControlUse._On_Alternate
                    returnStatus.ClassName = "tablecellon"
                Case ePairControlUse._Off
                    returnStatus.ClassName = "tablecelloff"
                Case ePairControlUse._Dim
                    returnStatus.ClassName = "tablecelldim"
            End Select

            Dim ltemp As String
            ltemp = reqStatusString
            If ltemp Is Nothing Then ltemp = ""

            'Check to see if we are using Misc value no value so blank the status
            If Not dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) Then
                ' A non-blank device string replaces the class chosen above with tablecellcustom.
                If Not String.IsNullOrEmpty(ltemp.Trim) Then
                    'Should only be possible if a plugin has already set it 
                    returnStatus.ClassName = "tablecellcustom"
                    returnStatus.StatusHTML() = ltemp
                    returnStatus.Status() = StripHTML(ltemp.Replace("<br>", vbNewLine), True)
                Else
                    ' Pair text is used when status pairs exist, with a leading tilde dropped.
                    If dv.VSPairs.CountStatus > 0 Then
                        ltemp = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        If ltemp Is Nothing Then ltemp = ""
                        If ltemp.StartsWith("~") Then
                            ltemp = ltemp.Substring(1)
                        End If
                        returnStatus.StatusHTML() = ltemp
                        returnStatus.Status() = StripHTML(ltemp.Replace("<br>", vbNewLine), True)
                    Else
                        'Status is not set up in a HTML so determine based on the value 
                        Select Case dv.HSdevValue
                            ' Without pairs the value decides: 99, 100 and 255 read On, 0 reads
                            ' Off, and anything not matched reads Unknown.
                            Case 99, 100, 255
                                ltemp = "On"
                            ' The range test works on the double, so 50.5 gives Dim while 0.5 and
                            ' 98.5 fall to Unknown.
                            Case 1 To 98
                                Dim nv As Double = dv.HSdevValue
                                If nv > 100 Then
                                    nv = 100
                                End If
                                ' The percent sign is written as an HTML character reference, so
                                ' value 50 gives "Dim 50&#37;".
                                ltemp = "Dim " & nv.ToString & "&#37;"
                            Case 0
                                ltemp = "Off"
                            Case Else
                                ltemp = "Unknown"
                        End Select
                        returnStatus.StatusHTML() = ltemp
                        returnStatus.Status() = StripHTML(ltemp.Replace("<br>", vbNewLine), True)
                    End If
                End If
            End If

            ' Both texts are forced non-null so the trims below cannot fail on them.
            If returnStatus.StatusHTML Is Nothing Then returnStatus.StatusHTML = ""
            If returnStatus.Status Is Nothing Then returnStatus.Status = ""

            Dim sFile As String
            ltemp = returnStatus.StatusHTML
            If ltemp Is Nothing Then ltemp = ""
            ' A non-blank status becomes a candidate file name, lowercased with spaces removed and
            ' .gif added, so "On" becomes "on.gif". A blank status skips this and takes the value
            ' graphic directly.
            If Not String.IsNullOrEmpty(ltemp.Trim) Then ' checks to see if image is not in there
                sFile = Replace(ltemp.Trim, " ", "").ToLower & ".gif"
                ' Without an embedded <img tag, the value graphic comes first.
                If InStr(1, sFile, "<img") = 0 Then
                    'Legacy code
                    returnStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                    If returnStatus.ImageFile Is Nothing Then returnStatus.ImageFile = ""
                    ' The file search runs only when the value graphic is blank. The name is tried
                    ' only if it has none of : \ * ? < > | and is at most 250 characters, so
                    ' status text holding tags never reaches the file system.
                    If String.IsNullOrEmpty(returnStatus.ImageFile.Trim) Then
                        'To be safe the file name must only be, at most, 250 keyboard chars.
                        ' In order for the Replace function above 
                        '               to work correctly.
                        If Not ((sFile.Contains(":")) Or (sFile.Contains("\")) Or (sFile.Contains("*")) Or
                                (sFile.Contains("?")) Or (sFile.Contains("<")) Or (sFile.Contains(">")) Or
                                (sFile.Contains("|")) Or (sFile.Length > 250)) Then
                            ' Four folders under gExePath are tried in this order: html,
                            ' html/images, html/images/HomeSeer/status and
                            ' html/images/HomeSeer/ui. The first hit wins and is returned as a web
                            ' path, or as the bare name for the html root.
                            If System.IO.File.Exists(FixPath(gExePath & "\html\" & sFile)) Then
                                returnStatus.ImageFile = sFile
                            ElseIf System.IO.File.Exists(FixPath(gExePath & "/html/images/" & sFile)) Then
                                returnStatus.ImageFile = "/images/" & sFile
                            ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & sFile)) _
                                Then
                                returnStatus.ImageFile = "/images/HomeSeer/status/" & sFile
                            ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & sFile)) Then
                                returnStatus.ImageFile = "/images/HomeSeer/ui/" & sFile
                            Else
                                ' If no .gif is found, the same four folders are tried for .png
                                ' and then .jpg; if nothing exists the image stays empty.
                                sFile = sFile.Replace(".gif", ".png")
                                If System.IO.File.Exists(FixPath(gExePath & "\html\" & sFile)) Then
                                    returnStatus.ImageFile = sFile
                                ElseIf System.IO.File.Exists(FixPath(gExePath & "/html/images/" & sFile)) Then
                                    returnStatus.ImageFile = "/images/" & sFile
                                ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & sFile)) _
                                    Then
                                    returnStatus.ImageFile = "/images/HomeSeer/status/" & sFile
                                ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & sFile)) _
                                    Then
                                    returnStatus.ImageFile = "/images/HomeSeer/ui/" & sFile
                                Else
                                    sFile = sFile.Replace(".png", ".jpg")
                                    If System.IO.File.Exists(FixPath(gExePath & "\html\" & sFile)) Then
                                        returnStatus.ImageFile = sFile
                                    ElseIf System.IO.File.Exists(FixPath(gExePath & "/html/images/" & sFile)) Then
                                        returnStatus.ImageFile = "/images/" & sFile
                                    ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" &
                                                                         sFile)) Then
                                        returnStatus.ImageFile = "/images/HomeSeer/status/" & sFile
                                    ElseIf System.IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" &
                                                                         sFile)) Then
                                        returnStatus.ImageFile = "/images/HomeSeer/ui/" & sFile
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    'this is the old HTML style, try old way of extracting it
                    Dim p1 As Integer = InStr(ltemp.ToLower, "src=")
                    ' Status HTML holding an <img tag has its src value cut out as in
                    ' GetCapiStatus, but from the original text, so case is kept.
                    If p1 >= 1 Then
                        p1 += 5
                        Dim p2 As Integer = InStr(p1, ltemp, "'")
                        If p2 = 0 Then
                            p2 = InStr(p1, ltemp, Chr(34))
                            If p2 = 0 Then
                                p2 = InStr(p1, ltemp, "`")
                            End If
                        End If
                        If p2 = 0 Then
                            returnStatus.ImageFile = ""
                        Else
                            returnStatus.ImageFile = Mid(ltemp, p1, p2 - p1)
                        End If
                    Else
                        returnStatus.ImageFile = ""
                    End If
                End If
            Else
                'This is preffered method
                returnStatus.ImageFile() = dv.VGPairs.GetGraphic(dv.HSdevValue)
                ' Check it is not just nothing
                If returnStatus.ImageFile Is Nothing Then returnStatus.ImageFile = ""
                If String.IsNullOrEmpty(returnStatus.ImageFile.Trim) Then
                End If
            End If

            ' Also writes an empty string back onto the device when its interface is null.
            If dv.HSInterface Is Nothing Then dv.HSInterface = ""

            ' The no-graphics flag clears whatever image was found above.
            If dv.dvMISC_Check(dvMISC.NO_GRAPHICS_DISPLAY) Then returnStatus.ImageFile = ""

        Catch ex As Exception
            ' Errors are logged with the device name, and the object is still returned with
            ' whatever was set before the failure.
            WriteMon("Error", "Exception in GetStatus for " & DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        ' A bare .gif with no name before it is treated as no image.
        If returnStatus.ImageFile.Trim.ToLower = ".gif" Then returnStatus.ImageFile = ""
        Return returnStatus
    End Function

    ''' <summary>
    ''' Invalid values always give the unknown image; otherwise the graphic for the current value,
    ''' without the file search LegacyGetStatus performs.
    ''' </summary>
    Friend Function GetStatusImagePath(ByVal dv As DeviceClass) As String
        If (dv.InvalidValue) Then
            Return "/images/HomeSeer/status/unknown.png"
        Else
            Return dv.VGPairs.GetGraphic(dv.HSdevValue)
        End If
    End Function

    ''' <summary>
    ''' Returns only status HTML, in the same order as GetCapiStatus, but for version 4 devices the
    ''' label of the status graphic for the feature's value replaces the pair text. It has no
    ''' exception handling, so a failure in ToModernFeature reaches the caller.
    ''' </summary>
    Friend Function GetStatus(ByVal dv As DeviceClass) As String
        If (dv.InvalidValue) Then
            Return "Unknown/Invalid"
        End If

        If dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) Then
            Return ""
        End If

        Dim shtml As String = dv.HSdevString

        If Not String.IsNullOrWhiteSpace(shtml) Then
            Return shtml
        End If

        If dv.VSPairs?.CountStatus > 0 Then
            shtml = If(dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData), "")
            If shtml.StartsWith("~") Then shtml = shtml.Substring(1)
        End If

        ' Older devices stop at the pair text.
        If dv.Version < 4 Then Return shtml

        Dim modernDevice As HsFeature = Converters.ToModernFeature(dv)

        ' The label replaces the pair text only if the feature has a graphic for its value and
        ' Graphics.GetStatusGraphicCollection returns a non-empty collection.
        If Not modernDevice.HasGraphicForValue(modernDevice.Value) Then
            Return shtml
        End If

        If Not Graphics.GetStatusGraphicCollection(dv).Count > 0 Then
            Return shtml
        End If

        Dim hsGraphic As StatusGraphic = modernDevice.StatusGraphics(modernDevice.Value)

        If hsGraphic IsNot Nothing Then

            Dim displayString As String = Nothing

            ' The pair text stays if TryGetLabelForValue does not succeed.
            If hsGraphic.TryGetLabelForValue(displayString, modernDevice.Value, modernDevice.AdditionalStatusData?.ToArray) Then
                shtml = displayString
            End If
        End If

        Return shtml

    End Function

End Module
End Namespace
