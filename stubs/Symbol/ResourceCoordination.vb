' Stand-in for the handheld's trigger API (Symbol.ResourceCoordination), which can't be had here.
' The trigger is the F8 key of the program's own keyboard: pressing it in any of the program's
' windows pulls the trigger, letting it go releases it. An application-wide message filter
' watches WM_KEYDOWN and WM_KEYUP for that key.
Namespace Symbol.ResourceCoordination

    ''' <summary>
    ''' The program indexes TriggerDevice.AvailableTriggers with Scanner, so it is the first.
    ''' </summary>
    Public Enum TriggerType
        Scanner = 0
    End Enum

    ''' <summary>
    ''' The pulled trigger has one value and the released trigger another; each has the names
    ''' both inventory screens use.
    ''' </summary>
    Public Enum TriggerState
        Released = 0
        DOWN = Released
        Pressed = 1
        UP = Pressed
    End Enum

    Public Class TriggerEventArgs
        Inherits EventArgs

        Private mNewState As TriggerState

        Public Sub New(ByVal NewState As TriggerState)
            mNewState = NewState
        End Sub

        Public ReadOnly Property NewState As TriggerState
            Get
                Return mNewState
            End Get
        End Property
    End Class

    Public Class TriggerDevice
        Private Shared mAvailableTriggers As TriggerDevice() = {New TriggerDevice(Keys.F8)}

        Private mKey As Keys

        Private Sub New(ByVal Key As Keys)
            mKey = Key
        End Sub

        ''' <summary>
        ''' The one trigger: the F8 key.
        ''' </summary>
        Public Shared ReadOnly Property AvailableTriggers As TriggerDevice()
            Get
                Return mAvailableTriggers
            End Get
        End Property

        Friend ReadOnly Property Key As Keys
            Get
                Return mKey
            End Get
        End Property
    End Class

    Public Class Trigger
        Implements IDisposable
        Implements IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101

        Private mDevice As TriggerDevice
        Private mState As TriggerState = TriggerState.Released

        Public Event Stage2Notify As EventHandler(Of TriggerEventArgs)

        ''' <summary>
        ''' Watches the key from now on, in every window of the calling thread's message loop.
        ''' </summary>
        Public Sub New(ByVal Device As TriggerDevice)
            mDevice = Device
            Application.AddMessageFilter(Me)
        End Sub

        ''' <summary>
        ''' No other application shares the program's keyboard, so nobody holds the key exclusively.
        ''' </summary>
        Public ReadOnly Property IsExclusive As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A key has both a press and a release to report.
        ''' </summary>
        Public ReadOnly Property IsStage2Supported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' No other application reads the program's keyboard.
        ''' </summary>
        Public ReadOnly Property IsStage2InUse As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Raises Stage2Notify when the key goes down or up; the key's auto-repeat is not a new
        ''' pull. The key still reaches the window that has it.
        ''' </summary>
        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If (m.Msg = WM_KEYDOWN OrElse m.Msg = WM_KEYUP) AndAlso (m.WParam.ToInt32() And Keys.KeyCode) = mDevice.Key Then
                Dim NewState As TriggerState = If(m.Msg = WM_KEYDOWN, TriggerState.Pressed, TriggerState.Released)
                If NewState <> mState Then
                    mState = NewState
                    RaiseEvent Stage2Notify(Me, New TriggerEventArgs(NewState))
                End If
            End If
            Return False
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Application.RemoveMessageFilter(Me)
        End Sub
    End Class

End Namespace
