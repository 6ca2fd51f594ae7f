' Builds HTML fragments for a device utility page and holds small helper types used alongside
' them. AddCell emits table cells, each wrapping a small post form with hidden ref, action and
' index fields and a text box. When a value/status pair is supplied, it also adds a control-use
' drop list built by BuildControlUseDropList. AddCell relies on the class-level idindex counter,
' which it advances on every call so each form and text box gets a distinct id. NumericComparer
' orders strings by the number before their first underscore.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "HTML"

    ''' <summary>
    ''' Returns one or two td cells as a string: an optional title cell, then a cell holding the
    ''' form. An empty title emits only the form cell. The vsp argument is only read, never
    ''' reassigned.
    ''' </summary>
    Private Function AddCell( _
                ByVal title As String, _
                ByVal action As String, _
                ByVal value As String, _
                ByVal index As Integer, _
                ByVal dv As Scheduler.Classes.DeviceClass, _
                ByVal width As Integer, _
                Optional ByRef vsp As HomeSeerAPI.VSVGPairs.VSPair = Nothing _
                ) As String

        Dim stb As New StringBuilder
        Dim txtInput As clsJQuery.jqTextBox
        If Not (title = "") Then

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Scheduler.Classes.HTML_Align.LEFT, False, 0, "", Scheduler.Classes.HTML_VertAlign.TOP, 0, ""))
            stb.Append(title)
            stb.Append("</td>")
        End If

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Scheduler.Classes.HTML_Align.LEFT, False, 0, "", Scheduler.Classes.HTML_VertAlign.TOP, 0, ""))

        ' The form id and the text box id below share the current idindex value; the counter is
        ' advanced only after both are built. For example, with idindex = 3 and action "name", the
        ' form is "deviceutility_form3", the text box is "name_3", and idindex becomes 4.
        stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))

        ' These hidden fields are what identify the device, the requested action and the pair
        ' index when the form is posted.
        stb.Append("<input name='ref' value='" & dv.HSRef.ToString() & "' type='hidden'>")
        stb.Append("<input name='action' value='" & action & "' type='hidden'>")
        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")

        txtInput = New clsJQuery.jqTextBox(action & "_" & idindex.ToString, "text", value, PAGE_NAME, width, True)
        idindex += 1
        stb.Append(txtInput.Build)

        ' The drop list is named from index rather than idindex, so two cells with the same index
        ' produce drop lists with the same id.
        If vsp IsNot Nothing Then
            stb.Append("<br>")
            stb.Append("Control Use:")
            Dim dlControlUse As clsJQuery.jqDropList = BuildControlUseDropList(vsp, index)
            stb.Append(dlControlUse.Build())
        End If
        stb.Append(clsPageBuilder.FormEnd)
        stb.Append("</td>")

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Each item pairs a display label and numeric value with one ePairControlUse member. An item
    ''' is marked selected only when vsp.ControlUse equals that member. If ControlUse matches none
    ''' of the listed members, no item is selected. Items are listed in groups, not in numeric
    ''' order.
    ''' </summary>
    Private Function BuildControlUseDropList(ByRef vsp As HomeSeerAPI.VSVGPairs.VSPair, ByVal index As Integer) As clsJQuery.jqDropList

        Dim dlControlUse As New clsJQuery.jqDropList("controluse_" & index.ToString, PAGE_NAME, True)
        dlControlUse.AddItem("Not Specified", 0, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse._Not_Specified, True, False))
        dlControlUse.AddItem("On", 1, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse._On, True, False))
        dlControlUse.AddItem("On Alternate", 4, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.On_Alternate, True, False))
        dlControlUse.AddItem("Off", 2, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse._Off, True, False))
        dlControlUse.AddItem("Dim", 3, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse._Dim, True, False))
        dlControlUse.AddItem("Door Lock", 18, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Door_Lock, True, False))
        dlControlUse.AddItem("Door Unlock", 19, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Door_Unlock, True, False))

        dlControlUse.AddItem("Heat Setpoint", 12, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Heat_Setpoint, True, False))
        dlControlUse.AddItem("Cool Setpoint", 13, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Cool_Setpoint, True, False))
        dlControlUse.AddItem("Thermostat Auto", 17, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Thermostat_Energy_Auto, True, False))
        dlControlUse.AddItem("Thermostat Heat", 15, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Thermostat_Energy_Heat, True, False))
        dlControlUse.AddItem("Thermostat Cool", 16, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Thermostat_Energy_Cool, True, False))
        dlControlUse.AddItem("Thermostat Off", 14, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Thermostat_Energy_Off, True, False))
        dlControlUse.AddItem("Thermostat Fan Auto", 20, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Fan_Auto, True, False))
        dlControlUse.AddItem("Thermostat Fan On", 21, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Fan_On, True, False))

        dlControlUse.AddItem("Color Control", 22, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.ColorControl, True, False))
        dlControlUse.AddItem("Fan", 23, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Fan, True, False))
        dlControlUse.AddItem("Motion Active", 24, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.MotionActive, True, False))
        dlControlUse.AddItem("Motion Inactive", 25, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.MotionInActive, True, False))
        dlControlUse.AddItem("Contact Active", 26, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Contact_Active, True, False))
        dlControlUse.AddItem("Contact Inactive", 27, IIf(vsp.ControlUse = HomeSeerAPI.ePairControlUse.Contact_InActive, True, False))

        Return dlControlUse

    End Function

#End Region

#Region "JSon"

    <Serializable()> Private Class SortItems
        Public sSortN As String = ""
        Public sSortV As String = ""
    End Class

    ''' <summary>
    ''' Carries a rendered HTML fragment together with its grid row, column, column span and whether
    ''' it should take focus.
    ''' </summary>
    Public Class ControlSort
        Public html As String
        Public row As Integer
        Public col As Integer
        Public colspan As Integer
        Public has_focus As Boolean = False

        Public Sub New(ByVal p_html As String, ByVal p_row As Integer, ByVal p_col As Integer, ByVal p_colspan As Integer, ByVal p_has_focus As Boolean)
            html = p_html
            row = p_row
            col = p_col
            colspan = p_colspan
            has_focus = p_has_focus
        End Sub
    End Class

    ''' <summary>
    ''' Ties a pair index to a status pair and a graphic pair, so they can be handled together.
    ''' </summary>
    Private Class clsSort
        Public index As Integer
        Public vsp As HomeSeerAPI.VSVGPairs.VSPair
        Public vgp As HomeSeerAPI.VSVGPairs.VGPair
    End Class

#End Region

    Public Class NumericComparer
        Implements IComparer(Of String)
        ''' <summary>
        ''' Cuts each string at its first underscore and converts what remains to Double with CType,
        ''' which throws on a non-numeric prefix. For example, "10_a" against "9_b" compares 10 with
        ''' 9 and returns 1, whereas an ordinal string comparison would put "10" first.
        ''' </summary>
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare

            Dim s1 As String = x
            Dim s2 As String = y
            If s1.Contains("_") Then
                s1 = s1.Substring(0, s1.IndexOf("_"))
            End If
            If s2.Contains("_") Then
                s2 = s2.Substring(0, s2.IndexOf("_"))
            End If
            Dim d1 As Double = CType(s1, Double)
            Dim d2 As Double = CType(s2, Double)

            Dim trueValue As Boolean = True

            ' Select Case on True runs the first Case whose expression is True. If either value is
            ' NaN, no case matches and the function falls through, returning the Integer default
            ' of 0.
            Select Case trueValue
                Case d1 < d2
                    Return -1
                Case d1 = d2
                    Return 0
                Case d1 > d2
                    Return 1
            End Select

        End Function


    End Class

End Class
End Namespace
