' Keeps a serializable, thread-locked collection of objects addressed by a text key, stored in a
' SortedList that is created on first write or lookup. Keys are trimmed and lowercased on every
' add, remove and lookup, so callers may pass any case or surrounding spaces. Entries can be read
' by key or by their position in sorted key order. Every public member reports failure through a
' False, Nothing or empty-string result rather than an exception.
Option Explicit On
Option Strict Off

Imports System.Runtime.Serialization.Formatters.Binary
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class clsDBStore


    ''' <summary>
    ''' Stays Nothing until CheckNamed runs; NamedCount and GetNamedKeys read it without creating
    ''' it.
    ''' </summary>
    Dim Ncol As SortedList = Nothing

    Public ReadOnly Property Version As Single
        Get
            Return 1.0
        End Get
    End Property

    Private Sub CheckNamed()
        ' Locks the instance because the list may not exist yet, so two first callers cannot each
        ' create a list and lose one's entries.
        SyncLock Me
            If Me.Ncol Is Nothing Then Ncol = New SortedList
        End SyncLock
    End Sub
    Public Function NamedCount() As Integer
        If Ncol Is Nothing Then
            NamedCount = 0
        Else
            NamedCount = Ncol.Count
        End If
    End Function
    Public Function AddNamed(ByVal Key As String, ByVal Obj As Object) As Boolean
        Try
            If Key Is Nothing Then Return False
            If String.IsNullOrEmpty(Key.Trim) Then Return False
            If Obj Is Nothing Then Return False
            CheckNamed()
            SyncLock Ncol.SyncRoot
                Try
                    ' An existing key is never replaced; because keys are normalised, adding "Job
                    ' " after "job" returns False.
                    If Ncol.ContainsKey(Key.Trim.ToLower) Then Return False
                    SyncLock Ncol.SyncRoot
                        Ncol.Add(Key.Trim.ToLower, Obj)
                    End SyncLock
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function RemoveNamed(ByVal Key As String) As Boolean
        Try
            If Key Is Nothing Then Return False
            If String.IsNullOrEmpty(Key.Trim) Then Return False
            CheckNamed()
            Try
                SyncLock Ncol.SyncRoot
                    If Not Ncol.ContainsKey(Key.Trim.ToLower) Then Return False
                    Ncol.Remove(Key.Trim.ToLower)
                End SyncLock
                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetNamed(ByVal Key As String) As Object
        Try
            If Key Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(Key.Trim) Then Return Nothing
            CheckNamed()
            SyncLock Ncol.SyncRoot
                If Not Ncol.ContainsKey(Key.Trim.ToLower) Then Return Nothing
                Return Ncol.Item(Key.Trim.ToLower)
            End SyncLock
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Index follows sorted key order, so with keys "b" and "a", index 0 gives the object stored
    ''' under "a"; positions shift after any add or remove.
    ''' </summary>
    Public Function GetNamed(ByVal Index As Integer) As Object
        Try
            If Index < 0 Then
                Return Nothing
            End If
            CheckNamed()
            SyncLock Ncol.SyncRoot
                If Index > Ncol.Count - 1 Then Return Nothing
                Return Ncol.GetByIndex(Index)
            End SyncLock
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetNamedKey(ByVal Index As Integer) As String
        Try
            If Index < 0 Then Return ""

            CheckNamed()
            SyncLock Ncol.SyncRoot
                ' AddNamed rejects blank keys, so an empty result here only means the index was
                ' out of range.
                If Index > Ncol.Count - 1 Then Return ""
                Return Ncol.GetKey(Index).ToString
            End SyncLock
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function GetNamedKeys() As String()
        Try
            ' Returns Nothing if the list was never created, but an empty array once any other
            ' member has created it.
            If Ncol Is Nothing Then Return Nothing
            Dim keys As IList
            Dim keyList As List(Of String)
            SyncLock Ncol.SyncRoot
                keys = Ncol.GetKeyList
                keyList = New List(Of String)()
                For i As Integer = 0 To keys.Count - 1
                    keyList.Add(keys(i).ToString)
                Next
            End SyncLock
            Return keyList.ToArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Sub ClearAllNamed(ByVal Confirm As Boolean)
        ' Passing False leaves every entry untouched.
        If Confirm = False Then Exit Sub
        Try
            CheckNamed()
            SyncLock Ncol.SyncRoot
                Ncol.Clear()
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

End Class
