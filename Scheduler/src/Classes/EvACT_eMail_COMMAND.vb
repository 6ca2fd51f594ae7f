' Holds the settings for an event action that flags emails which trigger its event to be checked
' for embedded commands. ActionConfigured finds the owning event through mvarevref and treats the
' action as configured only if that event has a POP mail trigger; it mirrors the result into the
' Misc bit field. BuildUI renders a checkbox, ProcessPostUI reads the posted form back into
' mvarEnabled, and FormatUI describes the current state. PutInCMD splits an already separated
' command path into a name and up to two locations.
Namespace Classes


	<Serializable()>
	Public Class EvACT_eMail_COMMAND
		Implements EvAct_BASE

		'used to look up the action this object
		Public mvarevref As Integer	'holds the evref to look up the trigger

		'PRIVATE VARS
		Private mvaraction_order As Integer
		Private mvarTriggerGroupID As Short
		Private mvar_aMisc As UInteger
		Private mvarActionAdvanced As Boolean

		Public mvarEnabled As Boolean = False
		Private mvarMessage As String = ""
		<Newtonsoft.Json.JsonIgnore()>
		Public Property UIMessage As String Implements EvAct_BASE.UIMessage
			Get
				If (mvarMessage Is Nothing) Then
					mvarMessage = ""
				End If
				UIMessage = mvarMessage
			End Get
			Set(value As String)
				If (value Is Nothing) Then
					mvarMessage = ""
				Else
					mvarMessage = value
				End If
			End Set
		End Property

		''' <summary>
		''' Typed as Object so the UI layer can pass any value; CBool turns Nothing into False and
		''' throws on strings it cannot convert.
		''' </summary>
		Public Property Enabled As Object
			Get
				Return mvarEnabled
			End Get
			Set(value As Object)
				mvarEnabled = CBool(value)
			End Set
		End Property

		Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
			Get
				ActionName = "Run Commands from a Received Email"
			End Get
		End Property

		Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
			'returns TRUE if the misc variable contains the evActMisc enum
			If mvar_aMisc And CheckMisc Then
				MiscCheck = True
			Else
				MiscCheck = False
			End If
		End Function

		Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
			' Or sets the flag's bits and leaves all others untouched, so calling it twice changes
			' nothing more.
			mvar_aMisc = mvar_aMisc Or Misc
		End Sub

		Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
			mvar_aMisc = mvar_aMisc And Not Misc
		End Sub

		Public Property Misc As UInteger Implements EvAct_BASE.Misc
			'public property uses mvar_aMisc so we can use MiscCheck, MiscSet etc above
			'without causing a recursive loop
			Get
				Return mvar_aMisc
			End Get
			Set(ByVal value As UInteger)
				mvar_aMisc = value
			End Set
		End Property

		Public Property evRef As Integer Implements EvAct_BASE.evRef
			Get
				Return mvarevref
			End Get
			Set(ByVal value As Integer)
				mvarevref = value
			End Set
		End Property


		<System.ComponentModel.DefaultValue(0)>
		<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
		Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
			Get
				Return mvaraction_order
			End Get
			Set(ByVal value As Integer)
				mvaraction_order = value
			End Set
		End Property

		Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
			Get
				Return ACTION_TYPE.ACTION_EMAIL_COMMAND
			End Get
		End Property

		''' <summary>
		''' Reading this property has a side effect: it sets or clears ACTION_CONFIGURED in Misc, so
		''' Misc reflects the latest check.
		''' </summary>
		Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
			Get
				Dim bStatus As Boolean = False
				' An evref of zero or below skips the lookup and is reported as not configured.
				If (mvarevref > 0) Then
					Dim EV As EventClass = Nothing
					Try
						EV = Global_Vars2.EventManager.GetEvent(mvarevref)
					Catch ex As Exception
						EV = Nothing
					End Try
					If (EV IsNot Nothing) Then
						Dim trigs As List(Of EvTrig_BASE) = EV.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_POP_MAIL)
						If (trigs IsNot Nothing) Then
							If (trigs.Count > 0) Then
								bStatus = True
							End If
						End If
					End If
				End If
				If (bStatus = True) Then
					Misc_Set(evActMISC.ACTION_CONFIGURED)
				Else
					Misc_Clear(evActMISC.ACTION_CONFIGURED)
				End If
				Return bStatus
			End Get
		End Property


		''' <summary>
		''' Reads always return True and writes are discarded.
		''' </summary>
		Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
			Get
				Return True
			End Get
			Set(value As Boolean)
			End Set
		End Property


		Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
			Dim stb As New System.Text.StringBuilder
			Try
				' The control ID is "eMailProcess" plus sUnique; ProcessPostUI later decodes
				' posted keys back to the name "eMailProcess" and an ID that it compares with
				' ActionID.
				Dim chk As New clsJQuery.jqCheckBox("eMailProcess" & sUnique, "", "Events", True, True)
				chk.checked = mvarEnabled
				stb.Append(chk.Build() & " Process eMails that trigger this event for embedded commands.")
			Catch ex As Exception
				WriteMon("Error", "Exception in eMail Command/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in eMail Command/Build UI: " & ex.Message)
			End Try
			Return stb.ToString
		End Function

		Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
			' Empty input changes nothing; the return value is empty on success and carries error
			' text only when an exception occurs.
			If (StringIsNullOrEmpty(Data)) Then Return ""
			Dim stb As New System.Text.StringBuilder
			Try
				Dim collection As System.Collections.Specialized.NameValueCollection
				collection = System.Web.HttpUtility.ParseQueryString(Data)
				If (collection IsNot Nothing) AndAlso (collection.Count > 0) Then
					For index As Integer = 0 To collection.Count - 1
						Dim sKey As String = collection.GetKey(index)
						Dim sValue As String = collection(sKey).Trim
						If (StringIsNullOrEmpty(sKey)) Then Continue For
						If sKey.Trim = "id" Then Continue For
						Dim uiCtrl As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
						If (uiCtrl.Decoded = True) Then
							' Posted fields that belong to other triggers or actions on the same
							' page are ignored.
							If (uiCtrl.TriggerORActionID <> ActionID) Then Continue For
							Select Case (uiCtrl.Name_or_ID)
								Case "eMailProcess"
									' The match ignores case, and any value other than "checked"
									' or "unchecked" leaves mvarEnabled as it was.
									If (sValue.Trim.ToLower = "checked") Then
										mvarEnabled = True
									ElseIf (sValue.Trim.ToLower = "unchecked") Then
										mvarEnabled = False
									End If
							End Select
						End If
					Next
				End If
			Catch ex As Exception
				WriteMon("Error", "Exception in eMail Command/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in eMail Command/Process Post UI: " & ex.Message)
			End Try
			Return stb.ToString
		End Function

		Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
			Return FormatUI()
		End Function

		Friend Overloads Function FormatUI() As String Implements EvAct_BASE.FormatUI
			Dim stb As New System.Text.StringBuilder
			Try
				If (mvarEnabled = True) Then
					stb.Append("eMails that trigger this event will be checked for embedded commands.")
				Else
					stb.Append("eMails that trigger this event will NOT be processed for embedded commands.")
				End If
			Catch ex As Exception
				WriteMon("Error", "Exception in eMail Command/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in eMail Command/Format UI: " & ex.Message)
			End Try
			Return stb.ToString
		End Function

		''' <summary>
		''' Nothing is assigned, so this returns the Boolean default, False.
		''' </summary>
		Public Function Handle() As Boolean
			'Handle() DOES NOT expect a return value from this event action
		End Function

		''' <summary>
		''' PutInCMD fills Name and the Location fields; Value is never set here.
		''' </summary>
		Private Structure Email_Command
			Public Location1 As String
			Public Location2 As String
			Public Name As String
			Public Value As String
		End Structure

		''' <summary>
		''' The last list item is always the Name, and earlier items fill Location1 then Location2
		''' in reverse, e.g. {"A","B","C"} gives Name "C", Location1 "B", Location2 "A". CMD is
		''' passed ByRef so the caller's structure is updated, and fields that are not assigned keep
		''' their previous values.
		''' </summary>
		Private Function PutInCMD(ByRef M As List(Of String), ByRef CMD As Email_Command) As Boolean
			If (M Is Nothing) Then Return False
			If (M.Count < 1) Then Return False
			Try
				Dim cnt As Integer = M.Count
				' A list with more than three items matches no case, so CMD is left unchanged but
				' the function still returns True.
				Select Case cnt
					Case 1
						CMD.Name = M(0)
					Case 2
						CMD.Name = M(1)
						CMD.Location1 = M(0)
					Case 3
						CMD.Name = M(2)
						CMD.Location1 = M(1)
						CMD.Location2 = M(0)
				End Select
			Catch ex As Exception
				WriteMon("Error", "Exception in eMail Command Handler/PutInCmd: " & ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			End Try
			Return True
		End Function

	End Class

End Namespace
