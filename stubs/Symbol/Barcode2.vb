' Stand-in for the handheld's barcode scanner API (Symbol.Barcode2), which can't be had here. The
' scanner is the program's standard input: while a scan is started, each line typed is one
' barcode read. Lines typed while no scan is started are dropped, as the scanner is not reading.
Namespace Symbol.Barcode2

    Public Enum Results
        SUCCESS
        CANCELED
        NO_DATA
        E_NOT_STARTED
        E_SCANNER_POWER_OFF
    End Enum

    Public Enum States
        DISABLED
        ENABLED
        STARTED
    End Enum

    Public Class ScanData
        Private mResult As Results
        Private mText As String

        Friend Sub New(ByVal Result As Results, ByVal Text As String)
            mResult = Result
            mText = Text
        End Sub

        Public ReadOnly Property Result As Results
            Get
                Return mResult
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return mText
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The reads of one scan event; a line of standard input gives one.
    ''' </summary>
    Public Class ScanDataCollection
        Private mItems As New List(Of ScanData)

        Friend Sub New(ByVal First As ScanData)
            mItems.Add(First)
        End Sub

        Public Function GetFirst() As ScanData
            Return mItems(0)
        End Function
    End Class

    Public Class StatusData
        Private mState As States

        Friend Sub New(ByVal State As States)
            mState = State
        End Sub

        Public ReadOnly Property State As States
            Get
                Return mState
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The scanner. OnScan and OnStatus are raised on the thread that enabled it (through its
    ''' SynchronizationContext, the form's UI thread), or on the reader thread when it has none.
    ''' </summary>
    Public Class Barcode2
        ''' <summary>
        ''' The scanner that has a scan started, or Nothing; standard input feeds only that one.
        ''' </summary>
        Private Shared mScanning As Barcode2
        Private Shared mReaderThread As Thread
        Private Shared ReadOnly mLock As New Object

        Private mContext As SynchronizationContext
        Private mContinuous As Boolean

        Public Event OnScan(ByVal ScanDataCollection As ScanDataCollection)
        Public Event OnStatus(ByVal StatusData As StatusData)

        ''' <summary>
        ''' Makes the scanner ready and starts reading standard input once per process, on a
        ''' background thread that does not keep the process alive.
        ''' </summary>
        Public Sub Enable()
            mContext = SynchronizationContext.Current
            SyncLock mLock
                If mReaderThread Is Nothing Then
                    mReaderThread = New Thread(AddressOf ReadLines)
                    mReaderThread.IsBackground = True
                    mReaderThread.Start()
                End If
            End SyncLock
            RaiseStatus(States.ENABLED)
        End Sub

        Public Sub Disable()
            ScanCancel()
            RaiseStatus(States.DISABLED)
        End Sub

        ''' <summary>
        ''' Starts a scan: the next line typed is read. A continuous scan goes on reading every
        ''' line until ScanCancel.
        ''' </summary>
        Public Sub Scan(ByVal Continuous As Boolean)
            SyncLock mLock
                mContinuous = Continuous
                mScanning = Me
            End SyncLock
            RaiseStatus(States.STARTED)
        End Sub

        ''' <summary>
        ''' Ends a started scan; its pending read completes as CANCELED.
        ''' </summary>
        Public Sub ScanCancel()
            SyncLock mLock
                If mScanning IsNot Me Then Return
                mScanning = Nothing
            End SyncLock
            Raise(New ScanDataCollection(New ScanData(Results.CANCELED, Nothing)))
            RaiseStatus(States.ENABLED)
        End Sub

        Private Shared Sub ReadLines()
            Dim Line As String = Console.In.ReadLine()
            While Line IsNot Nothing
                Dim Target As Barcode2
                Dim Ended As Boolean = False
                SyncLock mLock
                    Target = mScanning
                    If Target IsNot Nothing AndAlso Not Target.mContinuous Then
                        mScanning = Nothing
                        Ended = True
                    End If
                End SyncLock
                If Target IsNot Nothing Then
                    Target.Raise(New ScanDataCollection(New ScanData(Results.SUCCESS, Line)))
                    If Ended Then Target.RaiseStatus(States.ENABLED)
                End If
                Line = Console.In.ReadLine()
            End While
        End Sub

        Private Sub RaiseStatus(ByVal State As States)
            Post(Sub() RaiseEvent OnStatus(New StatusData(State)))
        End Sub

        Private Sub Raise(ByVal Data As ScanDataCollection)
            Post(Sub() RaiseEvent OnScan(Data))
        End Sub

        Private Sub Post(ByVal Action As Action)
            If mContext Is Nothing Then
                Action()
            Else
                mContext.Post(Sub(State) Action(), Nothing)
            End If
        End Sub
    End Class

End Namespace
