' Defines restart choices and sequential, byte-packed structures whose field order sets their
' memory layout for passing privilege data to native code.
Option Strict On
Imports System.Runtime.InteropServices
Namespace SyvoNia.Org.Mentalis.Utilities
	Public Enum RestartOptions
		LogOff = &H0
		PowerOff = &H8
		Reboot = &H2
		ShutDown = &H1
		''' <summary>
		''' Suspend and Hibernate take negative values, so they can never equal the non-negative
		''' values above.
		''' </summary>
		Suspend = -1
		Hibernate = -2
	End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Structure LUID
        Public LowPart As Integer
        Public HighPart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Structure LUID_AND_ATTRIBUTES
        Public pLuid As LUID
        Public Attributes As Integer
    End Structure
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        ''' <summary>
        ''' The single inline entry gives the structure room for exactly one privilege.
        ''' </summary>
        Public Privileges As LUID_AND_ATTRIBUTES
    End Structure

End Namespace
