Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports RenleTro.Windows.Forms

Namespace Library
    Public Class FormValidatorTests
        <Fact>
        Public Sub PowerBoxAcceptsOnlyNumbersInRangeWithTwoDecimals()
            Dim Saved As CultureInfo = Thread.CurrentThread.CurrentCulture
            ' The invariant culture makes the text use a decimal dot, so "30.00" and "12.25" read
            ' the same on any machine.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Try
                ' As frmConfig.LoadConfigData sets it up.
                Dim Validator As New FormValidator()
                Dim Box As New TextBox()
                Dim Normal As Drawing.Color = Box.BackColor
                Dim Seen As New List(Of Boolean)
                AddHandler Validator.ControlValidated, Sub(sender As Control, isValid As Boolean) Seen.Add(isValid)
                ' The box starts at 30, is limited to 0 through 30 and allows 2 decimals; the
                ' start value is written with two decimals, which gives "30.00".
                Validator.AddDouble(Box, 30, 0.0, 30.0, 2, False, True)
                Assert.Equal("30.00", Box.Text)
                Assert.True(Validator.IsControlValid(Box))

                ' Each text fails for its own reason: 30.5 is above the maximum, abc is not a
                ' number, 12.255 has three decimals, -1 is below the minimum and the empty text
                ' has no value.
                For Each Text As String In New String() {"30.5", "abc", "12.255", "-1", ""}
                    Box.Text = Text
                    Assert.False(Validator.IsControlValid(Box), Text)
                Next Text
                ' The box keeps InvalidColor after the last failure.
                Assert.Equal(FormValidator.InvalidColor, Box.BackColor)
                Box.Text = "12.25"
                Assert.True(Validator.IsControlValid(Box))
                ' A value that passes restores the box's original BackColor.
                Assert.Equal(Normal, Box.BackColor)
                ' The list starts with a False, so nothing was recorded for the check made before
                ' the loop; then come five failures and one success.
                Assert.Equal(New Boolean() {False, False, False, False, False, True}, Seen.ToArray())
            Finally
                Thread.CurrentThread.CurrentCulture = Saved
            End Try
        End Sub

        <Fact>
        Public Sub BarcodeBoxMakesTheFormValidOnlyWhenItMatches()
            ' As frmInitContainer sets it up, beside a box that passes.
            Dim Validator As New FormValidator()
            Dim Barcode As New TextBox()
            Dim Other As New TextBox()
            Validator.AddCustomRegEx(Other, "x", "^x$", False)
            ' The barcode must be exactly TYH followed by five digits, and it starts empty, so it
            ' fails at once.
            Validator.AddCustomRegEx(Barcode, String.Empty, "^TYH\d{5}$", True)
            ' A single failing control is enough to make the whole form invalid.
            Assert.False(Validator.AllControlsAreValid)
            Barcode.Text = "TYH1234"
            ' TYH1234 has only four digits, so \d{5} fails.
            Assert.False(Validator.AllControlsAreValid)
            Barcode.Text = "TYH12345"
            Assert.True(Validator.AllControlsAreValid)
            Other.Text = "y"
            Assert.False(Validator.AllControlsAreValid)
            ' This check made through AllControlsAreValid does not turn the failing box
            ' InvalidColor.
            Assert.NotEqual(FormValidator.InvalidColor, Other.BackColor)
        End Sub
    End Class
End Namespace
