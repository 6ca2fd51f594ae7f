' Holds one e-mail message's sender, recipient, subject, date, plain and HTML bodies, identifiers
' and a handled flag, with no behavior of its own.
Imports System.Net.Mail
Imports Scheduler.Utility

Public Class eMailEntry

    Public handled As Boolean
    Public mBody As String = ""
    Public mBodyHTML As String = ""
    Public mDate As String = ""
    Public mIndex As Integer
    Public mSubject As String = ""
    Public mFrom As String = ""
    Public mTo As String = ""
    Public id As String = ""
    Public UID As String = ""
    Public server_index As Integer
End Class
