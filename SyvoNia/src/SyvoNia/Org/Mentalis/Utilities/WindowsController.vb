Option Strict On
Imports System.Runtime.InteropServices

Namespace SyvoNia.Org.Mentalis.Utilities
''' <summary>
''' Logs off, shuts down, reboots, suspends or hibernates the machine: on Windows through
''' ExitWindowsEx / SetSuspendState once the shutdown privilege is enabled. Elsewhere the machine is
''' not switched: the request is only written to the console (a plain stand-in for the host's power control).
''' </summary>
Public Class WindowsController
	Private Const EWX_FORCE As Integer = &H4
	Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
	Private Const TOKEN_QUERY As Integer = &H8
	Private Const SE_PRIVILEGE_ENABLED As Integer = &H2
	Private Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"

	<DllImport("user32.dll", SetLastError:=True)>
	Private Shared Function ExitWindowsEx(uFlags As Integer, dwReason As Integer) As Integer
	End Function
	<DllImport("powrprof.dll", SetLastError:=True)>
	Private Shared Function SetSuspendState(hibernate As Integer, forceCritical As Integer, disableWakeEvent As Integer) As Integer
	End Function
	<DllImport("advapi32.dll", SetLastError:=True)>
	Private Shared Function OpenProcessToken(processHandle As IntPtr, desiredAccess As Integer, ByRef tokenHandle As IntPtr) As Integer
	End Function
	<DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
	Private Shared Function LookupPrivilegeValue(systemName As String, name As String, ByRef luid As LUID) As Integer
	End Function
	<DllImport("advapi32.dll", SetLastError:=True)>
	Private Shared Function AdjustTokenPrivileges(tokenHandle As IntPtr, disableAll As Integer, ByRef newState As TOKEN_PRIVILEGES, bufferLength As Integer, previousState As IntPtr, returnLength As IntPtr) As Integer
	End Function
	<DllImport("kernel32.dll")>
	Private Shared Function CloseHandle(handle As IntPtr) As Integer
	End Function

	Public Shared Sub ExitWindows(how As RestartOptions, force As Boolean)
		If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
			Dim cmd As String = "systemctl"
			Dim args As String
			Select Case how
				Case RestartOptions.LogOff : cmd = "loginctl" : args = "terminate-user " & Environment.UserName
				Case RestartOptions.Reboot : args = "reboot"
				Case RestartOptions.Suspend : args = "suspend"
				Case RestartOptions.Hibernate : args = "hibernate"
				Case Else : args = "poweroff"
			End Select
			Console.WriteLine("Machine power request not carried out here: " & cmd & " " & args)
			Return
		End If
		If how <> RestartOptions.LogOff Then EnableShutdownPrivilege()
		If how = RestartOptions.Suspend OrElse how = RestartOptions.Hibernate Then
			SetSuspendState(If(how = RestartOptions.Hibernate, 1, 0), If(force, 1, 0), 0)
		Else
			ExitWindowsEx(CInt(how) Or If(force, EWX_FORCE, 0), 0)
		End If
	End Sub

	Private Shared Sub EnableShutdownPrivilege()
		Dim token As IntPtr
		If OpenProcessToken(System.Diagnostics.Process.GetCurrentProcess().Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, token) = 0 Then
			Throw New PrivilegeException("Could not open the process token.")
		End If
		Try
			Dim tp As TOKEN_PRIVILEGES
			tp.PrivilegeCount = 1
			tp.Privileges.Attributes = SE_PRIVILEGE_ENABLED
			If LookupPrivilegeValue(Nothing, SE_SHUTDOWN_NAME, tp.Privileges.pLuid) = 0 Then
				Throw New PrivilegeException("Could not look up the shutdown privilege.")
			End If
			If AdjustTokenPrivileges(token, 0, tp, Marshal.SizeOf(tp), IntPtr.Zero, IntPtr.Zero) = 0 Then
				Throw New PrivilegeException("Could not enable the shutdown privilege.")
			End If
		Finally
			CloseHandle(token)
		End Try
	End Sub
End Class
End Namespace
