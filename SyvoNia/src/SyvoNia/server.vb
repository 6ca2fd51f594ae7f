Option Strict Off
Option Explicit On


Namespace SyvoNia
<Runtime.InteropServices.ComVisible(True)>
Public Class Server

	''' <summary>
	''' Backing field for ScriptTimeout; it is stored and returned with no range check or other use
	''' here.
	''' </summary>
	Private mvarScriptTimeout As Short
	
	Public Sub URLEncode(ByRef stringval As String)
		
	End Sub
	
	Public Sub Transfer(ByRef Path As String)

	End Sub
	
	Public Function MapPath(ByRef Path As String) As String
        ' Only the exact string "." is mapped to the HTML folder; every other path, relative or
        ' not, is returned as given.
        If Path = "." Then
            MapPath = Scheduler.Global_Vars2.gExePath & "\html" ' always map relative to the HTML folder, not the bin folder
        Else
            MapPath = Path
        End If

	End Function
	
	Public Function HTMLEncode(ByRef stringval As String) As String
        ' The input is returned unchanged, so no characters are escaped.
        HTMLEncode = stringval


    End Function
	
	Public Sub GetLastError()
		
	End Sub
	
	Public Sub Execute(ByRef Path As String)
		
	End Sub
	
	Public Property ScriptTimeout() As Short
		Get
            ScriptTimeout = mvarScriptTimeout
		End Get
		Set(ByVal Value As Short)
            mvarScriptTimeout = Value
		End Set
    End Property

End Class
End Namespace
