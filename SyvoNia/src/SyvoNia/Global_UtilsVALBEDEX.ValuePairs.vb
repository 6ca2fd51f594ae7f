' Renders HTML snippets and text through Scriban, and orders a device's value/status pairs, status
' controls and status graphics for display and editing. Each render builds a fresh ScriptObject
' with the functions class imported and pushes it as the template's global scope, so a template
' can call these same helpers, including includefile. The sorting helpers turn a device reference
' into an ordered list. The get_ helpers then pick one entry out of that list by index. The shared
' edit and expand properties keep integers that every caller of the class sees.
Imports System.IO
Imports System.Xml.Serialization
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scriban
Imports Scriban.Runtime

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions

        ''' <summary>
        ''' Reads sfile from the html folder under gExePath and returns it rendered; any failure,
        ''' including a missing file, is written to the console and returns an empty string.
        ''' </summary>
        Public Shared Function includefile(ByVal sfile As String) As String
            Try

                ' Only header.html and navbar.html can be suppressed; every other file is always
                ' read and rendered.
                If sfile = "header.html" Or (sfile = "navbar.html") Then

                    Try
                        ' If the mobile check throws, the exception is swallowed and the file is
                        ' still included.
                        If on_hsmobile() = True Then Return ""
                    Catch ex As Exception
                    End Try

                    ' The navbar alone is also suppressed when the registration status for
                    ' "valbedex" equals registration mode value 1.
                    If sfile = "navbar.html" And clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") = CType(1, Enums.REGISTRATION_MODES) Then
                        Return ""
                    End If

                End If

                Dim chtml As String = System.IO.File.ReadAllText(FixPath(gExePath & "\html\" & sfile))

                Dim obj As New ScriptObject
                Dim context = New TemplateContext()
                ' A new ScriptObject is built on each call, so nested includes started from inside
                ' a template get their own global scope.
                obj.Import(GetType(functions))   'Imports the static properties of the "functions" class as global template functions
                context.PushGlobal(obj)
                Dim tmpl = Template.Parse(chtml)  'shtml has Scriban syntax


                ' Only the first parse message is logged, and execution still goes on to the
                ' render step.
                If tmpl.HasErrors Then
                    WriteMon("Error", "Template include parse error " & tmpl.Messages(0).Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End If

                If context IsNot Nothing Then chtml = tmpl.Render(context)
                Return chtml

            Catch ex As Exception
                Console.WriteLine("Error including file " & sfile & ex.Message)
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Works like includefile, but renders the given text instead of a file and needs no path.
        ''' On an exception it returns the error message itself, so the caller gets "Error parsing
        ''' text: ..." rather than an empty string.
        ''' </summary>
        Public Shared Function parse_text(ByVal stext As String) As String
            Try
                Dim obj As New ScriptObject
                Dim context = New TemplateContext()
                obj.Import(GetType(functions))   'Imports the static properties of the "functions" class as global template functions
                context.PushGlobal(obj)
                Dim tmpl = Template.Parse(stext)  'shtml has Scriban syntax

                If tmpl.HasErrors Then
                    WriteMon("Error", "Template include parse error " & tmpl.Messages(0).Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End If
                If context IsNot Nothing Then stext = tmpl.Render(context)
                Return stext

            Catch ex As Exception
                Dim msg As String = "Error parsing text: " & ex.Message
                Console.WriteLine(msg)
                Return msg
            End Try

        End Function

        ''' <summary>
        ''' Renders a file like includefile, but first expands raw includes through
        ''' gWebServer.IncludeRawFiles and exposes the arguments as numbered globals. There is no
        ''' mobile or registration check here.
        ''' </summary>
        Public Shared Function includefileparms(ByVal sfile As String, args As ScriptArray) As String
            Try
                Dim chtml As String = System.IO.File.ReadAllText(FixPath(gExePath & "\html\" & sfile))
                chtml = gWebServer.IncludeRawFiles(chtml)
                Dim obj As New ScriptObject
                Dim context = New TemplateContext()
                obj.Import(GetType(functions))   'Imports the static properties of the "functions" class as global template functions
                ' Arguments are numbered from 1 in array order. For example, args ("Kitchen",
                ' "12") become var1 = "Kitchen" and var2 = "12". A null or empty array adds no
                ' variables.
                If args IsNot Nothing AndAlso args.Count > 0 Then
                    Dim i = 1
                    For Each arg As String In args
                        obj.Add("var" & i.ToString, arg)
                        i += 1
                    Next
                End If

                context.PushGlobal(obj)
                Dim tmpl = Template.Parse(chtml)  'shtml has Scriban syntax

                If tmpl.HasErrors Then
                    WriteMon("Error", "Template include parse error in includefileparms " & tmpl.Messages(0).Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End If

                If context IsNot Nothing Then chtml = tmpl.Render(context)
                Return chtml

            Catch ex As Exception
                ' On failure the message is both logged through WriteMon and returned, so the
                ' error text appears in place of the card.
                Dim sMsg As String = "Error building custom card: " & sfile & ":" & ex.Message
                WriteMon(eLogType.ExceptionError, sMsg, "", 0, "HomeSeer", 0, True, 0, 0)
                Console.WriteLine("Error including file in includefileparms " & sfile & ex.Message)
                Return sMsg
            End Try
        End Function

        ''' <summary>
        ''' Includes the file only when on_hsmobile reports True, and otherwise returns an empty
        ''' string; includefile_not_hsmobile is its mirror.
        ''' </summary>
        Public Shared Function includefile_if_hsmobile(ByVal sfile As String) As String
            Try
                If on_hsmobile() = True Then
                    Return includefile(sfile)
                End If
                Return ""

            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Renders the file only when on_hsmobile returns False; any other case gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function includefile_not_hsmobile(ByVal sfile As String) As String
            Try
                If on_hsmobile() = False Then
                    Return includefile(sfile)
                End If
                Return ""

            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Fixed web path of the logo image, returned to templates as-is.
        ''' </summary>
        Public Shared Function page_logo() As String
            Return "/images/HomeSeer/ui/logo.png"
        End Function
        ''' <summary>
        ''' Returns the current date time as a string
        ''' </summary>
        Public Shared Function date_time() As String
            ' Uses the current culture's default date and time format.
            Return Date.Now.ToString
        End Function

        ''' <summary>
        ''' ref arrives as text from a template and is converted to Int32. index counts positions in
        ''' the sorted list from sort_vspairs, not in the device's own pair order. A non-numeric
        ''' ref, an unknown device or an index out of range all end in the catch and return an empty
        ''' string.
        ''' </summary>
        Public Shared Function get_pair_string(ByVal ref As String, ByVal index As Integer) As String
            Try
                Dim ref_i As Integer = Convert.ToInt32(ref)
                Dim hs As DeviceClass = GetDeviceByRef(ref_i)

                If hs Is Nothing = False Then

                    Dim vp As List(Of VSVGPairs.VSPair) = sort_vspairs(ref_i)

                    Dim curr_val As VSVGPairs.VSPair = vp(index)
                    ' The pair string is formatted with the device's own scale text and additional
                    ' display data.
                    Return curr_val.GetPairString(curr_val.Value, hs.HSScaleText, hs.HSAdditionalDisplayData)
                End If

            Catch ex As Exception
            End Try

            Return ""

        End Function

        ''' <summary>
        ''' Builds one sortable text key per pair, sorts the keys with NumericComparerLocal, then
        ''' reads the pairs back in key order. A device that is missing or has no pairs gives an
        ''' empty list.
        ''' </summary>
        Public Shared Function sort_vspairs(ByVal ref As Integer) As List(Of VSVGPairs.VSPair)
            Try
                Dim ovs() As VSVGPairs.VSPair = GetDeviceByRef(ref)?.VSPairs.GetAllPairs
                If ovs Is Nothing OrElse ovs.Count = 0 Then Return New List(Of VSVGPairs.VSPair)
                Dim vp As List(Of VSVGPairs.VSPair) = New List(Of VSVGPairs.VSPair)
                Dim dict As New Dictionary(Of String, clsSort)
                Dim index As Integer
                Dim item As VSVGPairs.VSPair
                For Each item In ovs
                    Dim s As New clsSort
                    Dim suffix As String = ""
                    s.index = index
                    s.vsp = item
                    ' Duplicates are told apart by doubling the suffix on each collision. Three
                    ' single pairs with value 5 get the keys "5_B", "5_BB" and "5_BBBB", in the
                    ' order the device lists them.
                    suffix = "B"
                    If item.PairType = VSVGPairs.VSVGPairType.Range Then
                        ' Range pairs are keyed by RangeStart with an extra "R". A range starting
                        ' at 0 becomes "0_BR", so it never collides with a single value 0, which
                        ' is "0_B".
                        While dict.ContainsKey(item.RangeStart.ToString & "_" & suffix & "R")
                            suffix = suffix & suffix
                        End While
                        Try
                            dict.Add(item.RangeStart.ToString & "_" & suffix & "R", s)
                        Catch ex As Exception
                            Console.WriteLine("Error in sort_vspairs adding pair  Pair value " & item.Value.ToString & " :" & ex.Message)
                        End Try
                    Else
                        While dict.ContainsKey(item.Value.ToString & "_" & suffix)
                            suffix = suffix & suffix
                        End While
                        Try
                            dict.Add(item.Value.ToString & "_" & suffix, s)
                        Catch ex As Exception
                            Console.WriteLine("Error in sort_vspairs adding pair  Pair value " & item.Value.ToString & " :" & ex.Message)
                        End Try
                    End If
                    index += 1
                Next

                Dim scripts As List(Of String) = dict.Keys.ToList()

                Dim ss As NumericComparerLocal = New NumericComparerLocal()

                scripts.Sort(ss)

                ' Each key maps back to its clsSort, so the returned list holds the original
                ' VSPair objects in sorted order.
                For Each script As String In scripts
                    Dim s As clsSort = dict(script)
                    index = s.index
                    vp.Add(s.vsp)
                Next

                Return vp
            Catch ex As Exception
                Console.WriteLine("Error in sort_vspairs " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Same key-and-sort scheme as sort_vspairs, applied to the status controls of a newer
        ''' device. Any error returns an empty list.
        ''' </summary>
        Private Shared Function sort_vspairs_controls(ByVal ref As Integer) As List(Of StatusControl)
            Try
                Dim dv As DeviceClass = GetDeviceByRef(ref)
                Dim ovs As List(Of StatusControl) = If(dv Is Nothing, Nothing, Util.Devices.Controls.GetStatusControlCollection(dv))
                If ovs Is Nothing OrElse ovs.Count = 0 Then Return New List(Of StatusControl)
                Dim vp As List(Of StatusControl) = New List(Of StatusControl)
                Dim dict As New Dictionary(Of String, clsSort)
                Dim index As Integer
                Dim item As StatusControl
                For Each item In ovs
                    Dim s As New clsSort
                    Dim suffix As String = ""
                    s.index = index
                    s.sc = item
                    suffix = "B"
                    ' Ranges are keyed by TargetRange.Min with no "R" marker. A range with minimum
                    ' 0 and a single value 0 therefore share the base "0", and whichever comes
                    ' first gets "0_B" while the other gets "0_BB".
                    If item.IsRange Then
                        While dict.ContainsKey(item.TargetRange.Min.ToString & "_" & suffix)
                            suffix = suffix & suffix
                        End While
                        dict.Add(item.TargetRange.Min.ToString & "_" & suffix, s)
                    Else
                        While dict.ContainsKey(item.TargetValue.ToString & "_" & suffix)
                            suffix = suffix & suffix
                        End While
                        dict.Add(item.TargetValue.ToString & "_" & suffix, s)
                    End If
                    index += 1
                Next

                Dim scripts As List(Of String) = dict.Keys.ToList()

                Dim ss As NumericComparerLocal = New NumericComparerLocal()

                scripts.Sort(ss)

                For Each script As String In scripts
                    Dim s As clsSort = dict(script)
                    index = s.index
                    vp.Add(s.sc)
                Next

                Return vp
            Catch ex As Exception
                Return New List(Of StatusControl)
            End Try
        End Function

        ''' <summary>
        ''' Returns clsSort records sorted by compare_value, which is the range minimum for ranges
        ''' and the value otherwise. Each record keeps its pre-sort position in index, so get_sgpair
        ''' and get_vgpair can look items up by original position. If the device is missing or an
        ''' error occurs, an empty list is returned.
        ''' </summary>
        Public Shared Function sort_vgpairs(ByVal ref As Integer) As List(Of clsSort)

            Try
                Dim hs As DeviceClass = GetDeviceByRef(ref)
                If hs Is Nothing Then Return New List(Of clsSort)

                Dim vsvgpairs As New List(Of clsSort)

                Dim index As Integer

                ' Devices whose Version is 4.0 or higher read StatusGraphic objects; older devices
                ' read the legacy VGPair array.
                If hs.Version >= 4.0 Then

                    ' Version 4 use the new status graphics API
                    Dim ovs As List(Of StatusGraphic) = Util.Devices.Graphics.GetStatusGraphicCollection(hs)
                    If ovs Is Nothing OrElse ovs.Count = 0 Then Return New List(Of clsSort)
                    Dim vp As List(Of clsSort) = New List(Of clsSort)

                    For Each item In ovs
                        Dim s As New clsSort
                        s.index = index
                        s.sg = item
                        s.range_start = item.RangeMin
                        s.range_end = item.RangeMax
                        s.graphic = item.Graphic
                        s.label = item.Label
                        s.control_use = item.ControlUse

                        If item.IsRange Then
                            s.compare_value = item.RangeMin
                            s.is_range = True
                            s.value = item.RangeMin
                            ' The matching legacy VGPair is looked up by the same value, so
                            ' records from this branch carry both sg and vgp.
                            s.vgp = hs.VGPairs.GetPairByValue(item.RangeMin)
                            vp.Add(s)
                        Else
                            s.compare_value = item.Value
                            s.is_range = False
                            s.value = item.Value
                            s.vgp = hs.VGPairs.GetPairByValue(item.Value)
                            vp.Add(s)
                        End If

                        index += 1
                    Next
                    ' List.Sort is not stable, so graphics with equal compare values may come back
                    ' in either order.
                    vp.Sort(Function(x, y) x.compare_value.CompareTo(y.compare_value))

                    Return vp

                Else
                    ' Version 3 uses the legacy Status Graphics API
                    Dim ovs() As HomeSeerAPI.VSVGPairs.VGPair = hs.VGPairs.GetAllPairs

                    ' A null legacy array drops through to the empty list at the end of the
                    ' function.
                    If ovs IsNot Nothing Then

                        Dim vp As List(Of clsSort) = New List(Of clsSort)

                        Dim item As HomeSeerAPI.VSVGPairs.VGPair
                        For Each item In ovs
                            Dim s As New clsSort
                            s.index = index
                            s.vgp = item
                            s.range_start = item.RangeStart
                            s.range_end = item.RangeEnd
                            ' For legacy pairs, Protection fills control_use, and the graphic is
                            ' read at the pair's start value or its single value.
                            s.control_use = item.Protection
                            If item.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                                s.compare_value = item.RangeStart
                                s.is_range = True
                                s.value = item.RangeStart
                                s.graphic = item.GetGraphic(item.RangeStart)
                                vp.Add(s)
                            Else
                                s.compare_value = item.Value
                                s.is_range = False
                                s.value = item.Value
                                s.graphic = item.GetGraphic(item.Value)
                                vp.Add(s)
                            End If

                            index += 1
                        Next
                        vp.Sort(Function(x, y) x.compare_value.CompareTo(y.compare_value))

                        Return vp

                    End If

                End If

            Catch ex As Exception
            End Try

            Return New List(Of clsSort)
        End Function
#Region "_edit_pair_ref"
        ''' <summary>
        ''' These shared properties are static, so a value set through any one of them is seen by
        ''' every later caller of the class.
        ''' </summary>
        Public Shared Property edit_pair_ref As Integer
            Get
                Return _edit_pair_ref
            End Get
            Set(value As Integer)
                _edit_pair_ref = value
            End Set
        End Property

        Public Shared Property edit_vgpair_ref As Integer
            Get
                Return _edit_vgpair_ref
            End Get
            Set(value As Integer)
                _edit_vgpair_ref = value
            End Set
        End Property
#End Region

        Public Shared Property edit_pair_index As Integer
            Get
                Return _edit_pair_index
            End Get
            Set(value As Integer)
                _edit_pair_index = value
            End Set
        End Property
        Public Shared Property pair_expanded_ref As Integer
            Get
                Return _pair_expanded_ref
            End Get
            Set(value As Integer)
                _pair_expanded_ref = value
            End Set
        End Property
        ''' <summary>
        ''' Unlike get_sgpair and get_vgpair, index here is a position in the sorted list from
        ''' sort_vspairs. An unknown device or an index out of range returns Nothing.
        ''' </summary>
        Public Shared Function get_vspair(ByVal pair_ref As Integer, index As Integer) As VSVGPairs.VSPair
            Try
                Dim hs As DeviceClass = GetDeviceByRef(pair_ref)
                If hs Is Nothing = False Then
                    Return (sort_vspairs(pair_ref)(index))
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Matches clsSort.index, the position before sorting. sg is only set in the version 4
        ''' branch of sort_vgpairs, so older devices give Nothing.
        ''' </summary>
        Public Shared Function get_sgpair(ByVal pair_ref As Integer, index As Integer) As StatusGraphic
            Try
                Dim hs As DeviceClass = GetDeviceByRef(pair_ref)
                If hs Is Nothing = False Then
                    Dim vgs As List(Of clsSort) = sort_vgpairs(pair_ref)
                    For Each vg In vgs
                        If vg.index = index Then Return vg.sg
                    Next

                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Matches the position before sorting, like get_sgpair. vgp is set in both branches, so
        ''' this works for devices of either version.
        ''' </summary>
        Public Shared Function get_vgpair(ByVal pair_ref As Integer, index As Integer) As VSVGPairs.VGPair
            Try
                Dim hs As DeviceClass = GetDeviceByRef(pair_ref)
                If hs Is Nothing = False Then
                    Dim vgs As List(Of clsSort) = sort_vgpairs(pair_ref)
                    For Each vg In vgs
                        If vg.index = index Then Return vg.vgp
                    Next

                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function


    End Class

End Module
End Namespace
