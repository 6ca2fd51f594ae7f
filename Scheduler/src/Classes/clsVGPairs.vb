Imports System.Collections.Generic
Imports Scheduler.Enums
Imports Scheduler.Globals
Imports Scheduler.Classes
Imports HomeSeerAPI

Namespace Classes


''' <summary>
'''     The Class defining a simple collection of VG Pairs. This was previously in the HomeSeerAPI DLL but has been removed
'''     until
'''     such time as it is fully thought out and implemented there.
''' </summary>
<Serializable> Public Class clsVGPairs
    ''' <summary>
    ''' Keys are the pair's Value.ToString for single pairs and RangeStart.ToString for ranges. A
    ''' value 5 sits under "5", and a range 10 to 20 sits under "10".
    ''' </summary>
    Private mvarList As Hashtable
    Public PairsProtected As Boolean = False

    Public Sub New()
        mvarList = New Hashtable
    End Sub

    Overloads Function GetGraphic(ByVal Value As Double) As String
        Try
            Dim LocPair As VSVGPairs.VGPair
            ' The key lookup only finds a single value, or a range whose RangeStart equals Value.
            ' Values inside a range are found by the scan below.
            If (mvarList.ContainsKey(Value.ToString) = True) Then
                LocPair = CType(mvarList(Value.ToString), VSVGPairs.VGPair)
                If (LocPair IsNot Nothing) Then
                    If (LocPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                        Return LocPair.GetGraphic(Value)
                    ElseIf (LocPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                        Return LocPair.GetGraphic(Value)
                    End If
                End If
            End If
            For Each LocPair In mvarList.Values
                If (LocPair IsNot Nothing) Then
                    If (LocPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                        'Is in range
                        If ((Value >= LocPair.RangeStart) And (Value <= LocPair.RangeEnd)) Then
                            Return LocPair.GetGraphic(Value)
                        End If
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            ' On error the caller gets message text rather than "", so a non-empty result is not
            ' always a graphic.
            Return "Error getting graphic pair: " & ex.Message
        End Try
    End Function

    Overloads Function GetPairByValue(ByVal Value As Double) As VSVGPairs.VGPair
        If (mvarList Is Nothing) Then Return Nothing
        If (mvarList.Count < 1) Then Return Nothing
        Try
            ' Returns the first match in Hashtable order, not in insertion order.
            For Each Pair As VSVGPairs.VGPair In mvarList.Values
                If (Pair IsNot Nothing) Then
                    If ((Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) And (Pair.Value = Value)) Then
                        Return Pair
                    ElseIf ((Pair.PairType = VSVGPairs.VSVGPairType.Range) _
                            AndAlso ((Value >= Pair.RangeStart) And (Value <= Pair.RangeEnd))) Then
                        Return Pair
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Friend Property internalPairs() As Hashtable
        Get
            ' This is the live table. Pairs set through it skip the overlap checks in AddAPair.
            Return mvarList
        End Get
        Set
            mvarList = Value
        End Set
    End Property

    Function ContainsValue(value As Double) As Boolean
        If mvarList Is Nothing Then Return False
        If mvarList.Count < 1 Then Return False
        Try
            ' Any exception during the scan ends it, and False is reported.
            For Each pair As VSVGPairs.VGPair In mvarList.Values
                If pair.Value = value Then
                    Return True
                ElseIf pair.PairType = VSVGPairs.VSVGPairType.Range Then
                    If ((pair.RangeStart <= value) And (pair.RangeEnd >= value)) Then Return True
                End If
            Next
        Catch ex As Exception
            'do nothing
        End Try
        Return False
    End Function

    Function GetAllPairs() As VSVGPairs.VGPair()
        If mvarList Is Nothing Then Return Nothing
        ' An empty table gives Nothing, not an empty array.
        If mvarList.Count < 1 Then Return Nothing

        Dim newPair As VSVGPairs.VGPair
        Dim foundPairs As New List(Of VSVGPairs.VGPair)

        newPair = Nothing
        For Each newPair In mvarList.Values
            If newPair Is Nothing = False Then
                foundPairs.Add(newPair)
            End If
        Next
        Return foundPairs.ToArray
    End Function

    Private Function GetPair(ByVal Value As Double) As VSVGPairs.VGPair()
        Dim LocPairs As New List(Of VSVGPairs.VGPair)
        Dim Pair As VSVGPairs.VGPair = Nothing
        Try
            ' The Hashtable indexer gives Nothing for a missing key. The result is therefore at
            ' most one pair, or Nothing when the key is absent.
            Pair = CType(mvarList(Value.ToString), VSVGPairs.VGPair)
        Catch ex As Exception
            'value not in the list
            Pair = Nothing
        End Try
        If (Pair Is Nothing = False) Then LocPairs.Add(Pair)
        If (LocPairs.Count > 0) Then
            Return LocPairs.ToArray
        Else
            Return Nothing
        End If
    End Function

    'WARNING WARNING WARNING
    'This function allows simple deletion of pairs from the collection, use with CAUTION plugins will not be alerted
    'and may behave strangely if they depend on finding a known pair that has been removed from the collection
    Overloads Function ClearValueByRange(ByVal RangeStart As Double, ByVal RangeEnd As Double) As Boolean
        Try
            ' Returns as soon as one entry is removed, because removing from a Hashtable while its
            ' Keys are being enumerated makes the next step of the loop throw. Only the first pair
            ' whose RangeStart and RangeEnd both match is cleared.
            For Each sKey As String In mvarList.Keys
                Dim item As VSVGPairs.VGPair = CType(mvarList.Item(sKey), VSVGPairs.VGPair)
                If (item Is Nothing = False) Then
                    If ((item.RangeStart = RangeStart) And (item.RangeEnd = RangeEnd)) Then
                        mvarList.Remove(sKey)
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    'WARNING WARNING WARNING
    'This function allows simple deletion of pairs from the collection, use with CAUTION plugins will not be alerted
    'and may behave strangely if they depend on finding a known pair that has been removed from the collection
    Overloads Function ClearValue(ByVal Value As Double) As Boolean
        Try
            Dim Found As Boolean = False
            ' Only an exact key is removed, so a range is cleared here only when Value equals its
            ' RangeStart.
            If (mvarList.ContainsKey(Value.ToString) = True) Then
                mvarList.Remove(Value.ToString)
                Found = True
            End If
            Return Found
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub ClearAll()
        ' Replaces the table rather than emptying it, so a table taken earlier through
        ' internalPairs keeps its old entries.
        mvarList = New Hashtable
    End Sub

    Function CheckRangePair(ByRef fPair As VSVGPairs.VGPair, ByRef Pair As VSVGPairs.VGPair) As Boolean
        If fPair Is Nothing And Pair Is Nothing Then
            Return True
        ElseIf fPair Is Nothing Then
            Return False
        ElseIf Pair Is Nothing Then
            Return False
        Else
            If (fPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                ' Returns True when the new pair may be added. Only a Range fPair is tested. An
                ' identical range is allowed so that it can replace the old one. For example,
                ' existing 10 to 20 with new 15 to 25 gives False, because 15 falls inside.
                If ((Pair.RangeStart = fPair.RangeStart) And (Pair.RangeEnd = fPair.RangeEnd)) Then
                    'This range is the same as the other range
                    Return True
                ElseIf ((Pair.RangeStart >= fPair.RangeStart) And (Pair.RangeEnd <= fPair.RangeEnd)) Then
                    'This entire range is already inside the other entire range
                    Return False
                ElseIf ((Pair.RangeStart >= fPair.RangeStart) And (Pair.RangeStart <= fPair.RangeEnd)) Then
                    'Start of this range is already inside the other entire range
                    Return False
                ElseIf ((Pair.RangeEnd >= fPair.RangeStart) And (Pair.RangeEnd <= fPair.RangeEnd)) Then
                    'End of this range is already inside the other entire range
                    Return False
                ElseIf ((Pair.RangeStart <= fPair.RangeStart) And (Pair.RangeEnd >= fPair.RangeEnd)) Then
                    'This range entirely contains the other entire range
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    Private Function AddAPair(ByRef Pair As VSVGPairs.VGPair) As Boolean
        If Pair Is Nothing Then Return False
        ' Any pair type other than SingleValue or Range is refused.
        If Not (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) And Not (Pair.PairType = VSVGPairs.VSVGPairType.Range) Then Return False
        Dim [Single] As Boolean = (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue)

        ' A single pair with no graphic for its own value is rejected.
        If ([Single] And StringIsNullOrEmpty(Pair.GetGraphic(Pair.Value))) Then Return False

        Dim LClassPair As VSVGPairs.VGPair
        If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
            Try
                Dim LocPairs() As VSVGPairs.VGPair = GetPair(Pair.Value)
                If (LocPairs Is Nothing) Then
                    'this value isnt used already, so just add it
                    If (AddAPair_Util(Pair)) Then Return True
                    Return False
                Else
                    'This value is already used, so make sure we can overwrite the old one
                    For Each LClassPair In LocPairs
                        If (LClassPair Is Nothing = False) Then
                            If (CheckRangePair(LClassPair, Pair) = False) Then Return False 'can't set this so return false
                        End If
                    Next
                    'Now we can add this pair since it doesnt interfere
                    For Each LClassPair In LocPairs
                        If (LClassPair IsNot Nothing) Then
                            CheckRemovePair_Util(LClassPair, Pair) 'this pair is subset by the new one
                        End If
                    Next
                    ' Hashtable.Add throws on a key already present, so the old pair under the
                    ' same key has to be removed before this add.
                    If (AddAPair_Util(Pair) = False) Then Return False
                End If
                Return True
            Catch ex As Exception
                WriteMon("Warning", "Exception adding a (single) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        Else
            Try
                Dim LocPairs() As VSVGPairs.VGPair = GetPair(Pair.RangeStart) 'check for an existing pair outside this range
                If (LocPairs Is Nothing) Then
                    'needs to still check range pairs here
                    For Each LClassPair In mvarList.Values
                        If (LClassPair Is Nothing = False) Then
                            If (CheckRangePair(LClassPair, Pair) = False) Then Return False 'can't set this so return false
                        End If
                    Next
                    If (AddAPair_Util(Pair) = False) Then Return False
                Else
                    For Each LClassPair In mvarList.Values
                        If (LClassPair Is Nothing = False) Then
                            If (CheckRangePair(LClassPair, Pair) = False) Then Return False 'can't set this so return false
                        End If
                    Next
                    'Now we can add this pair since it doesnt interfere
                    For Each LClassPair In LocPairs
                        If (LClassPair IsNot Nothing) Then
                            CheckRemovePair_Util(LClassPair, Pair) 'this pair is subset by the new one
                        End If
                    Next
                    If (AddAPair_Util(Pair) = False) Then Return False
                End If
                Return True
            Catch ex As Exception
                WriteMon("Warning", "Exception adding a (range) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End If
    End Function

    Private Function AddAPair_Util(ByRef Pair As VSVGPairs.VGPair) As Boolean
        If Pair Is Nothing Then Return False
        Try
            If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                mvarList.Add(Pair.Value.ToString, Pair)
                Return True
            Else
                mvarList.Add(Pair.RangeStart.ToString, Pair)
                Return True
            End If
        Catch ex As Exception
            WriteMon("Warning", "Exception adding a (single VGPair) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    Private Sub CheckRemovePair_Util(ByRef fPair As VSVGPairs.VGPair, ByRef Pair As VSVGPairs.VGPair)
        If (fPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
            ' Removes the old pair only when the new pair would take the same key.
            If (Pair.Value = fPair.Value) Then
                Try
                    mvarList.Remove(fPair.Value.ToString)
                Catch ex As Exception
                End Try
            End If
        Else
            If (Pair.RangeStart = fPair.RangeStart) Then
                Try
                    mvarList.Remove(fPair.RangeStart.ToString)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Public Function SetValue(ByRef Pair As VSVGPairs.VGPair) As Boolean
        ' The table can be Nothing after internalPairs was set to Nothing, so it is rebuilt here.
        If mvarList Is Nothing Then mvarList = New Hashtable
        Return AddAPair(Pair)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            If mvarList Is Nothing Then Return 0
            Return mvarList.Count
        End Get
    End Property
End Class

End Namespace
