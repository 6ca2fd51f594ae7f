' Holds the fields of one email (recipients, copy lists, sender, subject, body and an attachment
' path) as a serializable value object. Each property reads and writes its own backing field with
' no checks.
Namespace SyvoNia
<System.Serializable()> Friend Class emailinfo
	Private mvaraddr_to As String = ""
	''' <summary>
	''' Unlike the other fields, the sender has no initial value and stays Nothing until it is set.
	''' </summary>
	Private mvaraddr_from As String
	Private mvarsubject As String = ""
	Private mvarbody As String = ""
	Private mvarfile As String = ""
	Private mvarmcc As String = ""
	Private mvarmbcc As String = ""

	Public Property mbcc() As String
		Get
			' The getters assign to the property name, which VB uses as the return value.
			mbcc = mvarmbcc
		End Get
		Set(value As String)
			mvarmbcc = value
		End Set
	End Property

	Public Property mcc() As String
		Get
			mcc = mvarmcc
		End Get
		Set(value As String)
			mvarmcc = value
		End Set
	End Property


	Public Property file() As String
		Get
			file = mvarfile
		End Get
		Set(value As String)
			mvarfile = value
		End Set
	End Property


	Public Property body() As String
		Get
			body = mvarbody
		End Get
		Set(value As String)
			mvarbody = value
		End Set
	End Property


	Public Property subject() As String
		Get
			subject = mvarsubject
		End Get
		Set(value As String)
			mvarsubject = value
		End Set
	End Property


	Public Property addr_from() As String
		Get
			addr_from = mvaraddr_from
		End Get
		Set(value As String)
			mvaraddr_from = value
		End Set
	End Property


	Public Property addr_to() As String
		Get
			addr_to = mvaraddr_to
		End Get
		Set(value As String)
			mvaraddr_to = value
		End Set
	End Property
End Class
End Namespace
