' Stand-in for the handheld's RFID API (Symbol.RFID3), which can't be had here: the reader's
' events. ReadNotify is raised for each read of a tag being located, from the reader's thread;
' StatusNotify for the start and end of locating, when those notifications are turned on.
Namespace Symbol.RFID3

    Public Class Events

        Public Delegate Sub ReadNotifyHandler(ByVal sender As Object, ByVal args As ReadEventArgs)
        Public Delegate Sub StatusNotifyHandler(ByVal sender As Object, ByVal args As StatusEventArgs)

        Public Enum STATUS_EVENT_TYPE
            ACCESS_START_EVENT
            ACCESS_STOP_EVENT
            ANTENNA_EVENT
            BUFFER_FULL_EVENT
            BUFFER_FULL_WARNING_EVENT
            DISCONNECTION_EVENT
            GPI_EVENT
            HANDHELD_TRIGGER_EVENT
            INVENTORY_START_EVENT
            INVENTORY_STOP_EVENT
        End Enum

        ''' <summary>
        ''' Tells that reads wait in the reader's buffer; Actions.GetReadTags takes them.
        ''' </summary>
        Public Class ReadEventArgs
            Inherits EventArgs
        End Class

        Public Class StatusEventData
            Private mStatusEventType As STATUS_EVENT_TYPE

            Friend Sub New(ByVal StatusEventType As STATUS_EVENT_TYPE)
                mStatusEventType = StatusEventType
            End Sub

            Public ReadOnly Property StatusEventType As STATUS_EVENT_TYPE
                Get
                    Return mStatusEventType
                End Get
            End Property
        End Class

        Public Class StatusEventArgs
            Inherits EventArgs

            Private mStatusEventData As StatusEventData

            Friend Sub New(ByVal StatusEventType As STATUS_EVENT_TYPE)
                mStatusEventData = New StatusEventData(StatusEventType)
            End Sub

            Public ReadOnly Property StatusEventData As StatusEventData
                Get
                    Return mStatusEventData
                End Get
            End Property
        End Class

        Public Event ReadNotify As ReadNotifyHandler
        Public Event StatusNotify As StatusNotifyHandler

        ''' <summary>
        ''' Reads go to the buffer that GetReadTags empties whether this is set or not.
        ''' </summary>
        Public Property AttachTagDataWithReadEvent As Boolean
        Public Property NotifyBufferFullWarningEvent As Boolean
        Public Property NotifyBufferFullEvent As Boolean
        Public Property NotifyReaderDisconnectEvent As Boolean
        Public Property NotifyAccessStartEvent As Boolean
        Public Property NotifyAccessStopEvent As Boolean
        Public Property NotifyInventoryStartEvent As Boolean
        Public Property NotifyInventoryStopEvent As Boolean
        Public Property NotifyReaderExceptionEvent As Boolean

        Friend Sub RaiseReadNotify(ByVal Sender As Object)
            RaiseEvent ReadNotify(Sender, New ReadEventArgs())
        End Sub

        Friend Sub RaiseStatusNotify(ByVal Sender As Object, ByVal StatusEventType As STATUS_EVENT_TYPE)
            RaiseEvent StatusNotify(Sender, New StatusEventArgs(StatusEventType))
        End Sub

    End Class

End Namespace
