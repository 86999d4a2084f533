Namespace Galaxy_Track
Public Class LocationInventory
    Public CurrentLocationLevel1 As String
    Public CurrentLocationLevel2 As String
    ''' <summary>
    ''' SortedList keys must be unique; Add with an existing key throws, so a rescanned key should
    ''' update its TagLocation rather than be added again.
    ''' </summary>
    Public TagList As New System.Collections.Generic.SortedList(Of String, TagLocation)

    Public ReadOnly Property CanProcessContainers() As Boolean
        'Scanning of Containers is allowed if the Location Level2 has been scanned, or Level 2 is not being used, AND
        'we have not Processed a Single tag at the Location Level 2 (See CanProcessLocationLevel2)
        Get
            If String.IsNullOrEmpty(Me.CurrentLocationLevel1) OrElse String.IsNullOrEmpty(Me.CurrentLocationLevel2) Then
                Return True
            Else
                Return True    'For now this will always return true.
            End If
        End Get
    End Property

    Public ReadOnly Property CanProcessLocationLevel2() As Boolean
        Get
            ' True only once a Level 1 location is set; the Level 2 value plays no part here.
            Return (String.IsNullOrEmpty(Me.CurrentLocationLevel1) = False)
        End Get
    End Property

    Public ReadOnly Property CanProcessLocationLevel1() As Boolean
        Get
            Return String.IsNullOrEmpty(CurrentLocationLevel1)
        End Get
    End Property

End Class

Public Class TagLocation
    Public LocationLevel1 As String
    Public LocationLevel2 As String
    Public ContainerId As String
    Public TimeStamp As Date
    Private mRSSI As Integer = 0
    Public TagAct As LLRPControl.TagActivity
    Public ListIndex As Integer = 0

    'Constructor
    Public Sub New(ByVal LocLevel1 As String, ByVal LocLevel2 As String, ByVal ContainerId As String, ByVal TagAct As LLRPControl.TagActivity)
        Me.LocationLevel1 = LocLevel1
        Me.LocationLevel2 = LocLevel2
        Me.ContainerId = ContainerId
        Me.TagAct = TagAct
        Me.TimeStamp = Now()
        ' The first read's signal seeds the maximum, so later reads must beat it to move the tag.
        Me.mRSSI = TagAct.RSSI
    End Sub

    'Return True if we changed the location name'
    Public Function UpdateLocation(ByVal Level2Location As String, ByVal TagAct As LLRPControl.TagActivity) As Boolean
        Dim RetVal As Boolean = False
        ' Strictly greater: a tie keeps the earlier location and time. With -60 stored, a -55 read
        ' moves the tag, a -60 read does not. Level 1 never changes here.
        If TagAct.RSSI > mRSSI Then
            Me.LocationLevel2 = Level2Location
            Me.mRSSI = TagAct.RSSI
            Me.TimeStamp = Now()
            RetVal = True
        End If
        Return RetVal
    End Function

    Public Property MaxRSSI As Integer
        Get
            Return mRSSI
        End Get
        Set(ByVal value As Integer)
            ' Only raises the maximum; a weaker value is ignored, and location and time stay as
            ' they are.
            If value > mRSSI Then
                mRSSI = value
            End If
        End Set
    End Property

End Class
End Namespace
