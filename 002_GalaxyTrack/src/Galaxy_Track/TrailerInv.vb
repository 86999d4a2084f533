Namespace Galaxy_Track
Public Class TrailerInv

    Public TrailerNbr As String
    Public ShipmentNbr As String
    Public ContainerID As String
    Public InventoryDate As Date

    'Contructors
    Public Sub New()
    End Sub

    'Constructor
    Public Sub New(ByVal pTrlNbr As String, ByVal pShipNbr As String, ByVal pContainerId As String, ByVal pInvDte As Date)
        TrailerNbr = pTrlNbr
        ShipmentNbr = pShipNbr
        ContainerID = pContainerId
        InventoryDate = pInvDte
    End Sub

    ''' <summary>
    ''' Containers are gated on the trailer and shipment both being filled in.
    ''' </summary>
    Public ReadOnly Property CanProcessContainers() As Boolean
        'Scanning of Containers is only allowed if the Trailer, Shipment, and Invoice Date
        'have been scanned
        Get
            If String.IsNullOrEmpty(Me.TrailerNbr) OrElse String.IsNullOrEmpty(Me.ShipmentNbr) OrElse Me.InventoryDate = Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property CanProcessShipmentNbr() As Boolean
        'Scanning of a Display code -- containing a Shipment Number -- is only allowed if we the trailer
        'has been scanned.
        Get
            ' Only the trailer is checked, so a shipment may be scanned again after one is set.
            Return (String.IsNullOrEmpty(Me.TrailerNbr) = False)
        End Get
    End Property

    Public ReadOnly Property CanProcessTrailerNbr() As Boolean
        Get
            ' Steps run in order: inventory date, trailer, shipment, then containers.
            Return (Me.InventoryDate <> Nothing)
        End Get
    End Property

    Public ReadOnly Property CanProcessInventoryDate() As Boolean
        Get
            Return (Me.InventoryDate = Nothing)
        End Get
    End Property

End Class
End Namespace
