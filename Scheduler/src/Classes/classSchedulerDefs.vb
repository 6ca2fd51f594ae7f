Imports System.Net.Sockets
Imports System.Web
Imports System.String
Imports HomeSeerAPI
Imports Newtonsoft.Json
Namespace Classes

    <Serializable()>
    Public Class MySortedListWDupes
        Private mvarList As SortedList(Of MySortedKeysWDupes, DeviceClass)

        Public Sub Add(Key As String, ByRef Value As DeviceClass)
            Try
                mvarList.Add(New MySortedKeysWDupes(Key), Value)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Clear()
            mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
        End Sub

        Public Function Count() As Integer
            If mvarList Is Nothing Then Return 0
            Return mvarList.Count
        End Function

        Public Function CountMinusOne() As Integer
            If mvarList Is Nothing Then Return 0
            Return mvarList.Count - 1
        End Function

        Public Function GetByIndex(Index As Integer) As DeviceClass
            If Index < 0 Then Return Nothing
            If mvarList Is Nothing Then Return Nothing
            If Index > mvarList.Count - 1 Then Return Nothing
            Try
                Return mvarList.Values(Index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Sub New()
            mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
        End Sub

        <Serializable()>
        Private Class MySortedKeysWDupes
            Implements IComparable(Of MySortedKeysWDupes)

            Protected m_value As String = ""

            Public Overloads Function CompareTo(other As MySortedKeysWDupes) As Integer Implements IComparable(Of MySortedKeysWDupes).CompareTo
                If other Is Nothing Then Return 1

                If other.m_value.ToLower = m_value.ToLower Then Return -1

                Dim rslt As Integer
                Try
                    rslt = StringLogicalComparer.Compare(m_value, other.m_value)
                Catch ex As Exception

                End Try
                Return rslt
            End Function


            Public ReadOnly Property Key As String
                Get
                    Return m_value
                End Get
            End Property

            Sub New(Key As String)
                If Key Is Nothing Then Key = ""
                m_value = Key
            End Sub

        End Class


    End Class

    <Serializable()> Public Class IR_Signal
        Public IR_Interface As String = ""
        Public IR_Location As Integer = -1  ' the Zone of the IR interface for this device.
        Public IR_Device As String = ""
        Public IR_Button As String = ""
        Public IR_Default_Zone As Integer = -1  ' -1 means answer all zones if no zone is specified in the trigger. Otherwise, this needs to be in the range of 1 - 4.
        Private mvarData() As Byte  '  leave this as an array of bytes so we can later extend beyond just IR codes
        '  if needed

        Public Property DataString As String
            Get
                If mvarData Is Nothing Then Return ""
                If mvarData.Length < 1 Then Return ""
                Return System.Text.Encoding.ASCII.GetString(mvarData)
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarData = Nothing
                    Exit Property
                End If
                If String.IsNullOrEmpty(Value.Trim) Then
                    mvarData = Nothing
                    Exit Property
                End If
                Dim byteData() As Byte
                byteData = System.Text.Encoding.ASCII.GetBytes(Value)
                mvarData = byteData
            End Set
        End Property

        Public Property DataBytes As Byte()
            Get
                Return mvarData
            End Get
            Set(ByVal Value As Byte())

                mvarData = Value
            End Set
        End Property

    End Class


    <Serializable()> Public Class IR_Zone
        Public IR_Interface As String = ""
        Public Zone As Integer = -1
        Public Zone_Name As String = ""
    End Class


    <Serializable()> Public Class clsSpeakerClientInfo
        Public Host As String = ""
        Public Instance As String = ""
        Public IPAddress As String = ""
        Public HSTouch As Boolean = False
    End Class

    <Serializable()> Public Class clsDHMS
        Public iDays As Short
        Public iHours As Short
        Public iMinutes As Short
        Public iSeconds As Short
    End Class

    <Serializable()> Public Class clsPair

        Private mvarName As String
        '  the name of the property/field for this
        '  value
        Private mvarValue As String
        '  the value of this property/field (non-array)

        Public Property Name() As String

            Get
                Name = mvarName
            End Get
            Set(ByVal Value As String)
                mvarName = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Value = mvarValue
            End Get
            Set(ByVal sNewValue As String)
                mvarValue = sNewValue
            End Set
        End Property

    End Class

    Public Class SecurityData
        Private col As SortedList

        Public Sub New()
            col = New SortedList
        End Sub

        Private so As PageSecurity

        Public Sub Add(ByVal PS As PageSecurity)
            If PS Is Nothing Then Exit Sub
            If PS.Page Is Nothing Then Exit Sub
            If PS.UserName Is Nothing Then Exit Sub
            If PS.Page.Trim = "" Then Exit Sub
            If PS.UserName.Trim = "" Then Exit Sub
            If PS.Access < 1 Or PS.Access > 6 Then Exit Sub

            If col.ContainsKey(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper) Then
                col.Remove(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper)
            End If
            col.Add(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper, PS)
        End Sub

        Public Sub Delete(ByVal page As String, ByVal user As String)
            If page Is Nothing Then Exit Sub
            If user Is Nothing Then Exit Sub
            If page.Trim = "" Then Exit Sub
            If user.Trim = "" Then Exit Sub
            If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
                col.Remove(page.Trim.ToUpper & "|" & user.Trim.ToUpper)
            End If
        End Sub

        Public Function GetAccess(ByVal page As String, ByVal user As String) As PageSecurity.PageAccess
            If page Is Nothing Then Return PageSecurity.PageAccess.Deny
            If user Is Nothing Then Return PageSecurity.PageAccess.Deny
            If page.Trim = "" Then Return PageSecurity.PageAccess.Deny
            If user.Trim = "" Then Return PageSecurity.PageAccess.Deny
            Dim PS As PageSecurity
            If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
                PS = CType(col.Item(page.Trim.ToUpper & "|" & user.Trim.ToUpper), PageSecurity)
            Else
                Return PageSecurity.PageAccess.Deny
            End If
            If PS Is Nothing Then
                Return PageSecurity.PageAccess.Deny
            Else
                Return PS.Access
            End If
        End Function

        Public Sub LoadSecurity(ByVal ConfigDirectory As String)
            Dim sConfig As String = ""
            If ConfigDirectory Is Nothing Then Exit Sub
            If ConfigDirectory.Trim = "" Then Exit Sub

            If ConfigDirectory.Trim.EndsWith("\") Then
                sConfig = ConfigDirectory.Trim
            Else
                sConfig = ConfigDirectory.Trim & "\"
            End If

            If My.Computer.FileSystem.FileExists(FixPath(sConfig & "Security.cfg")) Then

            End If

        End Sub

    End Class

    Public Class PageSecurity
        ' representation of a page access definition for a given user
        Public Page As String = ""
        Public Access As PageAccess = CType(0, PageAccess)    ' page access
        Public UserName As String = ""
        '  the username of this page access definition

        Public Enum PageAccess As Short
            Deny = 1
            '  the page is hidden from the user
            PromptNormal = 2
            '  the user will be prompted at the login
            '  page for user/password, but if user is
            '  HomeSeer Admin, user gets Full access and
            '  the policy defined in the USER_OVERRIDE case below
            '  (this is a failsafe to prevent lock-out)
            PromptAdmin = 3
            '  the user will be prompted at the login
            '  page for Administrator user/password, 
            '  but user gets Full access, 
            '  regardless of the USER_OVERRIDE case below
            '  (this is a failsafe to prevent lock-out)
            Allow = 4
            '  the user is allowed Full access (both read 
            '  and write control)
            AllowNormal = 5
            '  the user is allowed only a normal view (write
            '  control disabled)
            AllowAdmin = 6
            '  User_Override is a global setting for HomeSeer
            '   and globally over-rides the policy defined in the site map
            '  and allows only Administrator full access.
        End Enum

    End Class

    Public Class clsPlugInfo
        Public FileName As String
        '  such as HomeWorks.DLL
        Public PluginName As String
        Public Capabilities As Integer
        '  bit flag of what this plug-in can do
        Public AccessLevel As Integer
        '  1 = plug-in provides pages that can be accessed
        '  by normal users or guest users
        Public RegistrationStatus As String
        Public PlugVersion As String
        Public ProgID As String
        '  such as HomeWorks.Plugin
        Public HSCOMPort As Boolean = False
        '  True if this plug-in wants to be assigned
        '  a COM port by HS
        Public PortName As String = "COM1"
        '  the COM port that would be assigned
        Public SupportsMultipleInstances As Boolean
        Public SupportsMultipleInstancesSingleEXE As Boolean
        Public InstanceName As String = ""
        '  Name of Active HSPI
        Public HSOwned As Boolean
        Public ID As String = ""
        Public LastError As String = ""
    End Class

    Public Class clsNoLog
        ' represents criteria used to filter something from the log
        Public bNoLog As Boolean
        Public dteDate As Date
    End Class

    Public Class clsSortFields
        Public FieldName As String
        '  the name of the column on the view
        Public FieldLabel As String
        '  the human-readable name for the column on the view
        Public FieldNumber As Short
        '  the sort order
    End Class

    Public Class clsString
        Private m_arrString As New System.Text.StringBuilder
        Public Sub Reset()
            m_arrString.Length = 0
        End Sub
        Public Sub Empty()
            m_arrString.Length = 0
        End Sub
        Public ReadOnly Property value() As String
            Get
                Return m_arrString.ToString
            End Get
        End Property
        Public Sub Add(ByVal strValue As String)
            m_arrString.Append(strValue)
        End Sub
    End Class

    Public Class HandleTimeEventQ
        Friend ev As EventClass
        Public Reason As String
        Public ref_time As Date
        Public host As String
        Public voice_command As String
    End Class

    Public Class HSThreadInfo
        Public ThreadType As String = ""
        Public ThreadName As String = ""
        Public ThreadDate As System.DateTime
        Public ThreadState As String = ""
        Public OriginalName As String = ""
        Public ManagedThreadID As Integer = -1
    End Class

End Namespace
