' Defines event payload objects that share a type tag, EventValue, and a free-text UserState. Each
' subclass constructor stores its data in Friend fields and sets EventValue to its matching
' EventType. A receiver can therefore branch on EventValue and cast to the right subclass to read
' the payload. In TPLGenericEventClass the caller picks the tag instead of the class fixing it.
Option Explicit On

Friend Class SimpleEventClass
    ''' <summary>
    ''' The tag tells a receiver which subclass, and so which fields, to expect.
    ''' </summary>
    Enum EventType
        UCDebugInfo
        ErrorTrt
        TPLLoopPosition
        TPLErrorLoop
        DebugSent
        DC
        TPLWriteDone
        TPLLoopOK
        TPLChanged
        AlarmOnBus2
        NeedPolling
        GotEvent
    End Enum
    Public EventValue As EventType
    Public UserState As String
End Class

Friend Class UCDebugInfoClass
    Inherits SimpleEventClass
    Friend m_Message As String
    Friend m_NetID As Integer
    Public Sub New(ByVal Message As String, ByVal NetID As Integer)
        m_NetID = NetID
        m_Message = Message
        EventValue = EventType.UCDebugInfo
    End Sub
End Class
Friend Class errortrtClass
    Inherits SimpleEventClass
    Friend m_DDSContext As String
    Friend m_Number As String
    Friend m_Description As String
    Public Sub New(ByVal Number As String, ByVal Description As String, ByVal DDSContext As String)
        m_Number = Number
        m_Description = Description
        m_DDSContext = DDSContext
        EventValue = EventType.ErrorTrt
    End Sub
End Class
Friend Class TPLLoopPositionClass
    Inherits SimpleEventClass
    Friend m_Key As String
    Friend m_position As Integer
    Public Sub New(ByVal Key As String, ByVal position As Integer)
        m_Key = Key
        m_position = position
        EventValue = EventType.TPLLoopPosition
    End Sub
End Class
Friend Class TPLErrorLoopclass
    Inherits SimpleEventClass
    Friend m_result As Integer
    Friend m_Key As String
    Public Sub New(ByVal result As Integer, ByVal Key As String)
        m_Key = Key
        m_result = result
        EventValue = EventType.TPLErrorLoop
    End Sub

End Class
Friend Class DebugSent
    Inherits SimpleEventClass
    Friend m_str As String
    Public Sub New(ByVal str As String)
        m_str = str
        EventValue = EventType.DebugSent
    End Sub
End Class
Friend Class DCClass
    Inherits SimpleEventClass
    Friend m_str As String
    Public Sub New(ByVal str As String)
        m_str = str
        EventValue = EventType.DC
    End Sub
End Class
Friend Class TPLGenericEventClass
    Inherits SimpleEventClass
    Friend m_event As ClassEventToRaise
    ''' <summary>
    ''' Stores a ClassEventToRaise object and takes the tag as an argument, so this one class can
    ''' carry several kinds of event.
    ''' </summary>
    Public Sub New(ByVal myEvent As ClassEventToRaise, ByVal myEventType As EventType)
        m_event = myEvent
        EventValue = myEventType
    End Sub
End Class
