Imports System.Drawing
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Windows.Forms

    ''' <summary>
    ''' Checks the text of registered controls. Each check runs on the control's current text, and
    ''' ControlValidated is raised with its result whenever that text changes.
    ''' </summary>
    Public Class FormValidator

        ''' <summary>
        ''' The back colour of a control whose text fails its check, when it was registered with
        ''' HighlightInvalid True.
        ''' </summary>
        Public Shared ReadOnly InvalidColor As Color = Color.LightPink

        Private Class Entry
            Public IsValid As Func(Of String, Boolean)
            Public HighlightInvalid As Boolean
            Public NormalColor As Color
        End Class

        Private mEntries As New Dictionary(Of Control, Entry)

        Public Event ControlValidated(ByVal sender As Control, ByVal isValid As Boolean)

        ''' <summary>
        ''' Shows Value with Decimals decimals in the box, then accepts a number (current culture,
        ''' no exponent or group separators) from Min to Max inclusive with at most Decimals
        ''' decimals.
        ''' AllowEmpty: True accepts an empty box as well; False (frmConfig) rejects it.
        ''' HighlightInvalid: True gives the box InvalidColor while its text fails, and its own
        ''' colour back once it passes; False leaves the colour alone.
        ''' </summary>
        Public Sub AddDouble(ByVal Box As TextBox, ByVal Value As Double, ByVal Min As Double, ByVal Max As Double, ByVal Decimals As Integer, ByVal AllowEmpty As Boolean, ByVal HighlightInvalid As Boolean)
            Dim Culture As CultureInfo = CultureInfo.CurrentCulture
            Dim Pattern As String = "^[-+]?[0-9]+(" & Regex.Escape(Culture.NumberFormat.NumberDecimalSeparator) & "[0-9]{0," & Decimals.ToString() & "})?$"
            Add(Box, Value.ToString("F" & Decimals.ToString(), Culture), _
                Function(Text As String) (AllowEmpty AndAlso Text.Length = 0) OrElse _
                    (Regex.IsMatch(Text, Pattern) AndAlso Min <= Double.Parse(Text, Culture) AndAlso Double.Parse(Text, Culture) <= Max), _
                HighlightInvalid)
        End Sub

        ''' <summary>
        ''' Shows Value in the control, then accepts text that Pattern matches (the pattern alone
        ''' decides about empty text). HighlightInvalid as in AddDouble.
        ''' </summary>
        Public Sub AddCustomRegEx(ByVal Ctrl As Control, ByVal Value As String, ByVal Pattern As String, ByVal HighlightInvalid As Boolean)
            Add(Ctrl, Value, Function(Text As String) Regex.IsMatch(Text, Pattern), HighlightInvalid)
        End Sub

        ''' <summary>
        ''' Whether the control's current text passes its check. The control must be registered.
        ''' </summary>
        Public Function IsControlValid(ByVal Ctrl As Control) As Boolean
            Return mEntries(Ctrl).IsValid(Ctrl.Text)
        End Function

        ''' <summary>
        ''' True when every registered control passes (and when none is registered).
        ''' </summary>
        Public ReadOnly Property AllControlsAreValid() As Boolean
            Get
                For Each Ctrl As Control In mEntries.Keys
                    If Not IsControlValid(Ctrl) Then Return False
                Next Ctrl
                Return True
            End Get
        End Property

        Private Sub Add(ByVal Ctrl As Control, ByVal Value As String, ByVal IsValid As Func(Of String, Boolean), ByVal HighlightInvalid As Boolean)
            mEntries(Ctrl) = New Entry With {.IsValid = IsValid, .HighlightInvalid = HighlightInvalid, .NormalColor = Ctrl.BackColor}
            Ctrl.Text = Value
            Check(Ctrl)
            AddHandler Ctrl.TextChanged, AddressOf Control_TextChanged
        End Sub

        Private Function Check(ByVal Ctrl As Control) As Boolean
            Dim Valid As Boolean = IsControlValid(Ctrl)
            Dim E As Entry = mEntries(Ctrl)
            If E.HighlightInvalid Then Ctrl.BackColor = If(Valid, E.NormalColor, InvalidColor)
            Return Valid
        End Function

        Private Sub Control_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Ctrl As Control = DirectCast(sender, Control)
            RaiseEvent ControlValidated(Ctrl, Check(Ctrl))
        End Sub

    End Class

End Namespace
