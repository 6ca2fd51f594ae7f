''' <summary>
''' HTML pieces that the event builders, the jQuery widgets and the web pages concatenate. Each
''' Start function returns only the opening tag; the caller writes the content and the closing tag.
''' </summary>
Public Module Web_UI_Util

    ''' <summary>
    ''' The web server's state: the server sets it from Web_Server.run_status_values, and startup
    ''' waits while it still reads RUN_STATUS_NOT_STARTED.
    ''' </summary>
    Public RunStatus As Integer
    ''' <summary>
    ''' The socket error code of the last failed listener start.
    ''' </summary>
    Public ServerErrorCode As Integer
    ''' <summary>
    ''' The HTML of the plug-in page links, as the web server last registered them.
    ''' </summary>
    Public PlugLinks As String = ""

    ''' <summary>
    ''' One line of the updater list: the comma-separated fields of the line in LineSource and what
    ''' the updater page worked out about it.
    ''' </summary>
    Public Class clsUpdaterLine
        Public Key As String = ""
        Public Index As Integer
        Public RawLine As String = ""
        Public LineSource() As String
        Public RestOfLine As String = ""
        Public Invalid As Boolean
        Public IsDownloadPending As Boolean
        Public rcol As Boolean
        Public ProductMask As Integer
        Public STDHeader As String = ""
        Public STDHeaderID As Integer
        Public SubCatHeader As String = ""
        Public SubCatHeaderID As Integer
        Public filename As String = ""
        Public version As String = ""
    End Class

    ''' <summary>
    ''' One changed view of a Jui page as the browser posts it (JSON with id, value and the page id).
    ''' </summary>
    Public Class JuiViewChange
        Public Property Id As String = ""
        Public Property Value As String = ""
        Public Property PageId As String = ""
    End Class

    Private Function AlignText(ByVal align As Integer) As String
        Select Case align
            Case Classes.HTML_Align.RIGHT : Return "right"
            Case Classes.HTML_Align.LEFT : Return "left"
            Case Classes.HTML_Align.CENTER : Return "center"
            Case Classes.HTML_Align.JUSTIFY : Return "justify"
        End Select
        Return ""
    End Function

    Private Function VAlignText(ByVal valign As Integer) As String
        Select Case valign
            Case Classes.HTML_VertAlign.TOP : Return "top"
            Case Classes.HTML_VertAlign.MIDDLE : Return "middle"
            Case Classes.HTML_VertAlign.BOTTOM : Return "bottom"
            Case Classes.HTML_VertAlign.BASELINE : Return "baseline"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' A plain CSS text becomes a style attribute; text that already holds an attribute
    ''' (style='...') is written as it is.
    ''' </summary>
    Private Function StyleAttr(ByVal style As String) As String
        If String.IsNullOrEmpty(style) OrElse style.Trim = "" Then Return ""
        If style.Contains("=") Then Return " " & style.Trim
        Return " style='" & style.Trim & "'"
    End Function

    Public Function HTML_StartTable(Optional ByVal Border As Integer = 0, Optional ByVal CellPadding As Integer = -1, Optional ByVal WidthPercent As Integer = -1,
                                    Optional ByVal Style As String = "", Optional ByVal ClassName As String = "", Optional ByVal Align As Classes.HTML_TableAlign = Classes.HTML_TableAlign.NOT_SET,
                                    Optional ByVal CellSpacing As Integer = -1, Optional ByVal Height As Integer = -1, Optional ByVal ID As String = "") As String
        Dim s As New System.Text.StringBuilder("<table")
        If ID <> "" Then s.Append(" id='" & ID & "'")
        If ClassName <> "" Then s.Append(" class='" & ClassName & "'")
        s.Append(" border='" & Border.ToString & "'")
        If CellPadding >= 0 Then s.Append(" cellpadding='" & CellPadding.ToString & "'")
        If CellSpacing >= 0 Then s.Append(" cellspacing='" & CellSpacing.ToString & "'")
        If WidthPercent >= 0 Then s.Append(" width='" & WidthPercent.ToString & "%'")
        If Height >= 0 Then s.Append(" height='" & Height.ToString & "'")
        Select Case Align
            Case Classes.HTML_TableAlign.RIGHT : s.Append(" align='right'")
            Case Classes.HTML_TableAlign.LEFT : s.Append(" align='left'")
            Case Classes.HTML_TableAlign.INHERIT : s.Append(" align='inherit'")
        End Select
        s.Append(StyleAttr(Style))
        s.Append(">")
        Return s.ToString
    End Function

    Public Function HTML_StartRow(Optional ByVal ClassName As String = "", Optional ByVal Style As String = "", Optional ByVal Align As Classes.HTML_Align = Classes.HTML_Align.NOT_SET,
                                  Optional ByVal ID As String = "", Optional ByVal VAlign As Classes.HTML_VertAlign = Classes.HTML_VertAlign.NOT_SET) As String
        Dim s As New System.Text.StringBuilder("<tr")
        If ID <> "" Then s.Append(" id='" & ID & "'")
        If ClassName <> "" Then s.Append(" class='" & ClassName & "'")
        If AlignText(Align) <> "" Then s.Append(" align='" & AlignText(Align) & "'")
        If VAlignText(VAlign) <> "" Then s.Append(" valign='" & VAlignText(VAlign) & "'")
        s.Append(StyleAttr(Style))
        s.Append(">")
        Return s.ToString
    End Function

    Public Function HTML_StartCell(Optional ByVal ClassName As String = "", Optional ByVal ColSpan As Integer = 1, Optional ByVal Align As Classes.HTML_Align = Classes.HTML_Align.NOT_SET,
                                   Optional ByVal NoWrap As Boolean = False, Optional ByVal Width As Integer = 0, Optional ByVal Style As String = "",
                                   Optional ByVal VAlign As Classes.HTML_VertAlign = Classes.HTML_VertAlign.NOT_SET, Optional ByVal RowSpan As Integer = 0, Optional ByVal ID As String = "") As String
        Dim s As New System.Text.StringBuilder("<td")
        If ID <> "" Then s.Append(" id='" & ID & "'")
        If ClassName <> "" Then s.Append(" class='" & ClassName & "'")
        If ColSpan > 1 Then s.Append(" colspan='" & ColSpan.ToString & "'")
        If RowSpan > 1 Then s.Append(" rowspan='" & RowSpan.ToString & "'")
        If AlignText(Align) <> "" Then s.Append(" align='" & AlignText(Align) & "'")
        If VAlignText(VAlign) <> "" Then s.Append(" valign='" & VAlignText(VAlign) & "'")
        If Width > 0 Then s.Append(" width='" & Width.ToString & "'")
        If NoWrap Then s.Append(" nowrap")
        s.Append(StyleAttr(Style))
        s.Append(">")
        Return s.ToString
    End Function

    Public Function HTML_Font(Optional ByVal Color As String = "", Optional ByVal Size As String = "", Optional ByVal ClassName As String = "") As String
        Dim s As String = "<font"
        If Color <> "" Then s &= " color='" & Color & "'"
        If Size <> "" Then s &= " size='" & Size & "'"
        If ClassName <> "" Then s &= " class='" & ClassName & "'"
        Return s & ">"
    End Function

    Public Function HTML_StartFont(ByVal Color As String) As String
        Return HTML_Font(Color)
    End Function

    Public Function HTML_Graphic(ByVal ImageFile As String) As String
        Return "<img src='" & ImageFile & "' border='0'>"
    End Function

    Public Function AddNBSP(ByVal Count As Integer) As String
        Dim s As New System.Text.StringBuilder
        For i As Integer = 1 To Count
            s.Append("&nbsp;")
        Next
        Return s.ToString
    End Function

    ''' <summary>
    ''' A link around the label, or around the image when one is given.
    ''' </summary>
    Public Function AddLink(ByVal URL As String, ByVal Label As String, ByVal Image As String, ByVal ImageWidth As Integer, ByVal ImageHeight As Integer,
                            Optional ByVal ClassName As String = "", Optional ByVal Target As String = "") As String
        Dim s As String = "<a href='" & URL & "'"
        If ClassName <> "" Then s &= " class='" & ClassName & "'"
        If Target <> "" Then s &= " target='" & Target & "'"
        s &= ">"
        If Not String.IsNullOrEmpty(Image) Then
            s &= "<img src='" & Image & "' border='0'"
            If ImageWidth > 0 Then s &= " width='" & ImageWidth.ToString & "'"
            If ImageHeight > 0 Then s &= " height='" & ImageHeight.ToString & "'"
            s &= " alt='" & System.Web.HttpUtility.HtmlAttributeEncode(Label) & "'>"
        Else
            s &= Label
        End If
        Return s & "</a>"
    End Function

    Public Function AddHidden(ByVal Name As String, ByVal Value As String) As String
        Return "<input type='hidden' name='" & Name & "' id='" & Name & "' value='" & System.Web.HttpUtility.HtmlAttributeEncode(Value) & "'>" & vbCrLf
    End Function

    ''' <summary>
    ''' A text area posted under Name; Label, when given, stands above it.
    ''' </summary>
    Public Function FormTextArea(ByVal Label As String, ByVal Name As String, ByVal Text As String, ByVal Rows As Integer, ByVal Cols As Integer,
                                 Optional ByVal IsReadOnly As Boolean = False) As String
        Dim s As String = ""
        If Label <> "" Then s = Label & "<br>"
        s &= "<textarea name='" & Name & "' id='" & Name & "' rows='" & Rows.ToString & "' cols='" & Cols.ToString & "'"
        If IsReadOnly Then s &= " readonly"
        Return s & ">" & System.Web.HttpUtility.HtmlEncode(Text) & "</textarea>" & vbCrLf
    End Function

    ''' <summary>
    ''' The title bar every page starts its body with.
    ''' </summary>
    Public Function JustHS3Header(ByVal Title As String) As String
        Dim s As New System.Text.StringBuilder
        s.Append("<table class='logotable' width='100%' border='0' cellpadding='0' cellspacing='0'><tr>")
        s.Append("<td class='pagetitle' align='left' nowrap>" & System.Web.HttpUtility.HtmlEncode(Title) & "</td>")
        s.Append("<td id='CTime' class='pagetitle' align='right' nowrap>" & DateTime.Now.ToString & "</td>")
        s.Append("</tr></table>" & vbCrLf)
        Return s.ToString
    End Function

    ''' <summary>
    ''' The start of a whole page: head with title, styles and scripts, then the title bar.
    ''' PageFooter closes it. The includes come from an unregistered ("temp") page builder.
    ''' </summary>
    Public Function PageTitle(ByVal PageName As String, ByVal Title As String, ByVal UserName As String) As String
        Dim s As New System.Text.StringBuilder
        Dim pb As New PageBuilderAndMenu.clsPageBuilder("temp")
        s.Append("<!DOCTYPE html>" & vbCrLf & HTML_StartPage & HTML_StartHead)
        s.Append("<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf)
        s.Append(HTML_StartTitle & System.Web.HttpUtility.HtmlEncode(Title) & HTML_EndTitle)
        s.Append(pb.AddJqIncludes())
        s.Append(clsJQuery.AddCommonJavaScript())
        s.Append(HTML_EndHead & HTML_StartBody)
        s.Append(JustHS3Header(Title))
        Return s.ToString
    End Function

    Public Function PageFooter(ByVal NoEndTags As Boolean, Optional ByVal ExtraHTML As String = "") As String
        Dim s As String = ExtraHTML
        If Not NoEndTags Then s &= HTML_EndBody & HTML_EndPage
        Return s
    End Function

    ''' <summary>
    ''' The overlay that creates a new timer or renames the selected one. Its fields post as
    ''' NewTimer, TimerRename, TimerNameSelectTOO and SaveTimers (each followed by sUnique), which
    ''' the timer trigger and action read back.
    ''' </summary>
    Public Function TimerOverlay(ByVal sUnique As String, ByVal SelectedName As String, ByVal Page As String, ByVal Modal As Boolean) As String
        Dim names As New SortedList
        Dim t As Classes.clsTIMER() = Global_Vars2.EventManager.GetTimers()
        If t IsNot Nothing Then
            For Each tm As Classes.clsTIMER In t
                If tm IsNot Nothing AndAlso Not String.IsNullOrEmpty(tm.TimerName) AndAlso Not names.ContainsKey(tm.TimerName.Trim) Then names.Add(tm.TimerName.Trim, tm.TimerName.Trim)
            Next
        End If
        Return NameOverlay(sUnique, SelectedName, Page, Modal, "Timer", names)
    End Function

    ''' <summary>
    ''' As TimerOverlay, for counters: NewCounter, CounterRename, CounterNameSelectTOO, SaveCounters.
    ''' </summary>
    Public Function CounterOverlay(ByVal sUnique As String, ByVal SelectedName As String, ByVal Page As String, ByVal Modal As Boolean) As String
        Dim names As New SortedList
        Dim c As Classes.clsCOUNTER() = Global_Vars2.EventManager.GetCounters()
        If c IsNot Nothing Then
            For Each cn As Classes.clsCOUNTER In c
                If cn IsNot Nothing AndAlso Not String.IsNullOrEmpty(cn.CounterName) AndAlso Not names.ContainsKey(cn.CounterName.Trim) Then names.Add(cn.CounterName.Trim, cn.CounterName.Trim)
            Next
        End If
        Return NameOverlay(sUnique, SelectedName, Page, Modal, "Counter", names)
    End Function

    Private Function NameOverlay(ByVal sUnique As String, ByVal SelectedName As String, ByVal Page As String, ByVal Modal As Boolean, ByVal Kind As String, ByVal Names As SortedList) As String
        If SelectedName Is Nothing Then SelectedName = ""
        Dim inner As New System.Text.StringBuilder
        inner.Append(HTML_StartTable(0, 2, 100))
        inner.Append(HTML_StartRow() & HTML_StartCell("", 1, Classes.HTML_Align.RIGHT, True) & "New " & Kind & " Name:" & HTML_EndCell)
        Dim tbNew As New clsJQuery.jqTextBox("New" & Kind & sUnique, "text", "", Page, 40, False)
        tbNew.dialogCaption = "New " & Kind & " Name"
        inner.Append(HTML_StartCell("", 1, Classes.HTML_Align.LEFT) & tbNew.Build & HTML_EndCell & HTML_EndRow)
        If SelectedName.Trim <> "" Then
            inner.Append(HTML_StartRow() & HTML_StartCell("", 1, Classes.HTML_Align.RIGHT, True) & "Rename " & System.Web.HttpUtility.HtmlEncode(SelectedName.Trim) & " To:" & HTML_EndCell)
            Dim tbRen As New clsJQuery.jqTextBox(Kind & "Rename" & sUnique, "text", SelectedName.Trim, Page, 40, False)
            tbRen.dialogCaption = "Rename " & Kind
            inner.Append(HTML_StartCell("", 1, Classes.HTML_Align.LEFT) & tbRen.Build & HTML_EndCell & HTML_EndRow)
        End If
        If Names IsNot Nothing AndAlso Names.Count > 0 Then
            inner.Append(HTML_StartRow() & HTML_StartCell("", 1, Classes.HTML_Align.RIGHT, True) & "Use " & Kind & ":" & HTML_EndCell)
            Dim dl As New clsJQuery.jqDropList(Kind & "NameSelectTOO" & sUnique, Page, False)
            For i As Integer = 0 To Names.Count - 1
                dl.AddItem(CStr(Names.GetByIndex(i)), CStr(Names.GetByIndex(i)), CStr(Names.GetByIndex(i)).ToLower = SelectedName.Trim.ToLower)
            Next
            Dim btn As New clsJQuery.jqButton("Save" & Kind & "s" & sUnique, "Save", Page, True)
            inner.Append(HTML_StartCell("", 1, Classes.HTML_Align.LEFT) & dl.Build & AddNBSP(2) & btn.Build & HTML_EndCell & HTML_EndRow)
        End If
        inner.Append(HTML_EndTable)
        Dim ov As New clsJQuery.jqOverlay(Kind & "Overlay" & sUnique, Page, Modal, "")
        ov.label = "New/Rename " & Kind
        ov.overlayHTML = inner.ToString
        Return ov.Build
    End Function

End Module
