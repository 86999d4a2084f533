Namespace My

    Partial Friend Module MyProject
        '''<summary>
        ''' Returns the Application object.
        '''</summary>
        Friend ReadOnly Property Application() As My.AppBase
            Get
                ' Exposes the single shared AppBase; every call returns the same instance.
                Return My.AppBase.Default
            End Get
        End Property
    End Module

End Namespace
