' Starts the program by loading settings, then running the main form. On load, the form rebuilds
' the logger list: it adds a debug logger only when a debugger is attached, and always adds a file
' logger in the persistent app data directory. Each button opens its own form modally and disposes
' of it when it closes.
Imports RenleTro
Imports Symbol.Audio

Namespace Galaxy_Track
Public Class frmMain

#Region " Windows Form Designer generated code "

    'The main entry point for the application.
    Shared Sub Main()
        ' Settings load before the main form is created, so the form's code can already read them.
        Global.Resources.SettingsModule.Settings.Load()
        System.Windows.Forms.Application.Run(My.Forms.frmMain)

    End Sub

#End Region

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Clearing first leaves only the loggers added below.
        Logger.AppLogger.Clear()
        If System.Diagnostics.Debugger.IsAttached Then
            Logger.AppLogger.Add(New Logger.DebugLogger(Logger.LogLevel.Debug))
        End If
        ' File logging at Notify level is added on every run, whether or not a debugger is
        ' attached.
        Logger.AppLogger.Add(New Logger.FileLogger(Logger.LogLevel.Notify, My.Application.PersistentAppDataDirectory, DebugFileName))

    End Sub

    Private Sub BtnInventory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnInventory.Click
        ' Using disposes of the dialog after ShowDialog returns, because a modal form is only
        ' hidden when it closes.
        Using form As New frmInventory()
            form.ShowDialog()
        End Using
    End Sub

    Private Sub BtnInitContainer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnInitContainer.Click
        Using form As New frmInitContainer()
            form.ShowDialog()
        End Using
    End Sub

    Private Sub BtnInitLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnInitLocation.Click
        Using form As New frmInitLocation()
            form.ShowDialog()
        End Using
    End Sub

    Private Sub BtnLocate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnLocate.Click
        Using form As New frmLocate()
            form.ShowDialog()
        End Using
    End Sub

    Private Sub BtnInvTrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnInvTrl.Click
        Using form As New frmInvTrl()
            form.ShowDialog()
        End Using
    End Sub
End Class
End Namespace
