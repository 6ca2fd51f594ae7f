' Parses a space-separated spoken command into an optional start time, taken from the words before
' the action verb, and an optional end time, taken from a for or until clause after it. It then
' writes the original, qualifying and remaining command text into gSpeech.ResponseObject.
' Build_Start_And_End_Data finds the verb and hands the leading words to ProcessDate and the
' trailing clause to ProcessTime or ProcessDate. ProcessDate walks calendar words and calls
' ProcessTime for clock times and durations. Both rely on IsANumber and WordToNumber, which read
' digits or eNumber names, with ConvertDateToNumber turning ordinals into cardinals. Keywords are
' matched against lower-case literals.
Option Explicit On

Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler

Namespace SyvoNia
Partial Module VR_Utilities

#Region "Date and Time Processing"

    ''' <summary>
    ''' Returns Nothing when neither a start nor an end was derived, but always sets InitialPhrase
    ''' and CommandPhrase on RSpeech. Example: "tomorrow at 5 p.m. turn on the light for 2 hours"
    ''' splits into eleven words. "turn" is at index 4, so IAction is 3 and words 0 to 3 become the
    ''' start via ProcessDate. "for" at index 8 makes words 8 to 10 the end, two hours after that
    ''' start.
    ''' </summary>
    Private Function Build_Start_And_End_Data(ByVal VCommand As String) As DateTimeClass
        Dim MainParts() As String
        Dim DTC As DateTimeClass = Nothing
        Dim I As Integer = 0
        Dim IAction As Integer = -1
        Dim IEnd As Integer = -1
        Dim StartDate As Date = Nothing
        Dim EndDate As Date = Nothing
        Dim Command_Phrase As String = ""
        Dim RSpeech As SpeechResponse
        Dim isRecurring As Boolean = False

        RSpeech = gSpeech.ResponseObject

        ' Initial set up of the arrays
        MainParts = Split(VCommand, Space(1))
        ' Find any action
        For I = 0 To MainParts.GetUpperBound(0)
            Select Case MainParts(I)
                Case "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten",
                    "increase", "decrease", "raise", "lower", "change"
                    ' IAction is the index of the last word before the first action verb. It stays
                    ' -1 when no verb is found, and it is also -1 when the verb is the first word.
                    IAction = I - 1
                    Exit For
            End Select
        Next
        ' A start is parsed only when at least two words precede the verb. With a single leading
        ' word, IAction is 0 and that word stays in the command phrase.
        If IAction > 0 Then
            'handle action to do, date literal
            StartDate = ProcessDate(MainParts, StartDate, 0, IAction, isRecurring)
        End If
        ' The end search begins right after the leading words, or at index 0 when there is no
        ' verb. Only the first for or until is used, and everything from it to the last word
        ' becomes the end phrase.
        For I = IAction + 1 To MainParts.GetUpperBound(0)
            Select Case MainParts(I)
                Case "for", "until"
                    If MainParts(I) = "for" Then
                        ' A Date equal to Nothing is its default value, midnight on 1 January
                        ' 0001, so this test means no start was found and the end counts from the
                        ' current time instead.
                        If StartDate = Nothing Then
                            EndDate = ProcessTime(MainParts, Now(), I, MainParts.GetUpperBound(0))
                        Else
                            EndDate = ProcessTime(MainParts, StartDate, I, MainParts.GetUpperBound(0))
                        End If
                    Else
                        ' until
                        If StartDate = Nothing Then
                            EndDate = ProcessDate(MainParts, Now(), I, MainParts.GetUpperBound(0), isRecurring)
                        Else
                            EndDate = ProcessDate(MainParts, StartDate, I, MainParts.GetUpperBound(0), isRecurring)
                        End If
                    End If
                    IEnd = I
                    Exit For
            End Select
        Next

        If StartDate <> Nothing Or EndDate <> Nothing Then

            DTC = New DateTimeClass
            DTC.IsRecurring = isRecurring

            If StartDate <> Nothing Then
                Command_Phrase = ""
                ' The start phrase spans exactly the words ProcessDate read, words 0 through
                ' IAction, so removing it later leaves the text from the verb onward.
                For I = 0 To IAction
                    Command_Phrase = Command_Phrase & MainParts(I) & Space(1)
                Next
                DTC.StartingPhrase = Command_Phrase.Trim
                DTC.StartingValue = StartDate
            End If

            If EndDate <> Nothing Then
                Command_Phrase = ""
                For I = IEnd To MainParts.GetUpperBound(0)
                    Command_Phrase = Command_Phrase & MainParts(I) & Space(1)
                Next
                DTC.EndingPhrase = Command_Phrase.Trim
                DTC.EndingValue = EndDate
            End If
        End If
        Command_Phrase = VCommand
        RSpeech.InitialPhrase = Command_Phrase

        If DTC IsNot Nothing Then
            RSpeech.QualifyingPhrase_Pre = DTC.StartingPhrase
            RSpeech.QualifyingPhrase_Post = DTC.EndingPhrase
            ' Replace removes every occurrence of each phrase but leaves the spaces around it. In
            ' the example, CommandPhrase becomes " turn on the light " with a space at both ends.
            If DTC.StartingValue <> Nothing Then Command_Phrase = Replace(Command_Phrase, DTC.StartingPhrase, "")
            If DTC.EndingValue <> Nothing Then Command_Phrase = Replace(Command_Phrase, DTC.EndingPhrase, "")
        End If
        RSpeech.CommandPhrase = Command_Phrase
        Return DTC

    End Function

    ''' <summary>
    ''' Folds the words from StartIndex to EndIndex, in order, into DateVariable and returns it.
    ''' Each keyword adjusts or replaces the value built by the words before it, so word order
    ''' matters. IsRecurring is only ever set to True here, never cleared.
    ''' </summary>
    Private Function ProcessDate(ByVal parts() As String, ByVal DateVariable As Date, ByVal StartIndex As Integer, ByVal EndIndex As Integer,
                                 ByRef IsRecurring As Boolean) As Date

        Dim Increment As Integer = 0
        Dim i As Integer
        Dim ThisDay As DayOfWeek
        Dim RequestedDay As DayOfWeek
        For i = StartIndex To EndIndex
            Select Case parts(i)
                Case "every", "each"
                    ' Only flags recurrence; the words that follow still set the first occurrence.
                    IsRecurring = True
                Case "at"
                    ' Both at and in read the time from index 1 up to EndIndex, not from the
                    ' current word.
                    DateVariable = ProcessTime(parts, DateVariable, 1, EndIndex)
                Case "on", "day"
                    'Do nothing
                Case "in"
                    ' After a relative duration such as "in 10 minutes", the scan stops, so later
                    ' words are ignored.
                    DateVariable = ProcessTime(parts, DateVariable, 1, EndIndex)
                    Exit For
                Case "january", "february", "march", "april", "may", "june",
                     "july", "august", "september", "october", "november", "december"
                    Dim ThisMonth As eMonth
                    Dim RequestedMonth As eMonth
                    ThisMonth = CType(DateVariable.Month, eMonth)
                    RequestedMonth = CType([Enum].Parse(GetType(eMonth), parts(i)), eMonth)
                    ' An existing date is moved forward by the month difference, wrapping past
                    ' December. With months 10 and 3 it adds 3 + (12 - 10) = 5 months, and naming
                    ' the current month adds a full 12.
                    If DateVariable > Nothing Then
                        'We're performing a 'from here' process so Month from here adds the difference to the number
                        If RequestedMonth > ThisMonth Then
                            DateVariable = DateAdd(DateInterval.Month, CInt(RequestedMonth - ThisMonth), DateVariable)
                        Else
                            DateVariable = DateAdd(DateInterval.Month, CInt(RequestedMonth) + (12 - CInt(ThisMonth)), DateVariable)
                        End If
                    ElseIf DateVariable = Nothing Then
                        DateVariable = Now()
                        DateVariable = New Date(DateVariable.Year, RequestedMonth, 1)
                    Else
                        DateVariable = New Date(DateVariable.Year, RequestedMonth, 1)
                    End If
                Case "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                    'Process for Every Day of the Week
                    If i + 1 <= EndIndex Then
                        If parts(i + 1) = "the" Then
                            Continue For
                        End If
                    End If
                    ' The offset is measured from today, not from DateVariable, and is 1 to 7
                    ' days. On a Friday (5), asking for monday (1) gives 7 - 5 + 1 = 3, and asking
                    ' for friday gives 7. The offset is then added to DateVariable, or to now if
                    ' there is none.
                    ThisDay = Now.DayOfWeek
                    RequestedDay = CType([Enum].Parse(GetType(DayOfWeek), ToProper(parts(i))), DayOfWeek)
                    If RequestedDay > ThisDay Then
                        Increment = CInt(RequestedDay - ThisDay)
                    Else
                        Increment = 7 - CInt(ThisDay) + CInt(RequestedDay)
                    End If
                    If DateVariable = Nothing Then
                        DateVariable = Now()
                    End If
                    DateVariable = DateAdd(DateInterval.Day, Increment, DateVariable)
                ' Parses the following word directly as a DayOfWeek name and applies the same 1 to
                ' 7 day offset from today.
                Case "this", "next"
                    ThisDay = Now.DayOfWeek
                    RequestedDay = CType([Enum].Parse(GetType(DayOfWeek), parts(i + 1)), DayOfWeek)
                    If RequestedDay > ThisDay Then
                        Increment = CInt(RequestedDay - ThisDay)
                    Else
                        Increment = 7 - CInt(ThisDay) + CInt(RequestedDay)
                    End If
                    If DateVariable = Nothing Then
                        DateVariable = Now()
                    End If
                    DateVariable = DateAdd(DateInterval.Day, Increment, DateVariable)
                Case "today"
                    'DO NOTHING, we've already got the date

                Case "tomorrow"
                    ' Replaces the whole value with tomorrow at midnight, so any time set by an at
                    ' clause read before this word is discarded.
                    DateVariable = Now.Date.AddDays(1)
                Case Else
                    ' In date mode IsANumber accepts ordinals such as 5th but rejects a bare 5.
                    ' Two numbers in a row are passed to WordToNumber as a pair with the later
                    ' word first, and i skips the consumed word.
                    If IsANumber(parts(i), True) Then
                        If i + 1 <= EndIndex AndAlso IsANumber(parts(i + 1), True) Then
                            Increment = WordToNumber(parts(i + 1) & Space(1) & parts(i), True)
                            i = i + 1
                        Else
                            Increment = WordToNumber(parts(i), True)
                        End If
                        ' When followed by "of", the number becomes a day of January in
                        ' DateVariable's year; otherwise it becomes a day of DateVariable's month.
                        ' A day of 0, or one past the month's end, makes the Date constructor
                        ' throw.
                        If i + 1 <= EndIndex AndAlso parts(i + 1) = "of" Then
                            DateVariable = New Date(DateVariable.Year, 1, Increment)
                        Else
                            'Do something for day of the month
                            DateVariable = New Date(DateVariable.Year, DateVariable.Month, Increment)

                        End If
                    End If
            End Select
        Next
        Return DateVariable
    End Function

    ''' <summary>
    ''' Starts from StartDate and scans StartIndex to EndIndex. Each unit word adds the number
    ''' spoken just before it, while a.m., p.m., o'clock, or the word after an h:mm time pins a
    ''' clock time. Units accumulate, so "2 hours 30 minutes" adds both, and a unit with no number
    ''' before it adds 0.
    ''' </summary>
    Private Function ProcessTime(ByVal parts() As String, ByVal StartDate As Date, ByVal StartIndex As Integer, ByVal EndIndex As Integer) As Date
        Dim Increment As Integer = 0
        ' -1 marks a word that is not a unit. 10, 11 and 12 lie past DateInterval's members and
        ' serve only as markers for a.m., p.m. and an ambiguous clock time; they are never passed
        ' to DateAdd.
        Dim interval As DateInterval = -1
        Dim ReturnDate As Date = Nothing
        Dim IsSubIndexType As Boolean = False
        Dim DateToCheck As Date = Nothing
        Dim i As Integer

        ReturnDate = StartDate
        For i = StartIndex To EndIndex
            interval = -1
            Select Case parts(i)
                Case "month", "months"
                    interval = DateInterval.Month
                Case "day", "days"
                    interval = DateInterval.Day
                Case "hour", "hours"
                    interval = DateInterval.Hour
                Case "minute", "minutes"
                    interval = DateInterval.Minute
                Case "second", "seconds"
                    interval = DateInterval.Second
                Case "a.m."
                    interval = 10
                    IsSubIndexType = True
                Case "p.m."
                    interval = 11
                    IsSubIndexType = True
                Case "o'clock"
                    interval = 12
                    IsSubIndexType = True
                Case Else
                    ' The word right after one containing a colon, such as the word after 7:30, is
                    ' treated like o'clock, so that time may be read as AM or PM.
                    If i - 1 > 0 Then
                        If parts(i - 1).Contains(":") Then
                            interval = 12
                            IsSubIndexType = True
                        End If
                    End If
            End Select
            If interval >= 0 Then
                If IsSubIndexType Then
                    ' Joins ReturnDate's date with the preceding word, appending :00 when it has
                    ' no minutes, plus PM only for p.m. For example, "5 p.m." gives the date
                    ' followed by "5:00 PM". CDate then parses this text using the current
                    ' culture.
                    DateToCheck = CDate(ReturnDate.Date & Space(1) & IIf(parts(i - 1).Contains(":"), parts(i - 1), parts(i - 1) & ":00") & IIf(interval = 11, " PM", " AM"))

                    ' A time that has already passed is moved on. An a.m. or p.m. time goes to the
                    ' next day. An ambiguous time moves 12 hours to its PM reading, unless it is
                    ' 12 or more hours behind now, in which case it goes to the next day. At
                    ' 14:00, 7:30 becomes 19:30 today; at 20:00, it becomes 7:30 tomorrow.
                    If DateToCheck < Now() Then
                        Select Case interval
                            Case 10, 11
                                ReturnDate = DateAdd(DateInterval.Day, 1, DateToCheck)
                            Case 12
                                If DateDiff(DateInterval.Hour, DateToCheck, Now()) >= 12 And DateToCheck.Date <= Now.Date Then
                                    ReturnDate = DateAdd(DateInterval.Day, 1, DateToCheck)
                                Else
                                    ReturnDate = DateAdd(DateInterval.Hour, 12, DateToCheck)
                                End If
                        End Select
                    Else
                        ReturnDate = DateToCheck
                    End If
                Else
                    ' Takes the number from the one or two words before the unit. Two number words
                    ' are combined by WordToNumber, as in "twenty five minutes".
                    If (i > 1) AndAlso (IsANumber(parts(i - 2)) = True) Then
                        Increment = WordToNumber(parts(i - 2) & Space(1) & parts(i - 1))
                    Else
                        Increment = WordToNumber(parts(i - 1))
                    End If
                    ReturnDate = DateAdd(interval, Increment, ReturnDate)
                End If
            End If
        Next
        Return ReturnDate
    End Function

    ''' <summary>
    ''' Returns True only for a positive value, and any parse failure gives False. Plain mode
    ''' accepts digits or an eNumber name. Date mode parses the word before and after
    ''' ConvertDateToNumber and accepts it only when the converted value is positive and differs
    ''' from the raw one. So 5th passes, while 5, or any word that conversion leaves unchanged, is
    ''' rejected.
    ''' </summary>
    Public Function IsANumber(ByVal sNumber As String, Optional ByVal IsADate As Boolean = False) As Boolean
        Dim Test1 As Integer = 0
        Dim Test2 As Integer = 0
        Dim ReturnVar As Integer = 0
        Try
            If IsADate Then
                Try
                    Test1 = CInt([Enum].Parse(GetType(eNumber), sNumber))
                Catch
                    Test1 = 0
                End Try
                Try
                    sNumber = ConvertDateToNumber(sNumber)
                    Test2 = CInt([Enum].Parse(GetType(eNumber), sNumber))
                Catch
                    Test2 = 0
                End Try
                If Test1 = Test2 Then Test2 = 0
                ReturnVar = Test2
            Else
                If IsNumeric(sNumber) Then
                    ReturnVar = CInt(sNumber)
                Else
                    ReturnVar = CInt([Enum].Parse(GetType(eNumber), sNumber))
                End If
            End If
        Catch
            ReturnVar = 0
        End Try
        Return ReturnVar > 0
    End Function

    ''' <summary>
    ''' Returns 0 when parsing fails or there are more than two words. A single word is read as
    ''' digits or an eNumber name; in date mode it first loses its ordinal ending. With two words,
    ''' both are read as eNumber names, and in date mode only the second is converted. A first value
    ''' under 10 multiplies and a larger one adds, so values 3 and 100 give 300, and values 20 and 5
    ''' give 25.
    ''' </summary>
    Public Function WordToNumber(ByVal sNumber As String, Optional ByVal IsADate As Boolean = False) As Int32
        Dim returnVar As Integer
        Dim NumberArray() As String
        Dim FirstHalf As Integer = 0
        Dim SecondHalf As Integer = 0
        Try
            NumberArray = sNumber.Split(CChar(Space(1)))

            Select Case NumberArray.Length
                Case 1
                    If IsADate Then
                        sNumber = ConvertDateToNumber(sNumber)
                    End If
                    If IsNumeric(sNumber) Then
                        returnVar = CInt(sNumber)
                    Else
                        returnVar = CInt([Enum].Parse(GetType(eNumber), sNumber))
                    End If
                Case 2
                    If IsADate Then
                        NumberArray(1) = ConvertDateToNumber(NumberArray(1))
                    End If
                    FirstHalf = CInt([Enum].Parse(GetType(eNumber), NumberArray(0)))
                    SecondHalf = CInt([Enum].Parse(GetType(eNumber), NumberArray(1)))
                    If FirstHalf < 10 Then
                        returnVar = FirstHalf * SecondHalf
                    Else
                        returnVar = FirstHalf + SecondHalf
                    End If
            End Select
        Catch
            returnVar = 0
        End Try
        Return returnVar
    End Function

    ''' <summary>
    ''' Irregular ordinals map to their cardinal words. Any other input has every "th" removed, so
    ''' fourth gives four and 4th gives 4, and words without "th" come back unchanged.
    ''' </summary>
    Private Function ConvertDateToNumber(ByVal sNumber As String) As String
        Select Case sNumber
            Case "first"
                sNumber = "one"
            Case "second"
                sNumber = "two"
            Case "third"
                sNumber = "three"
            Case "fifth"
                sNumber = "five"
            Case "eighth"
                sNumber = "eight"
            Case "ninth"
                sNumber = "nine"
            Case Else
                sNumber = sNumber.Replace("th", "")
        End Select
        Return sNumber
    End Function

#End Region


End Module
End Namespace
