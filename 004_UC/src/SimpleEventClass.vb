''' <summary>
''' Base for event payload objects: EventValue tags which EventType an instance stands for, and
''' UserState holds a free-text note.
''' </summary>
Friend Class SimpleEventClass

    Enum EventType As Integer
        UCDebugInfo
        ErrorTrt
        TPLLoopPosition
        TPLErrorLoop
        DebugSent
        DC
        TPLWriteDone
        TPLoopOK
        TPLChanged
        AlarmOnBus2
        NeedPolling
        GotEvent
    End Enum

    Public EventValue As EventType
    Public UserState As String   '  like comment , Reply to ,...

End Class
