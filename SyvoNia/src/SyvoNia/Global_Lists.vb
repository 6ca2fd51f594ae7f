' Makes deep copies of scheduler events and devices by serializing the source into a byte array
' and deserializing it into a new object, which the caller receives through the ByRef destination.
' An event copy then gets a new event reference, and every action, trigger and action condition is
' pointed at it. Plug-in actions and triggers also get new UIDs registered with the event manager,
' and for JUI plug-ins the old "evRef-UID" tokens in their stored data are rewritten to match.
' Errors are logged through Global_Utils.WriteMon and not thrown.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports System.Linq
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Module Global_Lists

    Friend EnergyList_Sync As SortedList
    Friend EnergyList As SortedList


    ''' <summary>
    ''' des is replaced only when serialization yields at least one byte. On a null source or an
    ''' empty byte array it is left as it was.
    ''' </summary>
    Sub CopyEventClass(ByRef des As EventClass, ByRef src As EventClass)

        If src Is Nothing Then Exit Sub

        Dim bins() As Byte = Nothing
        Try
            Global_Utils.SerializeObject(src, bins)
            If bins Is Nothing Then Exit Sub
            If bins.Length < 1 Then Exit Sub

            des = New EventClass

            Scheduler.Global_Utils.DeSerializeObject(bins, des)

            ' The copy must not share the source's evRef, so a new one is generated before the
            ' actions and triggers below are pointed at it; Last_Trigger_Time is reset to
            ' Date.MinValue.
            des.evRef = Scheduler.Global_Vars2.EventManager.GenEvRef()
            des.Name &= " - Copy"
            des.Last_Trigger_Time = Date.MinValue

            If des IsNot Nothing Then
                Dim Actions() As EvAct_BASE = des.GetEventActions()
                If Actions IsNot Nothing AndAlso Actions.Count > 0 Then
                    Dim OldActUID As Integer = -1
                    For Each Act As EvAct_BASE In Actions
                        Act.evRef = des.evRef
                        If Act.Action_Type = ACTION_TYPE.PLUGIN Then
                            Dim PlugAct As EvACT_PLUGIN = CType(Act, EvACT_PLUGIN)
                            OldActUID = PlugAct.mvarAI.UID
                            ' Each plug-in action gets a new UID and is registered with the event
                            ' manager. A status whose integer value is below 2 is only logged, and
                            ' the copy carries on.
                            PlugAct.mvarAI.UID = Scheduler.Global_Vars2.EventManager.GenActRef()
                            Dim ActStatus As clsEventManager.eTrigActRefStatus = Scheduler.Global_Vars2.EventManager.AddActRef(PlugAct)
                            If Convert.ToInt32(ActStatus) < 2 Then
                                Global_Utils.WriteMon(ELogType.Warning, "Event Copy", String.Format("Failed to add action reference to event {0}, Plug-In action.  Status is {1}", Global_Utils.EventName(PlugAct.evRef), ActStatus))
                            End If
                            If PlugAct.IsJUIPlugin() Then
                                Try
                                    Dim DataText As String = System.Text.Encoding.UTF8.GetString(PlugAct.mvarAI.DataIn)
                                    ' The lookarounds stop matches inside longer numbers. With
                                    ' source evRef 12 and old UID 3, "12-3" matches but "112-3"
                                    ' and "12-34" do not, and each match becomes, for example,
                                    ' "57-9" for new evRef 57 and UID 9.
                                    DataText = System.Text.RegularExpressions.Regex.Replace(DataText, String.Format("(?<!\d){0}(?!\d)", System.Text.RegularExpressions.Regex.Escape(String.Format("{0}-{1}", src.evRef, OldActUID))), String.Format("{0}-{1}", des.evRef, PlugAct.mvarAI.UID))
                                    PlugAct.mvarAI.DataIn = System.Text.Encoding.UTF8.GetBytes(DataText)
                                Catch ex As Exception
                                    Global_Utils.WriteMon(ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event actions - {1}", src.evRef, ex.Message))
                                End Try
                            End If
                        End If
                    Next
                End If

                ' Triggers and action conditions go into one list so both get the same evRef, UID
                ' and JUI token handling as the plug-in actions above.
                Dim TrigList As New List(Of EvTrig_BASE)
                Dim Conditions() As EvTrig_BASE = des.GetAllActionConditions()
                Dim OldTrigUID As Integer = -1
                If des.Triggers IsNot Nothing AndAlso des.Triggers.Count() > 0 Then
                    TrigList.AddRange(des.Triggers.GetAll())
                End If
                If Conditions IsNot Nothing AndAlso Conditions.Count > 0 Then
                    TrigList.AddRange(Conditions)
                End If

                For Each Trig As EvTrig_BASE In TrigList
                    Trig.evRef = des.evRef
                    If Trig.TriggerType = TRIGGER_TYPE.PLUGIN Then
                        Dim PlugTrig As EvTrig_PLUGIN = CType(Trig, EvTrig_PLUGIN)
                        OldTrigUID = PlugTrig.mvarTI.UID
                        PlugTrig.mvarTI.UID = Scheduler.Global_Vars2.EventManager.GenTrigRef()
                        Dim TrigStatus As clsEventManager.eTrigActRefStatus = Scheduler.Global_Vars2.EventManager.AddTrigRef(PlugTrig)
                        If Convert.ToInt32(TrigStatus) < 2 Then
                            Global_Utils.WriteMon(ELogType.Warning, "Event Copy", String.Format("Failed to add trigger reference to event {0}, Plug-In trigger.  Status is {1}", Global_Utils.EventName(PlugTrig.evRef), TrigStatus))
                        End If
                        If PlugTrig.IsJUIPlugin() Then
                            Try
                                Dim DataText As String = System.Text.Encoding.UTF8.GetString(PlugTrig.mvarTI.DataIn)
                                DataText = System.Text.RegularExpressions.Regex.Replace(DataText, String.Format("(?<!\d){0}(?!\d)", System.Text.RegularExpressions.Regex.Escape(String.Format("{0}-{1}", src.evRef, OldTrigUID))), String.Format("{0}-{1}", des.evRef, PlugTrig.mvarTI.UID))
                                PlugTrig.mvarTI.DataIn = System.Text.Encoding.UTF8.GetBytes(DataText)
                            Catch ex As Exception
                                Global_Utils.WriteMon(ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event triggers or conditions - {1}", src.evRef, ex.Message))
                            End Try
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' One catch covers the whole copy, so a failure partway leaves des assigned but only
            ' partly updated.
            Global_Utils.WriteMon("Warning", "Error in CopyEventClass: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same serialize-then-deserialize copy as CopyEventClass but changes no references or
    ''' names, so the copy keeps the source's identifiers.
    ''' </summary>
    Sub CopyDeviceClass(ByRef des As DeviceClass, ByRef src As DeviceClass)
        Dim bins() As Byte = Nothing
        If src Is Nothing Then Exit Sub

        Try
            Global_Utils.SerializeObject(src, bins)
            If bins Is Nothing Then Exit Sub
            If bins.Length < 1 Then Exit Sub
            des = New DeviceClass
            Scheduler.Global_Utils.DeSerializeObject(bins, des)
        Catch ex As Exception
            Global_Utils.WriteMon("Warning", "Error in CopyDeviceClass: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try


    End Sub


End Module
End Namespace
