Option Explicit On
Option Strict On

Namespace Resources
Friend Module CodeHelper
    Public Const PrintablePattern As String = "^[\x20-\x7E]{1,28}$" '1 to 28 printable ascii characters.
    Private Const Version0Pattern As String = "^0 [\x20-\x7E]{28}$" '28 printable characters
    Private Const Version1Pattern As String = "^1 [\x20-\x7E]{28}$" '28 printable characters
    Private Const Version2Pattern As String = "^2 [\x20-\x7E]{28}$" '28 printable characters

    Public Const FlagOnChar As Char = "X"c 'a True flag: "X---" is antenna 1 alone.
    Public Const FlagOffChar As Char = "-"c 'a False flag.
    Public Const BitsPerGroup As Integer = 2 'The first two characters.
    Public Const FlagCount As Integer = 4 'ParseBitString's result: frmInventory reads four entries.

    Friend Enum CodeVersion As Integer
        None
        Version0
        Version1
        Version2
        Level1 'frmInitLocation's site locations.
        Level2 'frmInitLocation's truck / van locations.
    End Enum
    ''' <summary>
    ''' A code is a version digit, a space and exactly 28 printable ASCII characters, 30 in all;
    ''' anything else gives None.
    ''' </summary>
    Public Function GetCodeVersion(ByVal code As String) As CodeVersion

        'Init our return value.
        Dim ret As CodeVersion = CodeVersion.None

        If System.Text.RegularExpressions.Regex.IsMatch(code, Version0Pattern) = True Then
            ret = CodeVersion.Version0
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(code, Version1Pattern) = True Then
            ret = CodeVersion.Version1
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(code, Version2Pattern) = True Then
            ret = CodeVersion.Version2
        End If

        Return ret
    End Function

    ''' <summary>
    ''' True becomes X and False a dash, so {True, False, True} gives "X-X"; an empty array gives
    ''' "".
    ''' </summary>
    Public Function ToBitString(ByVal bits() As Boolean) As String
        Dim ret As String = ""
        For Each b As Boolean In bits
            ret &= If(b, FlagOnChar, FlagOffChar)

        Next
        Return ret
    End Function


    ''' <summary>
    ''' The result always has FlagCount entries; any position not read or not X stays False.
    ''' </summary>
    Public Function ParseBitString(ByVal bitString As String) As Boolean()

        'newly sized array of return values.
        Dim ret(FlagCount - 1) As Boolean

        ' The last two characters are never read, so a string under three characters leaves every
        ' flag False.
        For i As Integer = 0 To bitString.Length - 3
            If i >= ret.Length Then
                Exit For
            Else
                ret(i) = bitString(i) = FlagOnChar
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' A missing file yields an empty list, and blank lines are skipped.
    ''' </summary>
    Friend Function LoadLines(ByVal fileName As String) As System.Collections.Generic.List(Of String)
        Dim ret As New System.Collections.Generic.List(Of String)
        Dim persistentFileName As String = System.IO.Path.Combine(My.Application.PersistentAppDataDirectory, fileName)

        Dim line As String = ""
        Try
            If System.IO.File.Exists(persistentFileName) Then
                Using sr As New System.IO.StreamReader(persistentFileName)
                    While sr.EndOfStream = False
                        line = sr.ReadLine()
                        If String.IsNullOrEmpty(line) = False Then
                            ' From a 30-character line (digit, space, 28-character code) only the
                            ' 28 code characters are kept; one- or two-character lines stay whole.
                            If line.Length > 2 Then
                                ' trash the first two characters.
                                line = line.Substring(2, 28)
                            End If
                            ret.Add(line)
                        End If
                    End While
                End Using
            End If
        Catch ex As Exception
            ' On a read failure the lines gathered so far are still returned.
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "ResolveTidToList({0}):{1}", persistentFileName, ex.Message)
        End Try
        Return ret
    End Function
End Module

End Namespace
