Imports Symbol.Barcode2
Imports RenleTro.Logger

Namespace RFID.Motorola
    ''' <summary>
    ''' The handheld's barcode scanner for a screen: InitBarcode enables it, StartScan and StopScan
    ''' start and end a scan, TermBarcode disables it. Reads and status come as Barcode2's OnScan
    ''' and OnStatus events.
    ''' </summary>
    Public Class BarcodeControl
        Private mBarcode2 As New Barcode2

        Public ReadOnly Property Barcode2 As Barcode2
            Get
                Return mBarcode2
            End Get
        End Property

        ''' <summary>
        ''' Returns False when the scanner cannot be enabled.
        ''' </summary>
        Public Function InitBarcode() As Boolean
            Try
                mBarcode2.Enable()
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Barcode enable failed: {0}", ex.Message)
                Return False
            End Try
        End Function

        Public Sub TermBarcode()
            mBarcode2.Disable()
        End Sub

        ''' <summary>
        ''' A single scan ends after one read; a continuous one reads until StopScan.
        ''' </summary>
        Public Sub StartScan(Optional ByVal Continuous As Boolean = False)
            mBarcode2.Scan(Continuous)
        End Sub

        ''' <summary>
        ''' Ends a started scan; a pending read completes as CANCELED.
        ''' </summary>
        Public Sub StopScan()
            mBarcode2.ScanCancel()
        End Sub
    End Class
End Namespace
