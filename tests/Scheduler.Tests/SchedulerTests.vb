Imports System.IO
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports Scheduler.Classes
Imports Xunit

' The event engine's state lives in Scheduler's globals (EventManager, DeviceListSL, gCatchingUp): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EventTests

    Private Shared ReadOnly Monday As New Date(2024, 1, 1, 13, 0, 0)
    Private Shared ReadOnly Saturday As New Date(2024, 1, 6, 9, 0, 0)

    ''' <summary>What SyvoNia sets up at start: an empty event manager and device list, not catching up.</summary>
    Private Shared Function NewEvent(ParamArray trigs As EvTrig_BASE()) As EventClass
        Global_Vars2.EventManager = New clsEventManager
        Global_Lists.DeviceListSL.Clear()
        Global_Vars2.gCatchingUp = False
        Global_Vars.gStartingUp = False
        Dim ev As New EventClass With {.Name = "Test"}
        For Each t In trigs
            ev.Triggers.Add(t)
        Next
        Assert.True(Global_Vars2.EventManager.AddEvent(ev, False))
        Return ev
    End Function

    Private Shared Function TimeTrig(subType As Integer, hhmm As String) As EvTrig_TIME
        Dim t = CType(Global_Vars2.EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_TIME), EvTrig_TIME)
        t.TriggerSubType = subType
        t.ev_time = Date.Parse("2000-01-01 " & hhmm)
        Return t
    End Function

    Private Shared Function DayTrig(dow As Integer) As EvTrig_DATE_DAY
        Dim t As New EvTrig_DATE_DAY With {.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DOW}
        t.mvarHSDOW = dow
        Return t
    End Function

    ' An event with a time trigger is found by the engine's look-up and fires at its time only.
    <Fact>
    Public Sub TimeEvent_FoundAndFiresAtItsTime()
        NewEvent(TimeTrig(1, "07:30:00"))
        Dim ev = Global_Vars2.EventManager.GetEventsWithTrigger(TRIGGER_TYPE.TYPE_TIME).Single()
        Dim trig = CType(ev.Triggers.GetAllMains()(0), EvTrig_TIME)
        Assert.True(trig.TriggerTrue(New Date(2024, 3, 5, 7, 30, 0)))
        Assert.False(trig.TriggerTrue(New Date(2024, 3, 5, 7, 30, 1)))
    End Sub

    ' A security shift that moves the time past midnight fires at that time of the next day.
    <Fact>
    Public Sub TimeTrigger_SecurityShiftPastMidnight()
        Dim t = TimeTrig(1, "23:50:00")
        NewEvent(t).Misc_Set(evMISC.SECURITY)
        t.security_offset = 20
        Global_Vars2.gSecurityMode = True
        Try
            Assert.True(t.TriggerTrue(New Date(2024, 3, 5, 0, 10, 0)))
        Finally
            Global_Vars2.gSecurityMode = False
        End Try
    End Sub

    <Theory>
    <InlineData(2, True, "11:59:00", True)>
    <InlineData(2, True, "12:00:00", False)>
    <InlineData(2, False, "11:00:00", False)>
    <InlineData(3, True, "12:01:00", True)>
    <InlineData(16, False, "23:00:00", True)>
    <InlineData(16, False, "05:59:59", True)>
    <InlineData(16, False, "06:00:00", False)>
    <InlineData(16, False, "23:59:30", True)>
    Public Sub TimeTrigger_Subtypes(subType As Integer, asCondition As Boolean, now As String, expected As Boolean)
        Dim t = TimeTrig(subType, "12:00:00")
        t.ev_between_time_from = Date.Parse("2000-01-01 22:00")
        t.ev_between_time_to = Date.Parse("2000-01-01 06:00")
        Dim ev = NewEvent(t)
        t.Condition = asCondition
        Assert.Equal(expected, t.TriggerTrue(Date.Parse("2024-03-05 " & now)))
    End Sub

    <Fact>
    Public Sub TimeTrigger_CatchingUp_OnlyPowerFailEvents()
        Dim t = TimeTrig(1, "07:30:00")
        Dim ev = NewEvent(t)
        Global_Vars2.gCatchingUp = True
        Assert.False(t.TriggerTrue(New Date(2024, 3, 5, 7, 30, 0)))
        ev.Misc_Set(evMISC.INCLUDE_PF)
        Assert.True(t.TriggerTrue(New Date(2024, 3, 5, 7, 30, 0)))
    End Sub

    <Theory>
    <InlineData(EvTrig_DATE_DAY.HSDAY.Weekdays, True, False)>
    <InlineData(EvTrig_DATE_DAY.HSDAY.Weekends, False, True)>
    <InlineData(EvTrig_DATE_DAY.HSDAY.Monday Or EvTrig_DATE_DAY.HSDAY.Saturday, True, True)>
    <InlineData(EvTrig_DATE_DAY.HSDAY.Sunday, False, False)>
    Public Sub DayTrigger_DaysOfWeek(dow As Integer, onMonday As Boolean, onSaturday As Boolean)
        Dim t = DayTrig(dow)
        Assert.Equal(onMonday, t.TriggerTrue(Monday))
        Assert.Equal(onSaturday, t.TriggerTrue(Saturday))
    End Sub

    <Theory>
    <InlineData(EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS, "2024-01-06", False, True)>
    <InlineData(EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_BEFORE, "2024-01-06", True, False)>
    <InlineData(EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_AFTER, "2024-01-01", False, True)>
    <InlineData(EvTrig_DATE_DAY.enumDATE_Subtrigger.MONTH_ODD, "", True, False)>
    <InlineData(EvTrig_DATE_DAY.enumDATE_Subtrigger.YEAR_EVEN, "", False, True)>
    Public Sub DateTrigger_Dates(subType As Integer, dates As String, onMonday As Boolean, onSaturday As Boolean)
        Dim t As New EvTrig_DATE_DAY With {.TriggerSubType = subType}
        If dates <> "" Then t.AddDateToList(Date.Parse(dates))
        Assert.Equal(onMonday, t.TriggerTrue(Monday))
        Assert.Equal(onSaturday, t.TriggerTrue(Saturday))
    End Sub

    ' The fifth weekend day of January: the month's weekend days are counted from its first one.
    <Fact>
    Public Sub DateTrigger_FifthWeekendDay()
        Dim t As New EvTrig_DATE_DAY With {.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.SPECIFIC_DAY}
        t.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Weekends
        t.mvarHSMonth = EvTrig_DATE_DAY.enumHSMonth.January
        t.mvarDayType = enumDAY_IS_TYPE.FIFTH
        Dim weekend = Enumerable.Range(1, 31).Select(Function(d) New Date(Now.Year, 1, d)).Where(Function(d) d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday).ToList()
        Assert.True(t.TriggerTrue(weekend(4)))
        Assert.False(t.TriggerTrue(weekend(5)))
    End Sub

    <Fact>
    Public Sub MoonTrigger_PhaseOfTheDateAsked()
        Dim t As New EvTrig_MOON_PHASE With {.TriggerSubType = EvTrig_MOON_PHASE.enumMOON_PHASE.d_FULL_MOON}
        Assert.True(t.TriggerTrue(New Date(2024, 1, 25, 21, 0, 0)))
        Assert.False(t.TriggerTrue(New Date(2024, 1, 11, 21, 0, 0)))
    End Sub

    Private Shared Function DeviceEvent(subType As Integer, start As Double, Optional rangeEnd As Double = Double.NaN) As EvTrig_DEVICE_VALUE
        Dim t As New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = 12, .TriggerSubType = subType}
        t.ValStart = start
        If Not Double.IsNaN(rangeEnd) Then
            t.RangeStartEndUsed = True
            t.ValEnd_Spec = rangeEnd
        End If
        NewEvent(t)
        Dim dv As New DeviceClass With {.HSRef = 12, .HSdevValue = 50, .HSLast_Change = Monday.AddMinutes(-10)}
        Global_Lists.DeviceListSL.Add("K12", dv)
        Return t
    End Function

    <Theory>
    <InlineData(1, 100, Double.NaN, 0, 100, True)>
    <InlineData(1, 100, Double.NaN, 100, 100, False)>
    <InlineData(1, 20, 80, 0, 50, True)>
    <InlineData(1, 20, 80, 0, 90, False)>
    <InlineData(4, 100, Double.NaN, 100, 100, True)>
    <InlineData(5, 20, 80, 0, 90, True)>
    <InlineData(6, 30, Double.NaN, 0, 31, True)>
    <InlineData(7, 30, Double.NaN, 0, 31, False)>
    <InlineData(8, 0, Double.NaN, 3, 4, True)>
    Public Sub DeviceTrigger_ValueChanges(subType As Integer, start As Double, rangeEnd As Double, oldV As Double, newV As Double, expected As Boolean)
        Dim t = DeviceEvent(subType, start, rangeEnd)
        Assert.Equal(expected, t.TriggerTrue(12, oldV, newV, False, False, Monday))
        Assert.False(t.TriggerTrue(13, oldV, newV, False, False, Monday))
    End Sub

    ' "Device has been set for at least": the device's own value and time since its last change decide.
    <Theory>
    <InlineData(300, True)>
    <InlineData(900, False)>
    Public Sub DeviceTrigger_SetForAtLeast(seconds As Integer, expected As Boolean)
        Dim t = DeviceEvent(2, 50)
        t.dev_value_time = TimeSpan.FromSeconds(seconds)
        Assert.Equal(expected, t.TriggerTrue(12, 50, 50, False, False, Monday))
    End Sub

    <Theory>
    <InlineData(1, 5, 5, True)>
    <InlineData(1, 5, 6, False)>
    <InlineData(2, 5, 15, True)>
    <InlineData(2, 5, -15, False)>
    <InlineData(3, 10, 11, True)>
    <InlineData(3, 10, 10, False)>
    <InlineData(5, 5, -5, True)>
    <InlineData(7, 5, -6, True)>
    Public Sub CounterTrigger_Values(subType As Integer, trigValue As Double, newValue As Double, expected As Boolean)
        Dim t As New EvTrig_COUNTER With {.TriggerSubType = subType, .Value_Trigger = trigValue, .mvarCounterName = "Visits"}
        NewEvent(t)
        Dim c As New clsCOUNTER("Visits")
        Global_Vars2.EventManager.AddCounter(c)
        Assert.False(t.TriggerTrue())
        c.Reset(newValue)
        Assert.Equal(expected, t.TriggerTrue())
    End Sub

    <Theory>
    <InlineData(1, 90, True)>
    <InlineData(1, 91, False)>
    <InlineData(2, 60, True)>
    <InlineData(3, 91, True)>
    <InlineData(3, 90, False)>
    Public Sub TimerTrigger_Elapsed(subType As Integer, elapsed As Integer, expected As Boolean)
        Dim t As New EvTrig_TIMER With {.TriggerSubType = subType, .Trigger_Time = TimeSpan.FromSeconds(90), .mvarTIMERName = "Oven"}
        NewEvent(t)
        Dim tm As New clsTIMER("Oven")
        Global_Vars2.EventManager.AddTimer(tm)
        tm.T_Start_Restart(Monday)
        Assert.Equal(expected, t.TriggerTrue(Monday.AddSeconds(elapsed)))
        tm.T_Stop(Monday.AddSeconds(elapsed))
        Assert.Equal(expected AndAlso subType <> 1, t.TriggerTrue(Monday.AddHours(1)))
    End Sub

    ' Group conditions: the conditions of one group must all hold (AND); any group that holds is enough (OR).
    <Theory>
    <InlineData("2024-01-01 13:00", True)>
    <InlineData("2024-01-01 11:00", False)>
    <InlineData("2024-01-06 09:00", True)>
    <InlineData("2024-01-07 09:00", True)>
    Public Sub GlobalConditions_AndWithinGroup_OrAcross(now As String, expected As Boolean)
        Dim ev = NewEvent(TimeTrig(1, "00:00:00"))
        Dim conds = ev.EvGroup.GlobalConditions
        Dim afterNoon = TimeTrig(3, "12:00:00")
        Dim weekdays = DayTrig(EvTrig_DATE_DAY.HSDAY.Weekdays)
        Dim weekends = DayTrig(EvTrig_DATE_DAY.HSDAY.Weekends)
        weekends.TriggerGroupID = 1
        conds.Add(weekdays)
        conds.Add(afterNoon)
        conds.Add(weekends)
        Assert.Equal(expected, Global_Utils.CheckGlobalConditions(ev, Date.Parse(now)))
        Assert.True(Global_Utils.CheckGlobalConditions(NewEvent(), Date.Parse(now)))
    End Sub
End Class

Public Class StoreTests

    ' CiniFile turns "/" into "\" (Mono needs MONO_IOMAP=all for that): a bare file name in a temp working folder works either way.
    <Fact>
    Public Sub IniFile_ReadWriteDelete()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "st" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim cwd = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(dir)
        Try
            IniFileCases("settings.ini")
        Finally
            Directory.SetCurrentDirectory(cwd)
        End Try
    End Sub

    Private Shared Sub IniFileCases(path As String)
        File.WriteAllText(path, "; comment" & vbCrLf & "[Main]" & vbCrLf & "Port = 80" & vbCrLf & "Name=""My House""" & vbCrLf & "port=81" & vbCrLf)
        Dim ini As New CiniFile With {.INIFile = path}
        Assert.Equal("80", ini.GetFile("MAIN", "port"))
        Assert.Equal("My House", ini.GetFile("Main", "Name"))
        Assert.Equal("", ini.GetFile("Main", "missing"))

        ini.WriteFile("Main", "Port", "8080")
        ini.WriteFile("Mail", "Server", "127.0.0.1")
        ini.DeleteSetting("Main", "Name")
        ini.WriteFile("Mail", "Server", "")
        Dim text = File.ReadAllText(path)
        Assert.Equal("[Main]" & vbCrLf & "Port=8080" & vbCrLf & "[Mail]" & vbCrLf, text)
        Assert.Equal("8080", New CiniFile With {.INIFile = path}.GetFile("main", "port"))
    End Sub

    Private Shared Function Pair(status As ePairStatusControl, value As Double, text As String) As VSPair
        Return New VSPair(status) With {.Value = value, .Status = text}
    End Function

    Private Shared Function RangePair(status As ePairStatusControl, first As Double, last As Double, suffix As String) As VSPair
        Return New VSPair(status) With {.PairType = VSVGPairType.Range, .RangeStart = first, .RangeEnd = last, .RangeStatusSuffix = suffix}
    End Function

    <Fact>
    Public Sub VSPairs_LookUpByValueAndStatus()
        Dim p As New clsVSPairs
        Assert.True(p.SetValue(Pair(ePairStatusControl.Both, 0, "Off")))
        Assert.True(p.SetValue(RangePair(ePairStatusControl.Both, 1, 99, "%")))
        Assert.True(p.SetValue(Pair(ePairStatusControl.Status, 100, "On")))
        Assert.True(p.SetValue(Pair(ePairStatusControl.Control, 100, "Full")))
        Assert.False(p.SetValue(RangePair(ePairStatusControl.Status, 50, 150, "x")))

        Assert.Equal("Off", p.GetString(0, "", Nothing))
        Assert.Equal("40%", p.GetString(40, "", Nothing))
        Assert.Equal("On", p.GetString(100, "", Nothing))
        Assert.Equal("Full", p.GetStringControl(100, "", Nothing))
        Assert.Equal("", p.GetString(120, "", Nothing))
        Assert.Equal(ePairStatusControl.Control, p.GetPairByValue(100, ePairStatusControl.Control).ControlStatus)
        Dim v As Double
        Assert.True(p.MatchString("on", v, "", Nothing))
        Assert.Equal(100, v)
        Assert.Equal(4, p.Count)
        Assert.Equal(3, p.CountStatus)
        Dim dv As New DeviceClass With {.VSPairs = p}
        Global_Utils.SetDevString(dv, "On", True)
        Assert.Equal(100, dv.NewDevValue)
    End Sub

    <Fact>
    Public Sub VGPairs_GraphicForValueAndRange()
        Dim g As New clsVGPairs
        Assert.True(g.SetValue(New VGPair With {.Set_Value = 0, .Graphic = "off.png"}))
        Assert.True(g.SetValue(New VGPair With {.PairType = VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 99, .Graphic = "dim.png"}))
        Assert.False(g.SetValue(New VGPair With {.PairType = VSVGPairType.Range, .RangeStart = 50, .RangeEnd = 150, .Graphic = "x.png"}))
        Assert.Equal("off.png", g.GetGraphic(0))
        Assert.Equal("dim.png", g.GetGraphic(42))
        Assert.Equal("", g.GetGraphic(120))
        Assert.True(g.ClearValueByRange(1, 99))
        Assert.Equal("", g.GetGraphic(42))
    End Sub
End Class

Public Class PageTests

    ' An event page: the timer trigger's editor (jQuery drop list and time-span picker) in a page the builder registers, renders and answers posts for.
    <Fact>
    Public Sub PageBuilder_TimerTriggerEditor()
        Global_Vars2.EventManager = New clsEventManager
        Global_Vars2.EventManager.AddTimer(New clsTIMER("Oven"))
        Global_Vars2.EventManager.AddTimer(New clsTIMER("Bath"))
        Dim trig As EvTrig_BASE = New EvTrig_TIMER With {.TriggerSubType = 1, .mvarTIMERName = "Oven", .Trigger_Time = TimeSpan.FromMinutes(5)}

        Using page As New PageBuilderAndMenu.clsPageBuilder("TimerEdit")
            page.AddBody(PageBuilderAndMenu.clsPageBuilder.FormStart("frm", "frm", "post"))
            page.AddBody(trig.BuildUI("_1"))
            page.AddBody(PageBuilderAndMenu.clsPageBuilder.FormEnd())
            Dim html = page.BuildPage()
            Assert.StartsWith("<!DOCTYPE html>", html)
            Assert.Contains("/js/jquery-1.9.1.min.js", html)
            Assert.Contains("<option selected='selected' value='Oven'>Oven</option>", html)
            Assert.Contains("<option  value='Bath'>Bath</option>", html)
            Assert.Contains("TimerValue_1", html)
            Assert.EndsWith("</html>" & vbCrLf, html)
            ' a time that can't be read is reported and leaves the trigger's time as it was
            Assert.Contains("not understood", trig.ProcessPostUI("TimerValue_G0_T1=5%20min", 1))
            Assert.Equal(TimeSpan.FromMinutes(5), CType(trig, EvTrig_TIMER).Trigger_Time)

            Assert.Same(page, PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("/timeredit?ref=3"))
            page.divToUpdate.Add("msg", "Saved")
            page.pageCommands.Add("refresh", "true")
            Assert.Equal("[""msg"",""Saved"",""PAGE_refresh"",""true""]", page.postBackProc(Nothing, ""))
            Assert.Equal("", page.postBackProc(Nothing, ""))
        End Using
        Assert.Null(PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("/timeredit"))
    End Sub
End Class
