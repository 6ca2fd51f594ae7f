Namespace Scheduler
    ''' <summary>
    ''' The phone calls of the API. No phone subsystem runs inside this program: there is no
    ''' reference to hand out and no caller or voice mail record; a phone event goes to the event
    ''' engine as a phone trigger for its line.
    ''' </summary>
    Partial Public Class hsapplication

        Private Function GetHSPRef() As Object
            Return Nothing
        End Function

        Private Function LastCallerInfo(ByVal line As Integer) As String
            Return ""
        End Function

        Private Function LastVoiceMailInfo(ByVal MessageInfo As Boolean) As String
            Return ""
        End Function

        Private Sub PhoneEvent(ByVal eline As Integer, ByVal evnum As Integer, ByVal dtmf As String)
            Trigger.TriggerEvalEnqueue(New Classes.clsEventTriggerEval_PHONE() With {.TimeVal = Now, .Phone_Line = eline}, False)
        End Sub

    End Class
End Namespace
