' Declares English number words as an enumeration whose members carry their numeric values,
' covering zero to twenty, the tens, and the scale words hundred, thousand, million and billion.
Imports System.Data.SQLite
Imports System.Management
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Web
Imports System.Windows.Forms
Imports HomeSeerAPI
Imports Scheduler
Imports Microsoft.Win32
Imports System.Data.Common

Namespace SyvoNia
Partial Module VR_Utilities


	''' <summary>
	''' Only these words have members, so a compound such as 21 is not a single member and has to be
	''' built from twenty plus one.
	''' </summary>
	Public Enum eNumber
		zero = 0
		one = 1
		two = 2
		three = 3
		four = 4
		five = 5
		six = 6
		seven = 7
		eight = 8
		nine = 9
		ten = 10
		eleven = 11
		twelve = 12
		thirteen = 13
		fourteen = 14
		fifteen = 15
		sixteen = 16
		seventeen = 17
		eighteen = 18
		nineteen = 19
		twenty = 20
		thirty = 30
		forty = 40
		fifty = 50
		sixty = 60
		seventy = 70
		eighty = 80
		ninety = 90
		hundred = 100
		thousand = 1000
		million = 1000000
		billion = 1000000000
	End Enum


End Module
End Namespace
