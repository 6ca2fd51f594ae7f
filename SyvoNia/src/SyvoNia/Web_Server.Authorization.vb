Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports Scheduler

Namespace SyvoNia
Partial Friend Class Web_Server

	Private Function ServerRead_is_local_add(
	  ByRef remoteIP As IPAddress,
	  ByRef localIP As IPAddress
	) As Boolean
		Try
			If gNoPW192 = True Then
				If SameSubnet(localIP.ToString, NetMask2IPPrefix(gHostSubnetMask),
					  remoteIP.ToString) Then
					Return True
				End If

				If gWebSubnets Is Nothing Then
					Return False
				End If

				If gWebSubnets.Trim = "" Then
					Return False
				End If

				Dim subparts() As String, i As Integer

				subparts = gWebSubnets.Split(Chr(44)) 'Using "," as delimiter, 
				'format as subnet,network prefix length e.g. 127.0.0.0,16
				For i = 0 To UBound(subparts)
					If subparts(i) <> "" Then
						Dim subpartsA As Array = FixSubnet(subparts(i))
						If SameSubnet(CStr(subpartsA(cFixSubnetEnums.cSubNet_const)),
							CInt(subpartsA(cFixSubnetEnums.cNetworkPrefix_const)), remoteIP.ToString) Then
							Return True
						End If
					End If
				Next i
			End If
		Catch ex As Exception
			WriteMon("Error", "Exception in local_add: " & ex.Message)
		End Try
		Return False
	End Function

	Private Sub ServerRead_GetCookies(ByRef state As StateObject)
		Dim line As String
		Dim i, j, k As Short
		Dim v As String = ""
		Dim n As String = ""
		Dim s As String = ""
		Dim icount As Integer
		Dim CookieParts() As String

		Try

			If Not state.hdrs Is Nothing Then
				If state.hdrs.Count > 0 Then
					ReDim gCookiePairs(state.hdrs.Count)
					icount = 0
					For Each line In state.hdrs
						If InStr(1, UCase(line), "COOKIE") <> 0 Then
							i = InStr(1, line, ":")
							If i Then
								v = Mid(line, i + 1) 'start the value
								CookieParts = Split(v, ";")
								For j = 0 To UBound(CookieParts)
									If CookieParts(j) <> "" Then
										v = CookieParts(j)
										i = InStr(1, v, "=")
										If i Then
											n = Mid(v, 1, i - 1).Trim 'get the name (key)
											s = Mid(v, i + 1).Trim 'get the value
											k = UBound(gCookiePairs, 1)
											If k < icount Then
												ReDim Preserve gCookiePairs(k + 20)
											End If
											gCookiePairs(icount).Name = n
											gCookiePairs(icount).Value = s
											icount = icount + 1
										End If
									End If
								Next j
							End If
						End If
					Next line
					If icount > 0 Then ReDim Preserve gCookiePairs(icount - 1)
				End If
			End If
		Catch ex As Exception
			WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message)
		End Try
	End Sub

	Function GetHeaderByName(
	  ByRef state As StateObject,
	  header As String
	) As String
		Try
			If Not state.hdrs Is Nothing Then
				For Each line As String In state.hdrs
					Dim parts = line.Split(New Char() {":"c}, 2)
					If parts(0).Trim.ToUpper = header.ToUpper Then
						Return parts(1).Trim
					End If
				Next line
			End If
		Catch
		End Try
		Return Nothing
	End Function

	Function GetCookieByName(
	  ByRef state As StateObject,
	  cookie As String
	) As String
		Dim line As String
		Dim i, j As Short
		Dim v As String = ""
		Dim n As String = ""
		Dim s As String = ""

		Try

			If Not state.hdrs Is Nothing Then
				If state.hdrs.Count > 0 Then
					For Each line In state.hdrs
						If InStr(1, UCase(line), "COOKIE") <> 0 Then
							i = InStr(1, line, ":")
							If i Then
								v = Mid(line, i + 1) 'start the value
								Dim CookieParts() As String = Split(v, ";")
								For j = 0 To UBound(CookieParts)
									If CookieParts(j) <> "" Then
										v = CookieParts(j)
										i = InStr(1, v, "=")
										If i Then
											n = Mid(v, 1, i - 1).Trim 'get the name (key)
											s = Mid(v, i + 1).Trim 'get the value
											If n.ToLower = cookie.ToLower Then
												Return s
											End If
										End If
									End If
								Next j
							End If
						End If
					Next line
				End If
			End If
		Catch ex As Exception
			WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message)
		End Try
		Return ""
	End Function

	Private Function CheckLoggedIn(user As String) As Boolean
		Try
			SyncLock gSessions.SyncRoot
				For Each myDictionaryEntry As DictionaryEntry In gSessions
					If CType(myDictionaryEntry.Value, session_entry).user = user Then Return True
				Next
			End SyncLock
		Catch
		End Try
		Return False
	End Function

	Private Function CheckUserTimedOut(user As String) As Boolean
		'returns true if user has timed out (inactivity)
		If Not gInactivityLogin Then Return False ' not checking inactivity logins at this time
		Dim se As session_entry
		SyncLock gSessions.SyncRoot
			For Each myDictionaryEntry As DictionaryEntry In gSessions
				se = CType(myDictionaryEntry.Value, session_entry)
				If se.user = user Then
					'    Check the current inactivity interval
					If DateDiff(DateInterval.Minute, se.login_time, System.DateTime.Now) > 10 Then
						'    Time has expired, send login request
						se.login_time = System.DateTime.Now
						Return True
					End If
				End If
			Next
		End SyncLock
		Return False
	End Function

	Private Sub ServerRead_GetAuthorization(
	  ByRef state As StateObject,
	  ByRef authorized As Boolean,
	  ByRef local_add As Boolean,
	  ByRef ip As IPAddress
	)
		Dim s As String
		Dim i As Integer
		Dim text() As String
		Dim bytes() As Byte

		Try

			For Each s In state.hdrs
				If InStr(1, UCase(s), "AUTHORIZATION") Then
					If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: Found Authorization Header")
					i = InStr(1, UCase(s), "BASIC")

					If i Then
						If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: Found BASIC Authorization, Checking User and Pass")

						' Make a conversion
						bytes = Convert.FromBase64String(Mid(s, i + 6).Trim)

						' verify password
						text = Split(Encoding.Default.GetString(bytes, 0, bytes.Length), ":", 2)

						If CheckUser(text(0), text(1)) Then
							If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Checking Timeout")

							If CheckUserTimedOut(text(0).ToLower) Then
								If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Timeout invoked, displaying LOGIN prompt.")
								gLcnt += 1
							Else
								If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Not Timed Out")
								authorized = True
								gLastLoggedInUser = text(0).ToLower
								SetCurrentUserObj(gLastLoggedInUser)
								If (InStr(1, state.hdrs(1), "GET") <> 0 Or InStr(1, state.hdrs(1), "HEAD") <> 0) AndAlso (gWebSvrLogLoginsEnabled And Not local_add) AndAlso (Not CheckLoggedIn(text(0).ToLower) Or ip.ToString <> glastiplogin) Then
									WriteMon("Web Server", "Web Server authorized login successful from: " & ip.ToString & " User: " & gLastLoggedInUser)
								End If
								' we have a login
								LoginUser(text(0).ToLower, gLcnt)
								If state.MYHSClientID = 0 Then
									glastiplogin = ip.ToString
								Else
									glastiplogin = gHostIP
								End If
							End If
							state.UserName = text(0).ToLower
							state.UserRights = gCurrentUserObj.Rights
							Exit Sub
						Else : If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: User/Pass INVALID")
							If local_add Then
								If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Authorization: User/Pass INVALID, authorized by Local Subnet")
							Else
								authorized = False
								gLastLoggedInUser = ""
								If gWebSvrLogLoginsEnabled Then
									WriteMon("Web Server", "Web Server login failed from: " & ip.ToString & " User: " & text(0))
								End If
							End If
							Exit Sub

						End If
					End If
				End If
			Next s
		Catch ex As Exception
			authorized = False
			gLastLoggedInUser = ""
			If gWebSvrLogLoginsEnabled Then
				Dim u As String = ""
				Try : u = text(0) : Catch : End Try
				WriteMon("Web Server", "Web Server login failed due to bad user/pass format, from: " & ip.ToString & " User: " & u)
			End If
		End Try
	End Sub

	Private Sub ServerRead_SetLocalUser(
	  ByRef state As StateObject,
	  ByRef authorized As Boolean,
	  ByRef local_add As Boolean,
	  ByRef ip As String
	)
		'If client was non-local in GetAuthorization, but they are truly local, then set gLastLoggedInUser to TheLocalUser and mark them authorized
		'Use this to provide login-free access for true local clients
		'Note: True local clients are sharing gCurrentUserObj in procedures like Create Event so it must be set correctly
		Try
			If gCurrentUserObj Is Nothing Then gCurrentUserObj = New Users
			If gCurrentUserObj.username Is Nothing Then gCurrentUserObj.username = ""
			state.UserName = gCurrentUserObj.username
			state.UserRights = gCurrentUserObj.Rights
			Dim username As String = ""
			Dim pw As String = ""
			If CheckUser(username, pw) Or local_add Then
				authorized = True
				gLastLoggedInUser = GetLocalUser()
				SetCurrentUserObj(gLastLoggedInUser)
				state.UserName = gCurrentUserObj.username
				state.UserRights = gCurrentUserObj.Rights
				If gWebSvrLogLoginsEnabled And (Not CheckLoggedIn(gLastLoggedInUser) Or ip <> glastiplogin) Then
					If gLogLocalLogins Then
						If Not CheckLoggedIn(gLastLoggedInUser) Then
							WriteMon("Web Server", "Web Server authorized local login successful from: " & ip & " User: " & gLastLoggedInUser)
						End If
					End If
				End If
				LoginUser(gLastLoggedInUser, gLcnt)
				glastiplogin = ip
				gForceLoginPrompt = True
			End If
		Catch ex As Exception
			WriteMon("Error", "Error setting local user for client at " & ip.ToString & " :" & ex.Message)
		End Try
	End Sub

End Class
End Namespace
