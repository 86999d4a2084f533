Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices

Namespace Resources
''' <summary>
''' Keeps the module name out of IntelliSense, so callers see Settings as a bare member.
''' </summary>
<HideModuleName()> _
Friend Module SettingsModule

    Friend ReadOnly Property Settings() As PersistentSettings
        Get
            ' Reads the shared Instance on every access rather than caching it here.
            Return PersistentSettings.Instance
        End Get
    End Property

End Module
End Namespace
