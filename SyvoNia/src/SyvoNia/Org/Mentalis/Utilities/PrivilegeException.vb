Imports System.Net.Sockets
Imports System.Security.Principal
Imports System.Security.AccessControl

Namespace SyvoNia.Org.Mentalis.Utilities
''' <summary>
''' Thrown when a securitysensitive operation is performed.
''' </summary>
Public Class PrivilegeException : Inherits Exception
	''' <summary>
	''' Creates and returns an exception with the specified message.
	''' </summary>
	Public Sub New(message As String)
		' Only the message is kept; no inner exception or error code is carried.
		MyBase.New(message)
	End Sub
	
End Class
End Namespace
