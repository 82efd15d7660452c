' Stores application settings as XML in the user's application-data folder, working as a custom
' SettingsProvider that ApplicationSettingsBase calls through GetPropertyValues and
' SetPropertyValues. Both calls go through one XmlDocument per instance, which is loaded from the
' file on first use and written back in full after each save. Settings that carry a
' SettingsManageabilityAttribute sit directly under the Settings root, and all others sit under a
' MainSettings child element. The folder depends on a shared short name, so a constructor call
' that supplies it must run before any instance builds its path. Errors are logged and turned into
' empty or default results instead of being raised.
Imports System.IO
Imports System.Configuration
Imports System.Xml

Imports JaldaRel.Log


Public Class FTErrorCounterProvider
    Inherits System.Configuration.SettingsProvider
#Region "Class FTErrorCounterProvider Implementation"
    ''' <summary>
    ''' This is the name of the XML root element and also the last folder in the settings path.
    ''' </summary>
    Private Const SETTINGSROOT As String = "Settings"

    ''' <summary>
    ''' Stays Nothing until SettingsXML is first read, then holds the document for the rest of this
    ''' instance's life, so later changes to the file on disk are not seen.
    ''' </summary>
    Private _settingsXML As XmlDocument = Nothing
    Private _applicationProductName As String
    Private _applicationExecutablePath As String
    ''' <summary>
    ''' Shared by all instances, so the last non-empty short name passed to any constructor sets the
    ''' folder for every provider.
    ''' </summary>
    Private Shared _productShortname As String

    Public Sub New(ByVal applicationProductName As String, _
                   ByVal applicationExecutablePath As String, _
                   ByVal productShortname As String)
        ' An empty argument leaves the field as it was. For the shared short name this keeps a
        ' value set by an earlier instance, which the parameterless constructor relies on.
        If Not String.IsNullOrEmpty(applicationProductName) Then
            _applicationProductName = applicationProductName
        End If
        If Not String.IsNullOrEmpty(applicationExecutablePath) Then
            _applicationExecutablePath = applicationExecutablePath
        End If
        If Not String.IsNullOrEmpty(productShortname) Then
            _productShortname = productShortname
        End If
    End Sub

    ''' <summary>
    ''' For ApplicationSettingsBase, which creates the provider of FTErrorCounter itself. The
    ''' name is the provider's name; the folder comes from the shared short name.
    ''' </summary>
    Public Sub New()
        Me.New("FTErrorCounterProvider", Nothing, Nothing)
    End Sub

    Public Shared ReadOnly Property ProductShortname() As String
        Get
            Return _productShortname
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores assignments, so the name always comes from the constructor arguments.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Try
                ' A product name of Nothing makes Trim throw, so "" is returned. A name of only
                ' spaces falls back to the executable: for C:\Apps\Tool.exe, Name is "Tool.exe"
                ' and Extension is ".exe", which gives "Tool".
                If _applicationProductName.Trim.Length > 0 Then
                    Return _applicationProductName
                Else
                    Dim fi As New FileInfo(_applicationExecutablePath)
                    Return fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Overrides Sub Initialize(ByVal name As String, ByVal col As System.Collections.Specialized.NameValueCollection)
        ' The name argument is ignored, and the provider is registered under ApplicationName
        ' instead.
        MyBase.Initialize(Me.ApplicationName, col)
    End Sub

    Public Overridable Function GetAppSettingsPath() As String
        Try
            Dim di As System.IO.DirectoryInfo
            ' For example, this gives %APPDATA%\braveBex\<ProductShortname>\Settings. If the
            ' short name was never set, Path.Combine throws, the error is logged and an empty
            ' path is returned.
            Dim pathDirName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
            pathDirName = Path.Combine(pathDirName, FTErrorCounterProvider.ProductShortname)
            pathDirName = Path.Combine(pathDirName, SETTINGSROOT)

            di = New DirectoryInfo(pathDirName)
            If Not di.Exists Then
                ' The folder is created here so that the later Save and the later File.Exists
                ' check have a directory to work with.
                di.Create()
            End If

            Return di.FullName
        Catch ex As Exception
            FTLog.Error(ex.Message)
            Return ""
        End Try
    End Function

    Public Overridable Function GetAppSettingsFilename() As String
        Return "ErrorCounter.config"
    End Function

    Public Overrides Sub SetPropertyValues(ByVal context As System.Configuration.SettingsContext, _
     ByVal propvals As System.Configuration.SettingsPropertyValueCollection)
        Try
            ' Every value is written into the cached document first, and then a single save writes
            ' them all out.
            For Each propval As SettingsPropertyValue In propvals
                SetValue(propval)
            Next
            Try
                ' A failed save is logged. The new values stay in the cached document and
                ' are written again on the next successful save.
                SettingsXML.Save(Path.Combine(GetAppSettingsPath(), GetAppSettingsFilename))
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try

        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    Public Overrides Function GetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal props As System.Configuration.SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim values As New SettingsPropertyValueCollection()
        Try
            For Each prop As SettingsProperty In props
                Dim value As New SettingsPropertyValue(prop)
                ' Values that were just read are marked as unchanged. SettingsPropertyValue turns
                ' the stored string into the property's type when the value is first asked for.
                value.IsDirty = False
                value.SerializedValue = GetValue(prop)
                values.Add(value)
            Next
            Return values
        Catch ex As Exception
            FTLog.Error(ex.Message)
            ' If a setting fails, the values gathered so far are returned, so the result may be
            ' partial.
            Return values
        End Try
    End Function

    Private ReadOnly Property SettingsXML() As XmlDocument
        Get
            If _settingsXML Is Nothing Then
                _settingsXML = New XmlDocument()
                ' With no resolver, Load does not fetch DTDs or external entities that the file
                ' refers to.
                _settingsXML.XmlResolver = Nothing

                Try
                    Dim settingsFilePath = Path.Combine(GetAppSettingsPath(), GetAppSettingsFilename())
                    If File.Exists(settingsFilePath) Then
                        _settingsXML.Load(settingsFilePath)
                    Else
                        CreateNewDocument()
                    End If
                Catch ex As Exception
                    ' An unreadable or malformed file is replaced by an empty document in memory,
                    ' and that document overwrites the file on the next save.
                    CreateNewDocument()
                End Try

            End If
            Return _settingsXML
        End Get
    End Property

    Private Sub CreateNewDocument()
        Try
            Dim dec As XmlDeclaration
            Dim node As XmlNode
            ' The declaration is added before the root element so that it comes first in the
            ' saved file. A file that failed to load may have left part of its nodes behind.
            _settingsXML.RemoveAll()
            dec = _settingsXML.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
            _settingsXML.AppendChild(dec)
            node = _settingsXML.CreateNode(XmlNodeType.Element, FTErrorCounterProvider.SETTINGSROOT, "")
            _settingsXML.AppendChild(node)
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetValue(ByVal setting As SettingsProperty) As String
        Dim snode As XmlNode
        Dim returnValue As String = ""

        Try
            If IsRoaming(setting) Then
                ' A roaming setting "Count" is found at Settings/Count, while a local setting
                ' "Last" is found at Settings/MainSettings/Last.
                snode = SettingsXML.SelectSingleNode("Settings/" & setting.Name)
            Else
                snode = SettingsXML.SelectSingleNode("Settings/MainSettings/" & setting.Name)
            End If
            If snode IsNot Nothing Then
                returnValue = snode.InnerText
            Else
                ' A missing node returns the declared default as a string. If an XPath error
                ' occurs, the "" set at the start is kept.
                If setting.DefaultValue IsNot Nothing Then
                    returnValue = setting.DefaultValue.ToString()
                Else
                    returnValue = ""
                End If
            End If
        Catch ex As Exception
        End Try

        Return returnValue
    End Function

    Private Sub SetValue(ByVal propVal As SettingsPropertyValue)
        Dim newNode As XmlElement
        Dim parentNode As XmlElement
        Try
            If IsRoaming(propVal.Property) Then
                ' The XmlNode returned here is narrowed to XmlElement without an explicit cast.
                newNode = SettingsXML.SelectSingleNode("Settings/" & propVal.Name)
            Else
                newNode = SettingsXML.SelectSingleNode("Settings/MainSettings/" & propVal.Name)
            End If
        Catch ex As Exception
            newNode = Nothing
        End Try

        Try
            If newNode IsNot Nothing Then
                newNode.InnerText = propVal.SerializedValue.ToString()
            Else
                If IsRoaming(propVal.Property) Then
                    newNode = SettingsXML.CreateElement(propVal.Name)
                    newNode.InnerText = propVal.SerializedValue.ToString()
                    ' The Settings root exists here because every way of creating the document, a
                    ' load or CreateNewDocument, gives it one.
                    SettingsXML.SelectSingleNode(FTErrorCounterProvider.SETTINGSROOT).AppendChild(newNode)
                Else
                    Try
                        parentNode = SettingsXML.SelectSingleNode("Settings/MainSettings")
                    Catch ex As Exception
                        parentNode = SettingsXML.CreateElement("MainSettings")
                        SettingsXML.SelectSingleNode(FTErrorCounterProvider.SETTINGSROOT).AppendChild(parentNode)

                    End Try
                    ' MainSettings is created only the first time a local setting is written.
                    ' Later local settings find it and reuse it.
                    If parentNode Is Nothing Then
                        parentNode = SettingsXML.CreateElement("MainSettings")
                        SettingsXML.SelectSingleNode(FTErrorCounterProvider.SETTINGSROOT).AppendChild(parentNode)
                    End If
                    newNode = SettingsXML.CreateElement(propVal.Name)
                    newNode.InnerText = propVal.SerializedValue.ToString()
                    parentNode.AppendChild(newNode)
                End If
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try

    End Sub

    Private Function IsRoaming(ByVal prop As SettingsProperty) As Boolean
        Try
            ' Any SettingsManageabilityAttribute counts as roaming, whatever value it holds.
            For Each de As DictionaryEntry In prop.Attributes
                Dim attrib As Attribute = DirectCast(de.Value, Attribute)
                If TypeOf attrib Is SettingsManageabilityAttribute Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ' A non-Attribute entry makes the DirectCast fail, so the method logs the error and
            ' treats the setting as local.
            FTLog.Error(ex.Message)
        End Try
        Return False
    End Function
#End Region
End Class
