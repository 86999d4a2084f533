' Keeps the user's preferences in one shared instance and stores them as two XML files in the
' application's persistent data directory. Four values (user name, last folder, width and height
' ratios) live in the "_Global" file, and Save rewrites that file whenever one of their setters
' sees a real change. The three reader values live in the "_Reader" file, which only an explicit
' SaveReaderDataToFile call writes. Load reads the reader file first and then the global file, and
' each loader leaves the current values in place when its file is missing.
Imports System
Imports System.Xml
Imports System.Text
Imports System.IO

Namespace Resources
<CLSCompliant(False)> _
Friend NotInheritable Class PersistentSettings
    Public Const EmptyValue As String = Nothing
    Public Const SentinelText As String = "XX"

    ''' <summary>
    ''' Fallback ratios, used at start and whenever the global file cannot be parsed.
    ''' </summary>
    Public Const DefaultWidthRatio As Double = 28.0R
    Public Const DefaultHeightRatio As Double = 18.0R
    Private _appDataDirectory As String
    Private _settingsFilePath As String
    Private _rootElementName As String
    Private _autoSave As Boolean = True
    Private _userName As String = Nothing
    ''' <summary>
    ''' Resource number 475 also supplies the folder that is restored when the global file fails to
    ''' parse.
    ''' </summary>
    Private _lastFolder As String = StringResources.GetString(475)
    Private _widthRatio As Double = DefaultWidthRatio
    Private _heightRatio As Double = DefaultHeightRatio
    ' The reader settings frmConfig edits, kept in a file of their own; first-start defaults.
    Private _readerFilePath As String
    Private _antennaData As String = "X---"
    Private _inventoryPower As Double = 30.0R
    Private _initalPower As Double = 30.0R
    ''' <summary>
    ''' Created the first time the class is used, so the path setup in the constructor runs for
    ''' Instance; the constructor does not call Load, so the values stay at their defaults until
    ''' Load is called.
    ''' </summary>
    Private Shared _instance As New PersistentSettings
    Public Shared ReadOnly Property Instance() As PersistentSettings
        Get
            Return _instance
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' The root element takes the class's namespace, so WriteFile and ParseDocument agree on it
        ' only while the class stays in that namespace.
        _rootElementName = Me.GetType.Namespace
        _appDataDirectory = My.Application.PersistentAppDataDirectory
        ' Both file names start with the assembly name; e.g. an assembly named App gives
        ' App_Global.xml and App_Reader.xml, side by side in the same directory.
        _settingsFilePath = IO.Path.Combine(_appDataDirectory, My.Application.Info.AssemblyName & "_Global.xml")
        _readerFilePath = IO.Path.Combine(_appDataDirectory, My.Application.Info.AssemblyName & "_Reader.xml")
    End Sub

    Public ReadOnly Property RootElementName() As String
        Get
            Return _rootElementName
        End Get
    End Property

    Public ReadOnly Property AppDataDirectory() As String
        Get
            Return _appDataDirectory
        End Get
    End Property

    Public ReadOnly Property SettingsFilePath() As String
        Get
            Return _settingsFilePath
        End Get
    End Property

    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            ' Only a real change saves, and each save rewrites all four values to the global file;
            ' the LastFolder, WidthRatio and HeightRatio setters work the same way.
            If _userName <> Value Then
                _userName = Value
                If _autoSave Then Call Save()
            End If
        End Set
    End Property

    Public Property LastFolder() As String
        Get
            Return _lastFolder
        End Get
        Set(ByVal Value As String)
            If _lastFolder <> Value Then
                _lastFolder = Value
                If _autoSave Then Call Save()
            End If
        End Set
    End Property

    Public Property WidthRatio() As Double
        Get
            Return _widthRatio
        End Get
        Set(ByVal Value As Double)
            If _widthRatio <> Value Then
                _widthRatio = Value
                If _autoSave Then Call Save()
            End If
        End Set
    End Property

    Public Property HeightRatio() As Double
        Get
            Return _heightRatio
        End Get
        Set(ByVal Value As Double)
            If _heightRatio <> Value Then
                _heightRatio = Value
                If _autoSave Then Call Save()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The enabled antennas as CodeHelper.ToBitString gives them ("X---" is antenna 1 alone).
    ''' </summary>
    Public Property AntennaData() As String
        Get
            Return _antennaData
        End Get
        Set(ByVal Value As String)
            ' Unlike the four values above, the reader values never save on assignment, so a
            ' change is not kept on disk until SaveReaderDataToFile runs.
            _antennaData = Value
        End Set
    End Property

    ''' <summary>
    ''' Transmit power in dBm for reading an inventory.
    ''' </summary>
    Public Property InventoryPower() As Double
        Get
            Return _inventoryPower
        End Get
        Set(ByVal Value As Double)
            _inventoryPower = Value
        End Set
    End Property

    ''' <summary>
    ''' Transmit power in dBm for writing tags.
    ''' </summary>
    Public Property InitalPower() As Double
        Get
            Return _initalPower
        End Get
        Set(ByVal Value As Double)
            _initalPower = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three reader settings to their own plain XML file beside the global one; False
    ''' when the file cannot be written.
    ''' </summary>
    Public Function SaveReaderDataToFile() As Boolean
        Try
            ' The directory may not exist on first start, so it is created before the writer opens
            ' the file.
            If Not IO.Directory.Exists(_appDataDirectory) Then IO.Directory.CreateDirectory(_appDataDirectory)
            Dim writer As New XmlTextWriter(_readerFilePath, Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()
            writer.WriteStartElement("ReaderData")
            writer.WriteElementString("AntennaData", _antennaData)
            ' Invariant culture writes the powers with a period as the decimal mark whatever the
            ' user's locale, which matches the invariant parse in LoadReaderData; e.g. 27.5 is
            ' stored as "27.5".
            writer.WriteElementString("InventoryPower", _inventoryPower.ToString(Globalization.CultureInfo.InvariantCulture))
            writer.WriteElementString("InitalPower", _initalPower.ToString(Globalization.CultureInfo.InvariantCulture))
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A missing or unreadable file keeps the values as they are.
    ''' </summary>
    Private Sub LoadReaderData()
        ' All three values are parsed into locals first and assigned only after every parse
        ' succeeds, so a file with one bad element leaves all three unchanged.
        Try
            If IO.File.Exists(_readerFilePath) Then
                Dim document As New XmlDocument
                document.Load(_readerFilePath)
                Dim root As XmlElement = document("ReaderData")
                Dim antennaData As String = root("AntennaData").InnerText
                Dim inventoryPower As Double = Double.Parse(root("InventoryPower").InnerText, Globalization.CultureInfo.InvariantCulture)
                Dim initalPower As Double = Double.Parse(root("InitalPower").InnerText, Globalization.CultureInfo.InvariantCulture)
                _antennaData = antennaData
                _inventoryPower = inventoryPower
                _initalPower = initalPower
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function Save() As Boolean
        ' The new content goes to a temp file first, and the real file is deleted and replaced
        ' only after WriteFile succeeds, so a failed write leaves the previous file as it was.
        Dim tempFile As String = IO.Path.GetTempFileName
        If WriteFile(tempFile) Then
            If IO.File.Exists(_settingsFilePath) Then IO.File.Delete(_settingsFilePath)
            Dim directory As String = IO.Path.GetDirectoryName(_settingsFilePath)
            If Not IO.Directory.Exists(directory) Then IO.Directory.CreateDirectory(directory)
            ' File.Move throws when the target already exists, which is why the old file is
            ' deleted above.
            IO.File.Move(tempFile, _settingsFilePath)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Load() As Boolean
        ' The return value reflects only the global file; the outcome of loading the reader file
        ' is not reported.
        LoadReaderData()
        Return LoadFile(_settingsFilePath)
    End Function

    ''' <summary>
    ''' Writes the four global values under the root named after the namespace. Unlike the reader
    ''' file, the ratios are formatted with the current culture, and ParseDocument reads them back
    ''' with the current culture.
    ''' </summary>
    Private Function WriteFile(ByVal fileName As String) As Boolean
        Try
            Dim writer As New XmlTextWriter(fileName, Encoding.UTF8)
            writer.WriteStartDocument()
            writer.WriteStartElement(_rootElementName)
            ' Element names come from StringResources numbers 351, 372, 403 and 444; ParseDocument
            ' looks them up by the same numbers, so the two must change together.
            writer.WriteElementString(StringResources.GetString(351), _userName)
            writer.WriteElementString(StringResources.GetString(372), _lastFolder)
            writer.WriteElementString(StringResources.GetString(403), _widthRatio.ToString())
            writer.WriteElementString(StringResources.GetString(444), _heightRatio.ToString())
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False both when the file does not exist and when it cannot be read as XML; in either
    ''' case the current values stay untouched.
    ''' </summary>
    Private Function LoadFile(ByVal fileName As String) As Boolean
        If IO.File.Exists(fileName) Then
            Try
                Dim document As New XmlDocument
                document.Load(fileName)
                Return ParseDocument(document)
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    Private Function ParseDocument(ByVal document As XmlDocument) As Boolean
        Try
            ' A missing root gives Nothing here, and the lookups below then throw into the inner
            ' Catch, so a file without the expected root still resets to defaults.
            Dim root As XmlElement = document(_rootElementName)
            Try
                _userName = root(StringResources.GetString(351)).InnerText
                _lastFolder = root(StringResources.GetString(372)).InnerText
                _widthRatio = Double.Parse(root(StringResources.GetString(403)).InnerText)
                _heightRatio = Double.Parse(root(StringResources.GetString(444)).InnerText)
            Catch ex As Exception
                ' Any missing or unparsable element resets all four values together, not just the
                ' bad one, and the method still returns True.
                _userName = Nothing
                _lastFolder = StringResources.GetString(475)
                _widthRatio = DefaultWidthRatio
                _heightRatio = DefaultHeightRatio
            End Try
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

End Class
End Namespace
