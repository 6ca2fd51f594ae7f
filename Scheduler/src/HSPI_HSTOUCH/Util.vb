Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Web
Imports System.String
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports System.Reflection
Imports System.Runtime.Serialization

Namespace HSPI_HSTOUCH


    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Module Util

        Public instance As String = ""

        Public sWebPage As String

        Public HSUsers As New SortedList

        Public Enum UserRight

            User_Guest = 1
            User_Admin = 2
            User_Local = 4
            User_Normal = 8

            User_Guest_Local = 5
            User_Admin_Local = 6
            User_Normal_Local = 12

            User_Invalid = -1

        End Enum

        ' capabilities constants
        Public Const CA_IR = 2    ' if your plug-in supports IR (needs to set codes)
        Public Const CA_IO = 4    ' if your plug-in does general IO
        Public Const CA_SEC = 8   ' if your plug-in will be responsible for sending email/pager/SMS
        Public Const CA_THERM = 16 ' if your plug-in supports thermostat control
        Public Const CA_MUSIC = 32 ' if your plug-in supports music 
        Public Const CA_V2API = 128 ' if your plug-in plans on using version 2.0 of HSPI_BASE



        <Serializable()>
        Public Class hsCollection
            Inherits Dictionary(Of String, Object)

            Private KeyIndex As New Collection

            Public Sub New()
            End Sub

            Protected Sub New(info As SerializationInfo, context As StreamingContext)
                MyBase.New(info, context)
            End Sub

            Public Overrides Sub OnDeserialization(sender As Object)
                MyBase.OnDeserialization(sender)
                KeyIndex = New Collection
                For Each k As String In MyBase.Keys
                    KeyIndex.Add(k, k)
                Next
            End Sub

            Public Sub Add(value As Object, Key As String)
                If Not ContainsKey(Key) Then
                    MyBase.Add(Key, value)
                    KeyIndex.Add(Key, Key)
                Else
                    MyBase.Item(Key) = value
                End If
            End Sub

            Public Sub Remove(Key As String)
                On Error Resume Next
                MyBase.Remove(Key)
                KeyIndex.Remove(Key)
            End Sub

            Public Sub Remove(Index As Integer)
                MyBase.Remove(CStr(KeyIndex(Index)))
                KeyIndex.Remove(Index)
            End Sub

            Public Property Item(index As Integer) As Object
                Get
                    Return MyBase.Item(CStr(KeyIndex(index)))
                End Get
                Set(value As Object)
                    MyBase.Item(CStr(KeyIndex(index))) = value
                End Set
            End Property

            Public Property Item(Key As String) As Object
                Get
                    On Error Resume Next
                    Return MyBase.Item(Key)
                End Get
                Set(value As Object)
                    If Not ContainsKey(Key) Then
                        Add(value, Key)
                    Else
                        MyBase.Item(Key) = value
                    End If
                End Set
            End Property

            Default Public Overloads ReadOnly Property Keys(index As Integer) As Object
                Get
                    Dim i As Integer
                    Dim Key As String = Nothing
                    For Each Key In MyBase.Keys
                        If i = index Then
                            Exit For
                        Else
                            i += 1
                        End If
                    Next
                    Return Key
                End Get
            End Property

        End Class

        <Serializable()>
        Public Class action
            Inherits hsCollection

            Public Sub New()
            End Sub

            Protected Sub New(info As SerializationInfo, context As StreamingContext)
                MyBase.New(info, context)
            End Sub

        End Class

        Public Function GetUserRight(ByVal sUser As String) As UserRight

            Dim sUsers() As String = Nothing
            Dim UserInfo As String = ""
            Dim u As Short

            Dim user As New HSUser

            Try
                sUsers = Microsoft.VisualBasic.Strings.Split(GetUsers(), ",")
                u = CShort(UBound(sUsers))
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error (1) processing HomeSeer users: " & ex.Message, "", 0, "HomeSeer", 0, True)
                user.Rights = UserRight.User_Invalid
                Return user.Rights
            End Try
            Dim i As Short
            Try
                HSUsers.Clear()
                For i = 0 To u
                    Dim sName As String
                    Dim rights As Short
                    UserInfo = sUsers(i)
                    Dim s() As String = Microsoft.VisualBasic.Strings.Split(UserInfo, "|")
                    sName = s(0).Trim.ToUpper
                    rights = CShort(Val(s(1).Trim))
                    Dim o As New HSUser()
                    o.UserName = sName
                    o.Rights = CType(rights, UserRight)
                    Try
                        HSUsers.Add(sName, o)
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error (2) processing HomeSeer users: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            For Each de As DictionaryEntry In HSUsers
                user = CType(de.Value, HSUser)
                If user.UserName = sUser.Trim.ToUpper Then
                    Return user.Rights
                End If
            Next

            Return UserRight.User_Invalid

        End Function

        Public Class HSUser
            Public UserName As String
            Public Rights As UserRight
        End Class

        ' error constants
        Public Const ERR_NONE = 0
        Public Const ERR_SEND = 1
        Public Const ERR_INIT = 2

        Public Function UrlDecode(ByRef sEncoded As String) As String
            ' decodes a url encoded string
            On Error Resume Next
            Dim i As Integer
            Dim stmp As String = sEncoded
            If sEncoded = "" Then
                UrlDecode = stmp
                Exit Function
            End If
            i = 1
            Do
                i = InStr(i, sEncoded, "+")
                If i = 0 Then Exit Do
                Mid$(sEncoded, i, 1) = " "
                i = i + 1
            Loop
            i = 1
            Do
                i = InStr(i, sEncoded, "%")
                If i = 0 Then Exit Do
                Dim bytes As New List(Of Byte)
                Dim j As Integer = i
                Do While Mid$(sEncoded, j, 1) = "%"
                    bytes.Add(CByte(CType("&H" & Mid$(sEncoded, j + 1, 2), Integer)))
                    j = j + 3
                Loop
                Dim sDec As String = ""
                For Each b As Byte In bytes
                    sDec &= Chr(b)
                Next
                sDec = New System.Text.UTF8Encoding(False, True).GetString(bytes.ToArray())
                sEncoded = Left$(sEncoded, i - 1) & sDec & Mid$(sEncoded, j)
                i = i + Len(sDec)
            Loop
            UrlDecode = sEncoded

        End Function


        Public Function DeSerializeObjectHST(ByRef bteIn() As Byte, ByRef ObjOut As Object, Optional source As String = "") As Boolean

            If bteIn Is Nothing Then Return False
            If bteIn.Length < 1 Then Return False
            If ObjOut Is Nothing Then Return False
            Dim mStream As System.IO.MemoryStream
            Dim x As Object

            Dim bFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            Try
                x = ObjOut.GetType
                ObjOut = Nothing
                mStream = New System.IO.MemoryStream(bteIn)
                Dim obj As Object = bFormatter.Deserialize(mStream)
                If obj Is Nothing Then Return False
                x = obj.GetType
                ObjOut = obj
                If ObjOut Is Nothing Then Return False

                Return True
            Catch ix As InvalidCastException
                Return False
            Catch ex As Exception
                If ObjOut Is Nothing Then
                    WriteMon("Error", "DeSerializing object (byte): " & ex.Message & " Source=" & source, "", 0, "HomeSeer", 0, True)
                Else
                    WriteMon("Error", "DeSerializing object (byte) to " & ObjOut.GetType().ToString & ": " & ex.Message & " Source=" & source, "", 0, "HomeSeer", 0, True)
                End If
                Return False
            End Try
        End Function


    End Module
End Namespace
