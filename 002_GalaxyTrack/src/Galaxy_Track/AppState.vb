Namespace Galaxy_Track

''' <summary>
''' Program-wide constants: the antenna count, the log formats frmInvTrl writes its errors with and
''' the log file frmMain opens.
''' </summary>
Friend Module AppState

    ''' <summary>
    ''' Twice the antennas frmInvTrl loops over (frmConfig's two).
    ''' </summary>
    Public Const MaxAntennaSupported As Integer = 4

    ''' <summary>
    ''' The log file, in the program's data folder.
    ''' </summary>
    Public Const DebugFileName As String = "GalaxyTrack.log"

    ''' <summary>
    ''' Log formats; {0} is the argument the caller passes with them.
    ''' </summary>
    Public NotInheritable Class EnumErrCode
        Public Const ERR_DEVICE_TRIGGER_EXCLUSIVE As String = "Trigger is in exclusive use."
        Public Const ERR_SCANNER_TRIGGER_STAGE2_INUSE As String = "Trigger is in use by another application."
        Public Const INFO_CREATING_DEVICE_TRIGGER As String = "Begin Initialize Trigger Inventory."
        Public Const ERR_DEVICE_TRIGGER_STAGE2_NOT_SUPPORTED As String = "Trigger does not support Stage 2 notifications."
        Public Const ERR_EXCEPTION As String = "Exception: {0}"
        Public Const ERR_DB_EXCEPTION As String = "Trailer inventory not saved: {0}"
    End Class

End Module

''' <summary>
''' The receive sensitivity (dBm) frmInvTrl passes for an enabled antenna; 0, as frmInventory
''' passes.
''' </summary>
Friend Enum AntennaState As Integer
    enable = 0
End Enum

End Namespace
