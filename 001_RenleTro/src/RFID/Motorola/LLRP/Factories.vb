Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RFID.Motorola.LLRP

    ''' <summary>
    ''' Hooks the reader vendor's custom message (LLRP type 1023) into the LLRP client's decoding.
    ''' </summary>
    Public NotInheritable Class MessageFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' From now on a CUSTOM_MESSAGE from the reader decodes into CUSTOM_MESSAGE instead of a
        ''' plain Message.
        ''' </summary>
        Public Shared Sub Register()
            Message.Register(MessageType.CUSTOM_MESSAGE, Function() New CUSTOM_MESSAGE())
        End Sub
    End Class

    ''' <summary>
    ''' Hooks the reader vendor's custom parameter (LLRP type 1023) into the LLRP client's decoding.
    ''' </summary>
    Public NotInheritable Class ParameterFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' From now on a Custom parameter from the reader decodes into Custom instead of a plain
        ''' Parameter.
        ''' </summary>
        Public Shared Sub Register()
            Parameter.Register(ParameterType.Custom, Function() New Custom())
        End Sub
    End Class

End Namespace
