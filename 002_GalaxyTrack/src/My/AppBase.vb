' Exposes one shared application object. Its Info member reads metadata from an assembly, and its
' directory properties derive names from that assembly's name.
Namespace My

    Public Class AppBase
        Public Const BaseAppDataDirectory As String = "\Application Data"
        Public Const BasePersistantAppDataDirectory As String = "\Application"
        Public ReadOnly Info As AssyInfo
        ''' <summary>
        ''' Created when AppBase's shared state is first initialized, so Default hands every caller
        ''' this same object.
        ''' </summary>
        Private Shared defaultInstance As New AppBase()

        Public Sub New()
            Info = New AssyInfo()
        End Sub

        '''<summary>
        ''' Returns the shared instance.
        '''</summary>
        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return defaultInstance
            End Get
        End Property

        '''<summary>
        ''' Returns the application's data directory.
        '''</summary>
        Public ReadOnly Property AppDataDirectory() As String
            Get
                ' Path.Combine returns the second part unchanged when the first is empty, so this
                ' yields the bare assembly name as a relative path.
                Return System.IO.Path.Combine("", Info.AssemblyName)
            End Get
        End Property

        '''<summary>
        ''' Returns the application's persistent data directory.
        '''</summary>
        Public ReadOnly Property PersistentAppDataDirectory() As String
            Get
                Return System.IO.Path.Combine("", Info.AssemblyName)
            End Get
        End Property
    End Class

End Namespace
