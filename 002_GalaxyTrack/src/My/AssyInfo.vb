' Reads identity and descriptive metadata from an assembly captured at construction. Each
' descriptive string property fetches its attribute through GetAttribute on first read and caches
' the text in a protected field. Nothing marks a value not yet read, and an empty string marks a
' missing attribute. Name, version and directory are instead recomputed from the assembly on every
' call.
Namespace My

    Public Class AssyInfo
        ''' <summary>
        ''' This initializer runs as part of each constructor call, so it holds the assembly of the
        ''' code that created the instance, such as AppBase's constructor.
        ''' </summary>
        Protected mAssembly As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
        Protected mAssemblyName As String
        Protected mCompanyName As String
        Protected mCopyright As String
        Protected mDescription As String
        Protected mDirectoryPath As String
        Protected mProductName As String
        Protected mTitle As String
        Protected mTrademark As String
        Protected mVersion As Version
        ''' <summary>
        ''' This is a separate AppBase, built when AssyInfo's shared state is first initialized. It
        ''' is not the object AppBase.Default returns, and constructing it creates another AssyInfo.
        ''' </summary>
        Private Shared defaultInstance As New AppBase()

        '''<summary>
        ''' Returns the shared application instance.
        '''</summary>
        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return defaultInstance
            End Get
        End Property

        '''<summary>
        ''' Returns the assembly name.
        '''</summary>
        ReadOnly Property AssemblyName() As String
            Get
                Return mAssembly.GetName.Name
            End Get
        End Property

        '''<summary>
        ''' Returns the application's company.
        '''</summary>
        ReadOnly Property CompanyName() As String
            Get
                If mCompanyName Is Nothing Then
                    ' CType on a Nothing result yields Nothing rather than throwing, which the
                    ' check below relies on.
                    Dim attr As Reflection.AssemblyCompanyAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyCompanyAttribute)), Reflection.AssemblyCompanyAttribute)
                    If attr Is Nothing Then
                        mCompanyName = ""
                    Else
                        mCompanyName = attr.Company
                    End If
                End If
                Return mCompanyName
            End Get
        End Property

        '''<summary>
        ''' Returns the application's copyright.
        '''</summary>
        ReadOnly Property Copyright() As String
            Get
                If mCopyright Is Nothing Then
                    Dim attr As Reflection.AssemblyCopyrightAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyCopyrightAttribute)), Reflection.AssemblyCopyrightAttribute)
                    If attr Is Nothing Then
                        mCopyright = ""
                    Else
                        mCopyright = attr.Copyright
                    End If
                End If
                Return mCopyright
            End Get
        End Property

        '''<summary>
        ''' Returns the application's description.
        '''</summary>
        ReadOnly Property Description() As String
            Get
                If mDescription Is Nothing Then
                    Dim attr As Reflection.AssemblyDescriptionAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyDescriptionAttribute)), Reflection.AssemblyDescriptionAttribute)
                    If attr Is Nothing Then
                        mDescription = ""
                    Else
                        mDescription = attr.Description
                    End If
                End If
                Return mDescription
            End Get
        End Property

        '''<summary>
        ''' Returns the application's directory path.
        '''</summary>
        ReadOnly Property DirectoryPath() As String
            Get
                ' Takes the first module's full file path and strips the file name, so a module at
                ' \Program\App.exe yields \Program.
                Return System.IO.Path.GetDirectoryName(mAssembly.GetModules()(0).FullyQualifiedName)
            End Get
        End Property

        '''<summary>
        ''' Returns the application's product name.
        '''</summary>
        ReadOnly Property ProductName() As String
            Get
                If mProductName Is Nothing Then
                    Dim attr As Reflection.AssemblyProductAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyProductAttribute)), Reflection.AssemblyProductAttribute)
                    If attr Is Nothing Then
                        mProductName = ""
                    Else
                        mProductName = attr.Product
                    End If
                End If
                Return mProductName
            End Get
        End Property

        '''<summary>
        ''' Returns the application's title.
        '''</summary>
        ReadOnly Property Title() As String
            Get
                If mTitle Is Nothing Then
                    Dim attr As Reflection.AssemblyTitleAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyTitleAttribute)), Reflection.AssemblyTitleAttribute)
                    If attr Is Nothing Then
                        mTitle = ""
                    Else
                        mTitle = attr.Title
                    End If
                End If
                Return mTitle
            End Get
        End Property

        '''<summary>
        ''' Returns the application's trademark.
        '''</summary>
        ReadOnly Property Trademark() As String
            Get
                If mTrademark Is Nothing Then
                    Dim attr As Reflection.AssemblyTrademarkAttribute = CType(Me.GetAttribute(GetType(Reflection.AssemblyTrademarkAttribute)), Reflection.AssemblyTrademarkAttribute)
                    If attr Is Nothing Then
                        mTrademark = ""
                    Else
                        mTrademark = attr.Trademark
                    End If
                End If
                Return mTrademark
            End Get
        End Property

        '''<summary>
        ''' Returns the application's version.
        '''</summary>
        ReadOnly Property Version() As Version
            Get
                Return mAssembly.GetName.Version
            End Get
        End Property

        '''<summary>
        ''' Returns a specified attribute.
        '''</summary>
        Protected Function GetAttribute(ByVal AttributeType As Type) As Object
            ' Guards against an assembly that was never set; in that case, as when no attribute
            ' matches, the caller receives Nothing.
            If mAssembly IsNot Nothing Then
                ' Returns an empty array rather than Nothing when the assembly carries no
                ' attribute of this type, so testing Length needs no null check.
                Dim Attributes() As Object = mAssembly.GetCustomAttributes(AttributeType, False)
                If Attributes.Length > 0 Then
                    ' If several attributes of the type are present, only the first in the
                    ' returned order is used.
                    Return Attributes(0)
                End If
            End If
            Return Nothing
        End Function
    End Class

End Namespace
