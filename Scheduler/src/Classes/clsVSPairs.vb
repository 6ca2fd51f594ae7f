Imports System.Collections.Specialized
Imports HomeSeerAPI

Namespace Classes
''' <summary>
''' The attribute lets .NET serialization write out the class, including the mvarList dictionary and
''' the pairs it holds; the pair objects must themselves be serializable for that to succeed.
''' </summary>
<Serializable()> _
Public Class clsVSPairs


    'normal VSPairs uses a sorted list - but serialization of a sorted list is a chore
    'an OrderedDictionary is used here instead, with helper functions for
    'locating, adding, and removing items

    Private mvarList As OrderedDictionary
    Public PairsProtected As Boolean = False

    ''' <summary>
    ''' Every constructed instance starts with an empty dictionary. Entries keep insertion order, so
    ''' each linear scan in this class returns the earliest-added match rather than the one with the
    ''' lowest value.
    ''' </summary>
    Public Sub New()
        mvarList = New OrderedDictionary
    End Sub

    ''' <summary>
    ''' Hands out the live dictionary itself, so changes made through it show up in every lookup
    ''' here. Anything stored through the setter skips AddAPair's overlap checks and key building,
    ''' while the lookups still expect the "s", "c" and plain keys that AddAPair_Util produces.
    ''' </summary>
    Friend Property internalPairs() As OrderedDictionary
        Get
            Return mvarList
        End Get
        Set(ByVal value As OrderedDictionary)
            mvarList = value
        End Set
    End Property


    ''' <summary>
    ''' Answers whether any stored pair covers the value, ignoring whether it is a Status, Control
    ''' or Both pair. A range counts when the value lies within RangeStart to RangeEnd inclusive:
    ''' with only a range 10 to 20 stored, 10, 15 and 20 return True. Any exception during the scan
    ''' is swallowed and the result is False.
    ''' </summary>
    Public Function ContainsValue(ByVal value As Double) As Boolean
        If mvarList Is Nothing Then Return False
        If mvarList.Count < 1 Then Return False

        Try
            For Each vsp As VSVGPairs.VSPair In mvarList.Values

                ' The Value comparison is made first and for every pair type, so a range pair also
                ' matches when its own Value equals the argument, whether or not that value lies
                ' inside its bounds.
                If vsp.Value = value Then
                    Return True
                ElseIf vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                    If (vsp.RangeStart <= value And vsp.RangeEnd >= value) Then Return True
                End If
            Next

        Catch ex As Exception
        End Try

        Return False
    End Function


    ''' <summary>
    ''' GetStringControl for VSPairs, this function will check for values in the array that look like strings.
    ''' </summary>
    ''' <param name="Value">a double that is the value to be checked against</param>
    ''' <param name="Scale"></param>
    ''' <param name="AddData"></param>
    ''' <returns>a string of the first match found</returns>
    Public Function GetStringControl(ByVal Value As Double, Scale As String, AddData As String()) As String

        ' Finds the text for a value when it is used to control a device. The exact-key pairs from
        ' GetControlBothPair come first, with a Control pair winning over a Both pair. Only then
        ' are ranges scanned, Control ranges before Both ranges, each matching when the value lies
        ' between its bounds inclusive. Status-only pairs are never considered. Returns an empty
        ' string when nothing matches and "Error getting pair: " followed by the message when
        ' anything throws.
        Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = Nothing
        Dim pairs As VSVGPairs.VSPair() = Nothing
        Try
            ' The exact lookup finds a range pair only when Value equals its RangeStart, because
            ' ranges are keyed by their start; a value of 15 inside a Control range 10 to 20
            ' misses here and is picked up by the scan below.
            pairs = GetControlBothPair(Value)
            If Not pairs Is Nothing Then
                If pairs.Length >= 1 Then
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            If vsp.ControlStatus = ePairStatusControl.Control Then
                                Return vsp.GetPairString(Value, Scale, AddData)
                            End If
                        End If
                    Next
                    ' Second pass over the same one or two pairs, so a Both pair is used only when
                    ' no Control pair sits at this exact value.
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            If vsp.ControlStatus = ePairStatusControl.Both Then
                                Return vsp.GetPairString(Value, Scale, AddData)
                            End If
                        End If
                    Next
                End If
            End If


            ' Range scan in insertion order: the first Control range containing the value wins,
            ' even if a later one is narrower. Single pairs are skipped because their exact key
            ' was already tried above. If mvarList is Nothing, this loop throws and the caller
            ' gets the error text rather than an empty string.
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus = ePairStatusControl.Control Then
                            If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                Return vsp.GetPairString(Value, Scale, AddData)
                            End If
                        End If
                    End If
                End If
            Next
            ' Both ranges are tried only after every Control range has failed, keeping the
            ' Control-over-Both order of the exact lookup.
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus = ePairStatusControl.Both Then
                            If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                Return vsp.GetPairString(Value, Scale, AddData)
                            End If
                        End If
                    End If
                End If
            Next

            Return ""
        Catch ex As Exception
            Return "Error getting pair: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Gives the ControlUse of the pair that describes a value's status, using the same precedence
    ''' as GetString: the exact "s" key (or, failing that, the plain Both key), then Status ranges,
    ''' then Both ranges containing the value. Control-only pairs never answer. When nothing
    ''' matches, or after an exception is reported through WriteMon, the result is 0 converted to
    ''' ePairControlUse.
    ''' </summary>
    Public Function GetControlUse(ByVal Value As Double) As ePairControlUse

        Dim vsp As VSVGPairs.VSPair = Nothing
        Dim pairs As VSVGPairs.VSPair() = Nothing
        Try

            ' GetStatusOnlyPair returns at most one pair, so the two loops below only decide
            ' whether that pair qualifies: any single pair does, while a range pair found by its
            ' start must be Status or, failing that, Both.
            pairs = GetStatusOnlyPair(Value)
            If Not pairs Is Nothing Then
                If pairs.Length >= 1 Then
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            ' A single pair is accepted whatever its status, since the key it was
                            ' found under already selected a Status or Both entry.
                            If vsp.PairType = VSVGPairs.VSVGPairType.Single Then
                                Return vsp.ControlUse
                            ElseIf vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                                If vsp.ControlStatus = ePairStatusControl.Status Then
                                    Return vsp.ControlUse
                                End If
                            End If
                        End If
                    Next
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                                If vsp.ControlStatus = ePairStatusControl.Both Then
                                    Return vsp.ControlUse
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' Exact keys hold only a range whose start equals the value, so this scan finds ranges
            ' that contain it anywhere between their bounds; for a Status range 0 to 99 and a
            ' value of 42, the match happens here.
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus <> ePairStatusControl.Control Then
                            If vsp.ControlStatus = ePairStatusControl.Status Then
                                If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                    Return vsp.ControlUse
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Both ranges come last, so a Status range covering the same value takes precedence.
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus <> ePairStatusControl.Control Then
                            If vsp.ControlStatus = ePairStatusControl.Both Then
                                If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                    Return vsp.ControlUse
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' 0 is converted to ePairControlUse, giving the caller the enumeration's zero member,
            ' or a bare 0, when no pair covers the value.
            Return 0
        Catch ex As Exception
            ' The failure is reported through WriteMon and the same fallback of 0 is returned, so
            ' callers see no exception.
            WriteMon("Error", "Exception getting pair for ControlUse: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Produces the status text for a value with the same four-step precedence as GetControlUse,
    ''' returning the matching pair's GetPairString result instead of its ControlUse. Scale and
    ''' AddData are passed through untouched. An empty string means no pair covers the value; an
    ''' exception yields "Error getting pair: " followed by its message.
    ''' </summary>
    Public Function GetString(Value As Double, Scale As String, AddData As String()) As String

        Dim vsp As VSVGPairs.VSPair = Nothing
        Dim pairs As VSVGPairs.VSPair() = Nothing
        Try

            ' Trying the "s" key before the plain key means a Status pair at exactly this value
            ' hides a Both pair at the same value. When a Status single pair and a Both single
            ' pair are both filed at 1, the Status text is returned.
            pairs = GetStatusOnlyPair(Value)
            If Not pairs Is Nothing Then
                If pairs.Length >= 1 Then
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            If vsp.PairType = VSVGPairs.VSVGPairType.Single Then
                                Return vsp.GetPairString(Value, Scale, AddData)
                            ElseIf vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                                If vsp.ControlStatus = ePairStatusControl.Status Then
                                    Return vsp.GetPairString(Value, Scale, AddData)
                                End If
                            End If
                        End If
                    Next
                    For Each vsp In pairs
                        If Not vsp Is Nothing Then
                            If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                                If vsp.ControlStatus = ePairStatusControl.Both Then
                                    Return vsp.GetPairString(Value, Scale, AddData)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' Range fallback in insertion order, Status ranges first. As with the exact lookup,
            ' Control-only ranges are never returned as status text.
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus <> ePairStatusControl.Control Then
                            If vsp.ControlStatus = ePairStatusControl.Status Then
                                If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                    Return vsp.GetPairString(Value, Scale, AddData)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            For Each vsp In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If vsp.ControlStatus <> ePairStatusControl.Control Then
                            If vsp.ControlStatus = ePairStatusControl.Both Then
                                If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                                    Return vsp.GetPairString(Value, Scale, AddData)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            Return "Error getting pair: " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Moves a stored pair to a different ePairStatusControl by removing it from its old key and
    ''' adding it again. Returns True straight away when the status already matches. The stored pair
    ''' is located with GetPairByValue using the pair's current status. When none is found, the pair
    ''' is simply added. When one is found, it must agree with the argument in Value, ControlStatus,
    ''' bounds, Render and ControlUse; otherwise nothing changes and False comes back. Exceptions
    ''' also yield False.
    ''' </summary>
    Public Function ChangePairStatusControl(ByRef Pair As HomeSeerAPI.VSVGPairs.VSPair, NewStatusControl As ePairStatusControl) As Boolean

        If Pair Is Nothing Then Return False
        If Pair.ControlStatus = NewStatusControl Then Return True

        Dim fPair As VSVGPairs.VSPair = Nothing
        Try

            ' For a range, Pair.Value is what gets searched for, and GetPairByValue returns the
            ' first pair in insertion order that covers it, which can be a different pair from the
            ' one being changed; the field comparison below keeps such a pair from being acted on.
            fPair = GetPairByValue(Pair.Value, Pair.ControlStatus)
            ' Nothing is filed under the old status, so the pair is treated as new: the requested
            ' status is recorded on it, and AddAPair decides whether and where it can be filed.
            If fPair Is Nothing Then
                Pair.NewControlStatusUpdateForUtilityOnly = NewStatusControl
                Return AddAPair(Pair)
            End If

            Dim isSamePair As Boolean = False
            If fPair.Value = Pair.Value Then
                If fPair.ControlStatus = Pair.ControlStatus Then
                    If fPair.RangeStart = Pair.RangeStart Then
                        If fPair.RangeEnd = Pair.RangeEnd Then
                            If fPair.Render = Pair.Render Then
                                If fPair.ControlUse = Pair.ControlUse Then
                                    isSamePair = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If isSamePair = True Then


                ' Stored keys use RangeStart for ranges and Value for single pairs, so the key to
                ' clear is rebuilt the same way; a Status range 10 to 20 is cleared from "s10".
                Dim clearAt As Double = If(Pair.PairType = VSVGPairs.VSVGPairType.SingleRange, Pair.RangeStart, Pair.Value)
                ' The old status picks which prefixed key is removed. Anything that is neither
                ' Status nor Control is treated as a Both pair under the plain key, where
                ' ClearBothOnlyValue may also fall back to removing the first pair with a matching
                ' Value.
                If Pair.ControlStatus = ePairStatusControl.Status Then
                    ClearStatusOnlyValue(clearAt)
                ElseIf Pair.ControlStatus = ePairStatusControl.Control Then
                    ClearControlOnlyValue(clearAt)
                Else
                    ClearBothOnlyValue(clearAt)
                End If

                ' The new status is recorded and the pair re-added only after its old entry is
                ' gone, so that entry is no longer in the dictionary when AddAPair checks for
                ' clashes.
                Pair.NewControlStatusUpdateForUtilityOnly = NewStatusControl
                Return AddAPair(Pair)


            End If

            ' Reached when the pair that was found differs from the argument in any compared
            ' field; the dictionary is left as it was.
            Return False
        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the first pair in insertion order that covers the value, regardless of status: a
    ''' single pair whose Value is equal, or a range whose bounds include it. If a single pair at 5
    ''' was added before a Status range 0 to 10, a value of 5 returns the single pair. Returns
    ''' Nothing for an empty or missing list, for no match, or on an exception.
    ''' </summary>
    Public Function GetPairByValue(ByVal value As Double) As VSVGPairs.VSPair
        If mvarList Is Nothing Then Return Nothing
        If mvarList.Count < 1 Then Return Nothing

        Try
            For Each vsp As VSVGPairs.VSPair In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.Single Then
                        If vsp.Value = value Then
                            Return vsp
                        End If
                    ElseIf vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If value >= vsp.RangeStart And value <= vsp.RangeEnd Then
                            Return vsp
                        End If
                    End If
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Same scan as the one-argument overload, filtered by status. Passing Both turns the filter
    ''' off so every pair is considered. Passing Status or Control keeps only pairs whose
    ''' ControlStatus is exactly that, so a Both pair is not returned when Status is requested.
    ''' </summary>
    Public Function GetPairByValue(ByVal Value As Double, ByVal CSType As ePairStatusControl) As VSVGPairs.VSPair
        If mvarList Is Nothing Then Return Nothing
        If mvarList.Count < 1 Then Return Nothing


        Try
            For Each vsp As VSVGPairs.VSPair In mvarList.Values
                If Not vsp Is Nothing Then
                    If CSType = ePairStatusControl.Both Then
                        'both - find it regardless of what kind of pair it is
                    ElseIf CSType = vsp.ControlStatus Then
                        ' if match then process it
                    Else
                        ' keep looking
                        Continue For
                    End If
                    ' Pair types other than Single and SingleRange pass the status filter but
                    ' never match, and the scan moves on.
                    If vsp.PairType = VSVGPairs.VSVGPairType.Single Then
                        If vsp.Value = Value Then
                            Return vsp
                        End If
                    ElseIf vsp.PairType = VSVGPairs.VSVGPairType.SingleRange Then
                        If Value >= vsp.RangeStart And Value <= vsp.RangeEnd Then
                            Return vsp
                        End If
                    End If
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Reverse lookup from display text to a value. Each pair's text is produced with GetPairString
    ''' at its Value (single pairs) or RangeStart (other pairs), then compared with sIn after both
    ''' are trimmed and lower-cased. dVal is written only on success, so on False it keeps whatever
    ''' the caller passed in. The first matching pair in insertion order decides the result.
    ''' </summary>
    Public Function MatchString(ByRef sIn As String, ByRef dVal As Double, ByVal Scale As String, AddData As String()) As Boolean
        'Takes the input string and tries to find a matching value, if it finds one it returns the value in dVal and returns True.  If not, it returns False
        'Doesn't return warnings or error values

        If StringIsNullOrEmpty(sIn) Then Return False

        Try
            If mvarList Is Nothing Then Return False
            If mvarList.Count < 1 Then Return False

            For Each vsp As VSVGPairs.VSPair In mvarList.Values
                If Not vsp Is Nothing Then
                    If vsp.PairType = VSVGPairs.VSVGPairType.Single Then
                        If vsp.GetPairString(vsp.Value, Scale, AddData).Trim.ToLower = sIn.Trim.ToLower Then
                            dVal = vsp.Value
                            Return True
                        End If
                    ElseIf Not vsp.IncludeValues Then
                        ' Without IncludeValues, the whole rendered text must equal the input: for
                        ' a range whose text at RangeStart is "Off", the input " OFF " matches and
                        ' dVal becomes RangeStart.
                        If vsp.GetPairString(vsp.RangeStart, Scale, AddData).Trim.ToLower = sIn.Trim.ToLower Then
                            dVal = vsp.RangeStart
                            Return True
                        End If
                    Else
                        ' With IncludeValues, the rendered text only has to contain the input: a
                        ' range that renders "Level 0" at its start matches the input "level", and
                        ' dVal becomes RangeStart rather than a number taken from the text.
                        If vsp.GetPairString(vsp.RangeStart, Scale, AddData).Trim.ToLower.Contains(sIn.Trim.ToLower) Then
                            dVal = vsp.RangeStart
                            Return True
                        End If
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ClearValue - clears all pairs with this value in mind
    ''' </summary>
    ''' <param name="Value">the value to clear for all control types</param>
    ''' <returns>bool if it doesn't matter status or not because you're removing them all</returns>
    Public Function ClearValue(ByVal Value As Double) As Boolean
        ' Removes the plain, "s" and "c" entries keyed by this value, so single pairs at Value, or
        ' ranges starting at it, are removed whatever their status. Returns True when at least one
        ' entry was removed; a missing dictionary throws inside the Try and gives False.
        Try
            Dim ret As Boolean = False
            If mvarList.Contains(Value.ToString()) Then
                mvarList.Remove(Value.ToString())
                ret = True
            End If
            If mvarList.Contains("s" & Value.ToString()) Then
                mvarList.Remove("s" & Value.ToString())
                ret = True
            End If
            If mvarList.Contains("c" & Value.ToString()) Then
                mvarList.Remove("c" & Value.ToString())
                ret = True
            End If


            Return ret
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the "s" entry for this value, leaving any Control or Both pair at the same
    ''' value in place. For a range, Value must be its RangeStart, since that is the key it is filed
    ''' under.
    ''' </summary>
    Public Function ClearStatusOnlyValue(ByVal Value As Double) As Boolean
        Try
            Dim ret As Boolean = False
            If mvarList.Contains("s" & Value.ToString()) Then
                mvarList.Remove("s" & Value.ToString())
                ret = True
            End If

            Return ret
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of ClearStatusOnlyValue for the "c" key; returns True only when that entry
    ''' existed.
    ''' </summary>
    Public Function ClearControlOnlyValue(ByVal Value As Double) As Boolean
        Try
            Dim ret As Boolean = False
            If mvarList.Contains("c" & Value.ToString()) Then
                mvarList.Remove("c" & Value.ToString())
                ret = True
            End If

            Return ret
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ClearBothOnlyValue - UNTESTED, NOT SURE IF THIS WORKS AS DESIRED
    ''' </summary>
    ''' <param name="Value">the value to clear</param>
    ''' <returns>if removed or not</returns>
    Public Function ClearBothOnlyValue(ByVal Value As Double) As Boolean
        Try
            Dim ret As Boolean = False

            'Actually, for both's I think I'll just note that as soon as there's two things in there. 
            'I will call it a singleRange...
            If mvarList.Contains(Value.ToString()) Then
                mvarList.Remove(Value.ToString())
                ret = True
            End If
            ' When no entry sits at the plain key, falls back to the first pair in insertion order
            ' whose Value equals the argument, whatever its status or type.
            If Not ret Then
                Dim idx As Integer = 0
                ' idx follows the position of v because OrderedDictionary.Values enumerates in
                ' index order, which lets RemoveAt drop exactly that entry.
                For Each v As VSVGPairs.VSPair In mvarList.Values
                    If v.Value = Value Then
                        ' Returning right after RemoveAt means the enumeration is never advanced
                        ' over the changed collection, which would throw.
                        mvarList.RemoveAt(idx)
                        Return True
                    End If
                    idx += 1
                Next
            End If

            Return ret
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the dictionary with a new, empty one rather than clearing it, so an
    ''' OrderedDictionary obtained earlier through internalPairs keeps its old entries.
    ''' </summary>
    Public Sub ClearAll()
        mvarList = New OrderedDictionary
    End Sub

    ''' <summary>
    ''' Collects every pair filed under this exact value, for AddAPair's clash checks. A Both entry
    ''' at the plain key is returned alone, because the "s" and "c" keys are then not examined.
    ''' Otherwise the plain entry (if any), the "s" entry and the "c" entry are gathered in that
    ''' order. Returns Nothing rather than an empty array when none exist.
    ''' </summary>
    Private Function GetAnyPair(ByVal Value As Double) As VSVGPairs.VSPair()
        Dim vsp As VSVGPairs.VSPair
        Dim addToList As New List(Of VSVGPairs.VSPair)
        vsp = Nothing
        Try
            ' OrderedDictionary gives Nothing for a missing key; the Try also covers a missing
            ' dictionary and an entry that is not a VSPair.
            vsp = DirectCast(mvarList.Item(Value.ToString), VSVGPairs.VSPair)
        Catch ex As Exception
            vsp = Nothing
        End Try
        If Not vsp Is Nothing Then
            addToList.Add(vsp)
            If vsp.ControlStatus = ePairStatusControl.Both Then
                'ehh, we're good, just return both
                Return addToList.ToArray
            End If
        End If

        'hmm, okay, atempt to get status
        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item("s" & Value.ToString()), VSVGPairs.VSPair)
        Catch
            vsp = Nothing
        End Try
        If Not vsp Is Nothing Then
            addToList.Add(vsp)
        End If

        'hmm, okay, attempt to get control
        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item("c" & Value.ToString()), VSVGPairs.VSPair)
        Catch
            vsp = Nothing
        End Try
        If Not vsp Is Nothing Then
            addToList.Add(vsp)
        End If

        If addToList.Count > 0 Then
            Return addToList.ToArray
        Else
            Return Nothing
        End If



    End Function


    ''' <summary>
    ''' Copies every non-null pair, in insertion order, into a new array. An empty or missing
    ''' dictionary gives Nothing rather than an empty array, unlike GetStatusPairs and
    ''' GetStatusOnlyPairs.
    ''' </summary>
    Public Function GetAllPairs() As VSVGPairs.VSPair()
        Dim addToList As List(Of VSVGPairs.VSPair)
        Dim vsp As VSVGPairs.VSPair
        If mvarList Is Nothing Then Return Nothing
        If mvarList.Count < 1 Then Return Nothing
        addToList = New List(Of VSVGPairs.VSPair)
        vsp = Nothing

        For Each vsp In mvarList.Values
            If Not vsp Is Nothing Then
                addToList.Add(vsp)
            End If
        Next

        Return addToList.ToArray
    End Function

    ''' <summary>
    ''' Pairs usable for status, meaning the Status and Both ones, in insertion order. Returns an
    ''' empty array rather than Nothing when nothing is stored.
    ''' </summary>
    Public Function GetStatusPairs() As VSVGPairs.VSPair()
        Dim addToList As New List(Of VSVGPairs.VSPair)
        Dim vsp As VSVGPairs.VSPair
        If mvarList Is Nothing Then
            Return addToList.ToArray
        End If
        If mvarList.Count < 1 Then
            Return addToList.ToArray
        End If

        vsp = Nothing
        For Each vsp In mvarList.Values
            If Not vsp Is Nothing Then
                If vsp.ControlStatus = ePairStatusControl.Status Or vsp.ControlStatus = ePairStatusControl.Both Then
                    addToList.Add(vsp)
                End If
            End If
        Next

        Return addToList.ToArray
    End Function

    ''' <summary>
    ''' Narrower than GetStatusPairs: only pairs whose ControlStatus is Status are included, and
    ''' Both pairs are left out.
    ''' </summary>
    Public Function GetStatusOnlyPairs() As VSVGPairs.VSPair()
        Dim addToList As New List(Of VSVGPairs.VSPair)
        Dim vsp As VSVGPairs.VSPair
        If mvarList Is Nothing Then
            Return addToList.ToArray
        End If
        If mvarList.Count < 1 Then
            Return addToList.ToArray
        End If

        vsp = Nothing
        For Each vsp In mvarList.Values
            If Not vsp Is Nothing Then
                If vsp.ControlStatus = ePairStatusControl.Status Then
                    addToList.Add(vsp)
                End If
            End If
        Next

        Return addToList.ToArray
    End Function

    ''' <summary>
    ''' Control and Both pairs in insertion order. As with GetAllPairs, an empty or missing
    ''' dictionary yields Nothing, while a dictionary holding only Status pairs yields an empty
    ''' array.
    ''' </summary>
    Public Function GetControlPairs() As VSVGPairs.VSPair()
        Dim addToList As List(Of VSVGPairs.VSPair)
        Dim vsp As VSVGPairs.VSPair
        If mvarList Is Nothing Then Return Nothing
        If mvarList.Count < 1 Then Return Nothing
        addToList = New List(Of VSVGPairs.VSPair)
        vsp = Nothing

        For Each vsp In mvarList.Values
            If Not vsp Is Nothing Then
                If vsp.ControlStatus = ePairStatusControl.Control Or vsp.ControlStatus = ePairStatusControl.Both Then
                    addToList.Add(vsp)
                End If
            End If
        Next

        Return addToList.ToArray
    End Function

    ''' <summary>
    ''' Exact-key status lookup for GetString and GetControlUse: the "s" entry for this value or,
    ''' when there is none, the plain entry, which AddAPair_Util uses for Both pairs. Returns an
    ''' array of at most one pair, or Nothing. A range is found only by its RangeStart.
    ''' </summary>
    Private Function GetStatusOnlyPair(ByVal Value As Double) As VSVGPairs.VSPair()
        Dim vsp As VSVGPairs.VSPair
        Dim addToList As New List(Of VSVGPairs.VSPair)
        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item("s" & Value.ToString()), VSVGPairs.VSPair)
        Catch
            vsp = Nothing
        End Try
        If vsp Is Nothing Then
            Try
                vsp = DirectCast(mvarList.Item(Value.ToString()), VSVGPairs.VSPair)
            Catch
                vsp = Nothing
            End Try
        End If
        If Not vsp Is Nothing Then addToList.Add(vsp)
        If addToList.Count > 0 Then
            Return addToList.ToArray
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Exact-key lookup of the "c" entry alone, returned as a one-element array or Nothing.
    ''' </summary>
    Private Function GetControlOnlyPair(ByVal Value As Double) As VSVGPairs.VSPair()
        Dim vsp As VSVGPairs.VSPair
        Dim addToList As New List(Of VSVGPairs.VSPair)
        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item("c" & Value.ToString()), VSVGPairs.VSPair)
        Catch
            vsp = Nothing
        End Try
        If Not vsp Is Nothing Then addToList.Add(vsp)
        If addToList.Count > 0 Then
            Return addToList.ToArray
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Exact-key control lookup for GetStringControl: the "c" entry first, then the plain entry if
    ''' its ControlStatus is Both. This gives zero, one or two pairs, with the Control one first;
    ''' Nothing is returned instead of an empty array.
    ''' </summary>
    Private Function GetControlBothPair(ByVal Value As Double) As VSVGPairs.VSPair()
        Dim vsp As VSVGPairs.VSPair
        Dim addToList As New List(Of VSVGPairs.VSPair)
        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item("c" & Value.ToString()), VSVGPairs.VSPair)
        Catch ex As Exception
            vsp = Nothing
        End Try
        If Not vsp Is Nothing Then addToList.Add(vsp)

        vsp = Nothing
        Try
            vsp = DirectCast(mvarList.Item(Value.ToString()), VSVGPairs.VSPair)
        Catch ex As Exception
            vsp = Nothing
        End Try
        ' The plain entry is accepted only as a Both pair, so any other pair placed under that key
        ' through internalPairs is ignored here.
        If Not vsp Is Nothing Then
            If vsp.ControlStatus = ePairStatusControl.Both Then addToList.Add(vsp)
        End If

        If addToList.Count > 0 Then
            Return addToList.ToArray
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Files a pair under its key: the text of Value for single pairs or of RangeStart for any
    ''' other type, prefixed "c" for Control, "s" for Status and nothing for Both. A Status single
    ''' pair at 5 becomes "s5", a Control range 10 to 20 becomes "c10", and a Both single pair at 3
    ''' becomes "3". Keys come from Double.ToString, which follows the current culture, so lookups
    ''' elsewhere must format the value the same way.
    ''' </summary>
    Private Function AddAPair_Util(ByRef Pair As VSVGPairs.VSPair) As Boolean
        If Pair Is Nothing Then Return False
        Try
            If Pair.PairType = VSVGPairs.VSVGPairType.Single Then
                If Pair.ControlStatus = ePairStatusControl.Both Then
                    mvarList.Add(Pair.Value.ToString(), Pair)
                    Return True
                ElseIf Pair.ControlStatus = ePairStatusControl.Control Then
                    mvarList.Add("c" & Pair.Value.ToString(), Pair)
                    Return True
                ElseIf Pair.ControlStatus = ePairStatusControl.Status Then
                    mvarList.Add("s" & Pair.Value.ToString(), Pair)
                    Return True
                End If
            Else
                If Pair.ControlStatus = ePairStatusControl.Both Then
                    mvarList.Add(Pair.RangeStart.ToString(), Pair)
                    Return True
                ElseIf Pair.ControlStatus = ePairStatusControl.Control Then
                    mvarList.Add("c" & Pair.RangeStart.ToString(), Pair)
                    Return True
                ElseIf Pair.ControlStatus = ePairStatusControl.Status Then
                    mvarList.Add("s" & Pair.RangeStart.ToString(), Pair)
                    Return True
                End If
            End If
            ' A ControlStatus outside the three known members files nothing.
            Return False
        Catch ex As Exception
            ' OrderedDictionary.Add throws when the key is already taken, so a second pair with
            ' the same status at the same value or range start ends up here: it is reported
            ' through WriteMon and not stored.
            WriteMon("Warning", "Exception adding a (single-" & Pair.ControlStatus.ToString & ") pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the stored pair fPair when the incoming Pair would take its key. For Status or
    ''' Control pairs, the statuses must agree and the Value (single) or RangeStart (range) must be
    ''' equal. A stored Both pair is removed whenever the position matches, whatever the incoming
    ''' status. Which comparison is used depends on fPair's type, not Pair's, and any failure in
    ''' Remove is ignored.
    ''' </summary>
    Private Sub CheckRemovePair_Util(ByRef fPair As VSVGPairs.VSPair, ByRef Pair As VSVGPairs.VSPair)
        If fPair.PairType = VSVGPairs.VSVGPairType.Single Then
            If fPair.ControlStatus = ePairStatusControl.Control And Pair.ControlStatus = ePairStatusControl.Control And Pair.Value = fPair.Value Then
                Try
                    mvarList.Remove("c" & fPair.Value.ToString())
                Catch ex As Exception
                End Try
            ElseIf fPair.ControlStatus = ePairStatusControl.Status And Pair.ControlStatus = ePairStatusControl.Status And Pair.Value = fPair.Value Then
                Try
                    mvarList.Remove("s" & fPair.Value.ToString())
                Catch ex As Exception
                End Try
            ElseIf fPair.ControlStatus = ePairStatusControl.Both And Pair.Value = fPair.Value Then
                Try
                    mvarList.Remove(fPair.Value.ToString)
                Catch ex As Exception
                End Try
            End If
        Else
            If fPair.ControlStatus = ePairStatusControl.Control And Pair.ControlStatus = ePairStatusControl.Control And Pair.RangeStart = fPair.RangeStart Then
                Try
                    mvarList.Remove("c" & fPair.RangeStart.ToString())
                Catch ex As Exception
                End Try
            ElseIf fPair.ControlStatus = ePairStatusControl.Status And Pair.ControlStatus = ePairStatusControl.Status And Pair.RangeStart = fPair.RangeStart Then
                Try
                    mvarList.Remove("s" & fPair.RangeStart.ToString())
                Catch ex As Exception
                End Try
            ElseIf fPair.ControlStatus = ePairStatusControl.Both And Pair.RangeStart = fPair.RangeStart Then
                Try
                    mvarList.Remove(fPair.RangeStart.ToString)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the incoming Pair may coexist with the stored fPair; True means no clash.
    ''' Only a stored range can clash. Identical bounds are accepted when the statuses agree or the
    ''' stored range is Both, because AddAPair then replaces it. Any other overlap, with Pair lying
    ''' inside fPair, starting inside it, ending inside it or enclosing it, is refused when the
    ''' statuses agree or fPair is Both. Otherwise, ranges with different statuses may overlap
    ''' freely.
    ''' </summary>
    Public Function CheckRangePair(ByRef fPair As VSVGPairs.VSPair, ByRef Pair As VSVGPairs.VSPair) As Boolean
        ' Two missing pairs count as compatible, while a single missing pair counts as a clash.
        If fPair Is Nothing And Pair Is Nothing Then
            Return True
        ElseIf fPair Is Nothing Then
            Return False
        ElseIf Pair Is Nothing Then
            Return False
        End If
        ' A stored single pair never blocks anything here, so an incoming range is not checked
        ' against single values.
        If fPair.PairType = VSVGPairs.VSVGPairType.SingleRange Then
            '* Here, the existing VSPair is a range.  If the incoming VSPair overlaps it, cancel.
            '* If the existing VSPair is Status + Control, cancel because it
            '* cannot be overlapped by another pair.
            If Pair.RangeStart = fPair.RangeStart And Pair.RangeEnd = fPair.RangeEnd Then
                If Pair.ControlStatus = fPair.ControlStatus Or fPair.ControlStatus = ePairStatusControl.Both Then
                    Return True
                End If
            ElseIf Pair.RangeStart >= fPair.RangeStart And Pair.RangeEnd <= fPair.RangeEnd Then
                If Pair.ControlStatus = fPair.ControlStatus Or fPair.ControlStatus = ePairStatusControl.Both Then
                    Return False
                End If
            ElseIf Pair.RangeStart >= fPair.RangeStart And Pair.RangeStart <= fPair.RangeEnd Then
                ' Example: a stored Status range 10 to 20 and an incoming Status range 15 to 25
                ' fail the containment test above, but the new range starts inside the stored one,
                ' so False is returned. An incoming Control range 15 to 25 passes, since Status
                ' and Control ranges may overlap.
                If Pair.ControlStatus = fPair.ControlStatus Or fPair.ControlStatus = ePairStatusControl.Both Then
                    Return False
                End If
            ElseIf Pair.RangeEnd >= fPair.RangeStart And Pair.RangeEnd <= fPair.RangeEnd Then
                If Pair.ControlStatus = fPair.ControlStatus Or fPair.ControlStatus = ePairStatusControl.Both Then
                    Return False
                End If
            ElseIf Pair.RangeStart <= fPair.RangeStart And Pair.RangeEnd >= fPair.RangeEnd Then
                ' An incoming range 5 to 25 over a stored range 10 to 20 misses the three tests
                ' above and is caught here as an enclosing range.
                If Pair.ControlStatus = fPair.ControlStatus Or fPair.ControlStatus = ePairStatusControl.Both Then
                    Return False
                End If
            End If
        End If
        ' Also reached when the bounds are identical but the statuses differ and the stored range
        ' is not Both, which lets such a pair be filed under its own prefixed key.
        Return True
    End Function

    ''' <summary>
    ''' Central insertion path used by SetValue and ChangePairStatusControl. It looks up what is
    ''' already filed at the new pair's key position, refuses the pair if CheckRangePair reports a
    ''' clash, removes any entry the new pair replaces, and then files it with AddAPair_Util. Only
    ''' Single and SingleRange pairs are accepted; any other type returns False without touching the
    ''' dictionary.
    ''' </summary>
    Private Function AddAPair(ByRef Pair As VSVGPairs.VSPair) As Boolean
        Dim vsp As VSVGPairs.VSPair
        Dim existingPairs() As VSVGPairs.VSPair

        If Pair Is Nothing Then Return False 'no sense adding what doesn't exist
        If Pair.PairType <> VSVGPairs.VSVGPairType.Single And Pair.PairType <> VSVGPairs.VSVGPairType.SingleRange Then Return False 'don't mess with anything else here...

        'Now, if it's a single pairtype, check for an existing pair.
        If Pair.PairType = VSVGPairs.VSVGPairType.Single Then
            Try
                ' For a single pair, only the entries at the same value are compared. Example:
                ' with a Both single pair filed at "5", adding a Status single pair at 5 removes
                ' the Both entry through CheckRemovePair_Util and files the new one as "s5".
                existingPairs = GetAnyPair(Pair.Value)
                If existingPairs Is Nothing Then
                    'Okay, good to add.
                    If AddAPair_Util(Pair) Then Return True
                    Return False
                Else
                    'Check for overlaps
                    For Each vsp In existingPairs
                        If Not vsp Is Nothing Then
                            ' Refusing before any removal means a rejected pair leaves the stored
                            ' pairs unchanged.
                            If CheckRangePair(vsp, Pair) = False Then Return False
                        End If
                    Next
                    'Check for and replace the old one...
                    For Each vsp In existingPairs
                        If Not vsp Is Nothing Then
                            CheckRemovePair_Util(vsp, Pair)
                        End If
                    Next
                    ' If the key is still occupied, AddAPair_Util reports the failure through
                    ' WriteMon and False is returned.
                    If AddAPair_Util(Pair) = False Then Return False
                    Return True
                End If
            Catch ex As Exception
                WriteMon("Warning", "Exception adding a (single VSPair) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        Else
            Try
                ' A range is checked against every stored pair, not just those at its start,
                ' because it can overlap ranges that begin elsewhere; only stored ranges can
                ' refuse it.
                existingPairs = GetAnyPair(Pair.RangeStart)
                If existingPairs Is Nothing Then
                    'To add a range, we need to check for overlaps
                    For Each vsp In mvarList.Values
                        If Not vsp Is Nothing Then
                            If CheckRangePair(vsp, Pair) = False Then Return False
                        End If
                    Next
                    'At this point, we're good to add, right?
                    If AddAPair_Util(Pair) Then Return True
                    Return False
                Else
                    'Check for overlaps
                    For Each vsp In mvarList.Values
                        If Not vsp Is Nothing Then
                            If CheckRangePair(vsp, Pair) = False Then Return False
                        End If
                    Next
                    'Check for and replace the old one...
                    For Each vsp In existingPairs
                        If Not vsp Is Nothing Then
                            ' Example: with a stored Status range 10 to 20, an incoming Status
                            ' range 10 to 20 with new settings passes the overlap check because
                            ' its bounds are identical. The old "s10" entry is removed here, and
                            ' the new pair takes its key.
                            CheckRemovePair_Util(vsp, Pair)
                        End If
                    Next
                    If AddAPair_Util(Pair) = False Then Return False
                    Return True
                End If
            Catch ex As Exception
                WriteMon("Warning", "Exception adding a (range) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Public entry for adding or replacing a pair. Creates the dictionary first when it is
    ''' Nothing, then defers every rule to AddAPair and returns its True or False.
    ''' </summary>
    Public Function SetValue(ByRef Pair As VSVGPairs.VSPair) As Boolean

        If mvarList Is Nothing Then
            mvarList = New OrderedDictionary
        End If

        Return AddAPair(Pair)
    End Function

    ''' <summary>
    ''' Counts dictionary entries including null values, so it can be larger than the length of the
    ''' GetAllPairs array.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            If mvarList Is Nothing Then
                Count = 0
            Else
                Count = mvarList.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both pairs count as status, so CountStatus plus CountControl can exceed Count: a single Both
    ''' pair adds one to each.
    ''' </summary>
    Public ReadOnly Property CountStatus() As Integer
        Get
            Dim total As Integer = 0

            If mvarList Is Nothing Then
                Return 0
            Else
                For Each vsp As VSVGPairs.VSPair In mvarList.Values
                    If Not vsp Is Nothing Then
                        If vsp.ControlStatus = ePairStatusControl.Both Or vsp.ControlStatus = ePairStatusControl.Status Then
                            total += 1
                        End If
                    End If
                Next
                Return total
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts Control and Both pairs, matching the length of GetControlPairs whenever that returns
    ''' an array.
    ''' </summary>
    Public ReadOnly Property CountControl() As Integer
        Get
            Dim total As Integer = 0

            If mvarList Is Nothing Then
                Return 0
            Else
                For Each vsp As VSVGPairs.VSPair In mvarList.Values
                    If Not vsp Is Nothing Then
                        If vsp.ControlStatus = ePairStatusControl.Both Or vsp.ControlStatus = ePairStatusControl.Control Then
                            total += 1
                        End If
                    End If
                Next
                Return total
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts Status pairs only, matching the length of GetStatusOnlyPairs.
    ''' </summary>
    Public ReadOnly Property CountStatusOnly() As Integer
        Get
            Dim total As Integer = 0

            If mvarList Is Nothing Then
                Return 0
            Else
                For Each vsp As VSVGPairs.VSPair In mvarList.Values
                    If Not vsp Is Nothing Then
                        If vsp.ControlStatus = ePairStatusControl.Status Then
                            total += 1
                        End If
                    End If
                Next
                Return total
            End If
        End Get
    End Property

End Class
End Namespace
