''' <summary>
''' The kinds of message WriteMessage sends to the log; the name without its trailing "_" is the
''' log type.
''' </summary>
Public Enum MessageType
    Error_
End Enum

Public Module MessageWriter
    ''' <summary>
    ''' Writes msg to the log under the message type's name (MessageType.Error_ logs as "Error").
    ''' </summary>
    Public Sub WriteMessage(ByVal msg As String, ByVal mType As MessageType)
        WriteMon(mType.ToString.TrimEnd("_"c), msg)
    End Sub
End Module
