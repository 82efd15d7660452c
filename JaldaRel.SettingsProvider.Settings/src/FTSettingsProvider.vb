' Loads application settings from an XML file under the user's roaming application-data folder,
' lays them over the defaults of FTMainSettings, and writes selected changed values back. The
' constructor picks the file path and calls GetValues. GetValues reads the document through the
' lazily loaded SettingsXml property, converts each recognised element to the type of its default,
' and fills a dictionary of SettingItem objects keyed by setting name, with defaults filling
' whatever the file lacks. Callers change values through the indexer or Items, and Save writes
' back only the user-modified values whose names are in FreeVariables, then saves the whole
' document to the same path. Reload drops the cached document and rebuilds the dictionary from
' disk, and the filter helpers read fixed keys from that dictionary.
Imports System.Configuration
Imports System.Xml
Imports JaldaRel.Log
Imports System.IO
Imports System.Collections.Specialized
Imports JaldaRel.Texts


''' <summary>
''' hranitel nastroek
''' </summary>
Public Class FTSettingsProvider
    Implements IDisposable

    ''' <summary>
    ''' Serves both as the XML root element name and as the last folder name of the default settings
    ''' path.
    ''' </summary>
    Private Const SETTINGSROOT As String = "Settings"

    ''' <summary>
    ''' Nothing means the document is not loaded yet; SettingsXml loads or creates it on first use,
    ''' and Reload resets it to Nothing to force a fresh read.
    ''' </summary>
    Private m_SettingsXML As XmlDocument = Nothing

    ''' <summary>
    ''' Keyed by setting name; after construction it holds one entry for every FTMainSettings
    ''' property, plus any recognised names the file supplies.
    ''' </summary>
    Private _valueCollection As New Dictionary(Of String, SettingItem)

    ''' <summary>
    ''' The same path is read by SettingsXml and written by Save, so saving always overwrites the
    ''' file the values came from.
    ''' </summary>
    Private settingsFilePath As String

    Private ReadOnly _productShortName As String = String.Empty

    Public ReadOnly Property Items As Dictionary(Of String, SettingItem)
        Get
            ' The constructor always fills the dictionary, so the rebuild branch only runs after
            ' Dispose has set it to Nothing.
            If _valueCollection IsNot Nothing Then
                Return _valueCollection
            Else
                _valueCollection = GetValues()
                Return _valueCollection
            End If

        End Get
    End Property

    ''' <summary>
    ''' Ключ для хранения настроек продукта
    ''' </summary>
    Public ReadOnly Property ProductShortName As String
        Get
            Return _productShortName
        End Get
    End Property

    Private ReadOnly _errorCounterProvider As FTErrorCounterProvider

    ''' <summary>
    ''' Names of the only settings Save writes back to the file; FreeParamsOnly also treats changes
    ''' to these names as allowed.
    ''' </summary>
    Private FreeVariables As New List(Of String)

    Public Sub New(ByVal settingsPath As String, ByVal productShortname As String)

        FreeVariables.Add("DestinationPath")
        FreeVariables.Add("CreateDestinationPath")
        FreeVariables.Add("OSTToConvert")
        FreeVariables.Add("ActivationCode")
        FreeVariables.Add("SyncStartTime")
        FreeVariables.Add("SkipNonLocalOSTs")
        FreeVariables.Add("ConnectToOutlook")

        ' Must run before the path is chosen below, because GetSettingsFolder reads
        ' ProductShortName to build the folder path; a null or empty argument leaves the name
        ' empty.
        If Not String.IsNullOrEmpty(productShortname) Then
            _productShortName = productShortname
        End If

        ' Sets the shared short name that puts ErrorCounter.config in this product's settings folder.
        _errorCounterProvider = New FTErrorCounterProvider(Nothing, Nothing, productShortname)

        ' GetAppSettingsPath is overridable and is called from the constructor here. If it returns
        ' an empty string, Path.Combine yields just "Settings.config", a path relative to the
        ' current directory.
        If String.IsNullOrEmpty(settingsPath) Then
            settingsFilePath = Path.Combine(GetAppSettingsPath(), GetAppSettingsFilename())
        Else
            settingsFilePath = settingsPath
        End If


        ' Loading the values here also forces SettingsXml to run, so a missing or unreadable file
        ' is replaced on disk by a new empty one during construction.
        _valueCollection = GetValues()

    End Sub


    ''' <summary>
    ''' Reading an unknown name throws KeyNotFoundException from the dictionary. Assigning replaces
    ''' or adds the whole item and does not set its IsUserModified flag, so Save writes it only if
    ''' that item's own flag is already set.
    ''' </summary>
    Default Public Property Item(ByVal name As String) As SettingItem
        Get
            Return _valueCollection(name)
        End Get
        Set(ByVal value As SettingItem)
            _valueCollection(name) = value
        End Set
    End Property

    ''' <summary>
    ''' Get Application Settings file path 
    ''' </summary>
    Public Overridable Function GetAppSettingsPath() As String
        Return GetSettingsFolder()
    End Function

    ''' <summary>
    ''' Get Application Settings filename 
    ''' </summary>
    Public Overridable Function GetAppSettingsFilename() As String
        Return "Settings.config"
    End Function

    ''' <summary>
    ''' Values from the file come first and defaults fill the gaps afterwards, so every
    ''' FTMainSettings property ends up with exactly one entry.
    ''' </summary>
    Private Function GetValues() As Dictionary(Of String, SettingItem)
        Dim valuesCollection As New Dictionary(Of String, SettingItem)

        'get values from Settings.XML
        Dim configVals As XmlNode = SettingsXml.SelectSingleNode("Settings/MainSettings")

        ' An exception anywhere in the walk, such as GetType on a default that is Nothing, ends
        ' the walk; items already read are kept and the rest fall back to defaults.
        Try
            'walk through settings xml
            If configVals IsNot Nothing Then
                For Each configVal As XmlNode In configVals.ChildNodes

                    ' Elements whose name matches no property on FTMainSettings.Default are
                    ' ignored, so unknown entries in the file never reach the dictionary.
                    If FTMainSettings.Default.GetType().GetProperty(configVal.Name) IsNot Nothing Then
                        Dim typeVal As Type
                        ' An element holding several children, such as two OST elements, becomes a
                        ' list of their trimmed texts with duplicates dropped. The item's Name is
                        ' the first child's element name, while the dictionary key remains the
                        ' setting name.
                        If configVal.ChildNodes.Count > 1 Then
                            Dim col As New StringCollection()
                            For Each subVal As XmlNode In configVal.ChildNodes
                                If Not col.Contains(subVal.InnerText.Trim()) Then
                                    col.Add(subVal.InnerText.Trim())
                                End If
                            Next
                            Dim sett As New SettingItem(configVal.FirstChild.Name, col, FTMainSettings.Default(configVal.Name), False, SettingItem.ConfigFile.User)
                            valuesCollection(configVal.Name) = sett
                            sett = Nothing

                        Else
                            ' One child here is usually the text node, so <SyncInLastMonths> 3
                            ' </SyncInLastMonths> has one child and reaches this branch.
                            typeVal = FTMainSettings.Default(configVal.Name).GetType()
                            'tipo kastom setting
                            If (TypeOf FTMainSettings.Default(configVal.Name) Is StringCollection) Then
                                Dim col As New StringCollection()
                                For Each subVal As XmlNode In configVal.ChildNodes
                                    If Not col.Contains(subVal.InnerText.Trim()) Then
                                        col.Add(subVal.InnerText.Trim())
                                    End If
                                Next
                                Dim sett As New SettingItem(configVal.Name, col, FTMainSettings.Default(configVal.Name), False, SettingItem.ConfigFile.User)
                                valuesCollection(configVal.Name) = sett
                                sett = Nothing
                            Else
                                Dim convertedValue As Object

                                Try
                                    ' The trimmed text is converted to the runtime type of the
                                    ' default; if the default is an Integer, " 3 " becomes 3.
                                    convertedValue = Convert.ChangeType(configVal.InnerText.Trim(), typeVal)
                                Catch ex As Exception
                                    ' Text that cannot be converted, such as "abc" for an Integer,
                                    ' skips the element so the default added below is used
                                    ' instead.
                                    Continue For
                                End Try


                                Dim sett As New SettingItem(configVal.Name, convertedValue, FTMainSettings.Default(configVal.Name), False, SettingItem.ConfigFile.User)
                                ' A repeated element name takes the value of its last node.
                                valuesCollection(configVal.Name) = sett

                            End If

                        End If

                    End If

                Next
            End If
        Catch ex As Exception

        End Try


        'then we take property rows from app's settings file
        For Each prop As SettingsProperty In FTMainSettings.Default.Properties
            ' Only properties that the file did not supply get added here, with the default as
            ' both value and default and IsDefault set to True; file-sourced items keep IsDefault
            ' False even when equal to the default.
            If Not valuesCollection.ContainsKey(prop.Name) Then
                Dim dVal As Object = FTMainSettings.Default(prop.Name)
                Dim sett As New SettingItem(prop.Name, dVal, dVal, True, SettingItem.ConfigFile.Internal)
                valuesCollection.Add(prop.Name, sett)
            End If

        Next

        Return valuesCollection
    End Function

    ''' <summary>
    ''' Update main config XML from external config XML (in user folder)
    ''' </summary>
    Private Function UpdateValues(ByVal ExternalConfig As String, ByVal Document As XmlDocument) As XmlDocument

        ' The external file is parsed with no resolver, so any DTD or entity it references is not
        ' fetched.
        Dim externalDocument As New XmlDocument()
        externalDocument.XmlResolver = Nothing
        Dim valueNode As XmlNode
        Dim valListRoot As XmlNode

        Try
            If File.Exists(ExternalConfig) Then

                externalDocument.Load(ExternalConfig)
                valListRoot = externalDocument.SelectSingleNode("Settings/MainSettings")

                ' Each child except ConfigPath overwrites the inner XML of the same-named element
                ' in Document, or is appended as a new element when absent.
                For Each valNode As XmlNode In valListRoot.ChildNodes

                    If valNode.Name <> "ConfigPath" Then

                        valueNode = Document.SelectSingleNode("Settings/MainSettings/" + valNode.Name)
                        If valueNode IsNot Nothing Then
                            'node exists in Document
                            valueNode.InnerXml = valNode.InnerXml
                        Else
                            'node is missing in Document. We need to add it
                            valueNode = Document.CreateElement(valNode.Name)
                            valueNode.InnerXml = valNode.InnerXml
                            Document.SelectSingleNode("Settings/MainSettings").AppendChild(valueNode)

                        End If
                    End If

                Next

            End If

            externalDocument = Nothing
        Catch ex As Exception
            ' Any failure, such as the external file lacking Settings/MainSettings, is logged, and
            ' Document is returned with whatever nodes were merged before the error.
            FTLog.Error(ex.Message)
        End Try
        Return Document
    End Function


    Private ReadOnly Property SettingsXml() As XmlDocument
        Get
            If m_SettingsXML Is Nothing Then
                ' The field is assigned before loading so that CreateNewDocument and the Save it
                ' calls find the document through SettingsXml without re-entering this branch.
                m_SettingsXML = New XmlDocument()
                m_SettingsXML.XmlResolver = Nothing

                Try
                    If File.Exists(settingsFilePath) Then
                        m_SettingsXML.Load(settingsFilePath)
                    Else
                        CreateNewDocument()

                    End If
                Catch ex As Exception
                    ' A file that exists but fails to parse is replaced by a new empty document,
                    ' and that document is saved over it.
                    CreateNewDocument()
                End Try


            End If


            Return m_SettingsXML
        End Get
    End Property


    Private Sub CreateNewDocument()
        Try
            ' A file that failed to load may have left part of its nodes behind.
            m_SettingsXML.RemoveAll()
            ' Builds the minimal layout that GetValues and Save search for: an XML declaration, a
            ' Settings root and an empty MainSettings element.
            Dim settingsDefinition As XmlDeclaration = m_SettingsXML.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
            m_SettingsXML.AppendChild(settingsDefinition)

            Dim root As XmlNode = m_SettingsXML.CreateNode(XmlNodeType.Element, SETTINGSROOT, "")
            m_SettingsXML.AppendChild(root)

            root = m_SettingsXML.CreateElement("MainSettings")
            m_SettingsXML.SelectSingleNode(SETTINGSROOT).AppendChild(root)

            ' Writes the empty document to disk at once; any failure here is swallowed, leaving
            ' only the in-memory document.
            Save()
        Catch ex As Exception
        End Try

    End Sub

    Public Sub Save()
        Dim NodeRoot As XmlNode

        ' If MainSettings is missing, it is recreated under the Settings root so that new elements
        ' have a parent.
        Try
            NodeRoot = SettingsXml.SelectSingleNode("Settings/MainSettings")
            If NodeRoot Is Nothing Then Throw New XmlException("Settings/MainSettings")
        Catch ex As Exception
            NodeRoot = SettingsXml.CreateElement("MainSettings")
            Dim root As XmlNode = SettingsXml.SelectSingleNode(SETTINGSROOT)
            root.AppendChild(NodeRoot)
        End Try

        Try
            For Each Item As KeyValuePair(Of String, SettingItem) In _valueCollection
                ' Only settings named in FreeVariables whose item is flagged as user-modified are
                ' written; every other value exists only in memory until the file changes.
                If FreeVariables.Contains(Item.Key) Then

                    If Item.Value.IsUserModified Then
                        Dim xmlNode As XmlNode
                        ' List values are skipped except for OSTToConvert, so other list settings
                        ' are never written even when modified.
                        If TypeOf (Item.Value.Value) Is StringCollection And Not String.Equals(Item.Key, "OSTToConvert") Then
                            Continue For
                        End If

                        Try
                            xmlNode = SettingsXml.SelectSingleNode("Settings/MainSettings/" + Item.Key)
                        Catch ex As Exception
                            xmlNode = Nothing
                        End Try

                        If xmlNode IsNot Nothing Then
                            'node  exists in XML, we gonna update it's value
                            If TypeOf (Item.Value.Value) Is StringCollection Then

                                If CType(Item.Value.Value, StringCollection).Count > 0 Then
                                    ' RemoveAll also clears attributes, so the element is rebuilt
                                    ' with exactly one OST child per entry; for example,
                                    ' {"a.ost","b.ost"} becomes two OST elements.
                                    If xmlNode.HasChildNodes Then
                                        xmlNode.RemoveAll()
                                    End If

                                    For Each strValue As String In CType(Item.Value.Value, StringCollection)
                                        Dim xmlSubNode As XmlNode = m_SettingsXML.CreateElement("OST")
                                        xmlSubNode.InnerText = strValue
                                        xmlNode.AppendChild(xmlSubNode)
                                    Next
                                Else
                                    If xmlNode.HasChildNodes Then
                                        xmlNode.RemoveAll()
                                    End If
                                    ' An empty list is stored as "*" rather than an empty element.
                                    xmlNode.InnerText = "*"
                                End If
                            Else
                                If xmlNode.HasChildNodes Then
                                    xmlNode.RemoveAll()
                                End If
                                If String.IsNullOrEmpty(Item.Value.Value.ToString()) Then
                                    ' An empty string is stored as a single space; GetValues trims
                                    ' it back to an empty string when reading.
                                    xmlNode.InnerText = " "
                                Else
                                    xmlNode.InnerText = Item.Value.Value.ToString()
                                End If
                            End If

                        Else
                            If TypeOf (Item.Value.Value) Is StringCollection Then
                                If CType(Item.Value.Value, StringCollection).Count > 0 Then
                                    xmlNode = SettingsXml.CreateElement(Item.Key)
                                    For Each strValue As String In CType(Item.Value.Value, StringCollection)
                                        Dim xmlSubNode As XmlNode = m_SettingsXML.CreateElement("OST")
                                        xmlSubNode.InnerText = strValue
                                        xmlNode.AppendChild(xmlSubNode)
                                    Next

                                    NodeRoot.AppendChild(xmlNode)

                                Else
                                    xmlNode = SettingsXml.CreateElement(Item.Key)
                                    xmlNode.InnerText = "*"
                                    NodeRoot.AppendChild(xmlNode)
                                End If
                            Else
                                xmlNode = SettingsXml.CreateElement(Item.Key)
                                If String.IsNullOrEmpty(Item.Value.Value.ToString()) Then
                                    xmlNode.InnerText = " "
                                Else
                                    xmlNode.InnerText = Item.Value.Value.ToString()
                                End If
                                NodeRoot.AppendChild(xmlNode)
                            End If
                        End If

                        ' Clearing the flag means a second Save without further changes writes
                        ' nothing new for this item.
                        Item.Value.IsUserModified = False

                    End If

                End If

            Next
        Catch ex As Exception
            FTLog.Error(String.Format(LogTexts.Errors_SettingsErr2, ex.Message))
        End Try

        Try
            ' The whole document is saved even if the loop above failed partway, so updates made
            ' before the error still reach the file.
            SettingsXml.Save(settingsFilePath)
        Catch ex As Exception
            FTLog.Error(String.Format(LogTexts.Errors_SettingsErr3, ex.Message))
        End Try
    End Sub


    ''' <summary>
    ''' Returns False as soon as any item not taken from the defaults lies outside FreeVariables; an
    ''' empty dictionary returns True.
    ''' </summary>
    Public Function FreeParamsOnly() As Boolean

        For Each Item As KeyValuePair(Of String, SettingItem) In _valueCollection
            If Item.Value.IsDefault = False AndAlso Not FreeVariables.Contains(Item.Key) Then
                Return False
            End If

        Next
        Return True

    End Function

    Public Sub Reload()
        ' Clearing the cached document makes GetValues reread the file, and any unsaved in-memory
        ' changes are discarded.
        m_SettingsXML = Nothing

        _valueCollection = GetValues()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After this, Items rebuilds the dictionary on next access, while the indexer and the
        ' filter methods read _valueCollection directly.
        _valueCollection = Nothing

        If m_SettingsXML IsNot Nothing Then
            m_SettingsXML = Nothing
        End If


    End Sub


    ''' <summary>
    ''' Returns True only when private items and custom forms are both synced, every month limit is
    ''' zero or negative, and SkipFolders is empty. For example, SyncInLastMonthsMails = 6 alone
    ''' makes it False.
    ''' </summary>
    Public Function AllFiltersOff() As Boolean
        If (CBool(_valueCollection.Item("SyncPrivateItems").Value) = False) Then Return False
        If (CInt(_valueCollection.Item("SyncInLastMonths").Value) > 0) Then Return False

        If (CInt(_valueCollection.Item("SyncInLastMonthsCalendar").Value) > 0) Then Return False
        If (CInt(_valueCollection.Item("SyncInLastMonthsJournal").Value) > 0) Then Return False
        If (CInt(_valueCollection.Item("SyncInLastMonthsMails").Value) > 0) Then Return False
        If (CInt(_valueCollection.Item("SyncInLastMonthsTasks").Value) > 0) Then Return False

        If (CBool(_valueCollection.Item("SyncCustomForms").Value) = False) Then Return False
        If (CType(_valueCollection.Item("SkipFolders").Value, StringCollection).Count > 0) Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Same test as AllFiltersOff restricted to the three settings that apply across all item
    ''' types, ignoring the per-type month limits and SkipFolders.
    ''' </summary>
    Public Function GlobalFiltersOff() As Boolean
        If (CBool(_valueCollection.Item("SyncPrivateItems").Value) = False) Then Return False
        If (CInt(_valueCollection.Item("SyncInLastMonths").Value) > 0) Then Return False
        If (CBool(_valueCollection.Item("SyncCustomForms").Value) = False) Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Zagryaem fil'try predmetov medleno, po odnomy
    ''' </summary>
    Public Function GetItemsFilters() As Dictionary(Of String, Boolean)
        ' Each entry is True when that filter is active: the two sync booleans are inverted, so
        ' SyncPrivateItems = False gives True, and a month limit of 3 gives True while 0 gives
        ' False.
        Dim retVal As New Dictionary(Of String, Boolean)
        retVal.Add("SyncPrivateItems", Not CBool(_valueCollection.Item("SyncPrivateItems").Value))

        retVal.Add("SyncInLastMonths", (CInt(_valueCollection.Item("SyncInLastMonths").Value) > 0))

        retVal.Add("SyncInLastMonthsCalendar", (CInt(_valueCollection.Item("SyncInLastMonthsCalendar").Value) > 0))

        retVal.Add("SyncInLastMonthsJournal", (CInt(_valueCollection.Item("SyncInLastMonthsJournal").Value) > 0))

        retVal.Add("SyncInLastMonthsMails", (CInt(_valueCollection.Item("SyncInLastMonthsMails").Value) > 0))

        retVal.Add("SyncInLastMonthsTasks", (CInt(_valueCollection.Item("SyncInLastMonthsTasks").Value) > 0))


        retVal.Add("SyncCustomForms", Not CBool(_valueCollection.Item("SyncCustomForms").Value))

        Return retVal
    End Function


    Public Function GetSettingsFolder() As String
        Try


            ' The result is <ApplicationData>\<fixed folder>\<product short name>\Settings,
            ' created if it does not exist.
            Dim appPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
            ' With an empty product name, Path.Combine drops that part, giving
            ' ...\braveBex\Settings.
            appPath = Path.Combine(appPath, ProductShortName)
            appPath = Path.Combine(appPath, SETTINGSROOT)

            Dim di As New DirectoryInfo(appPath)
            If Not di.Exists Then
                di.Create()
            End If

            Return di.FullName
        Catch ex As Exception
            FTLog.Error(ex.Message)
            ' On failure the error is logged and an empty string is returned, which makes the
            ' constructor fall back to a bare file name.
            Return String.Empty
        End Try

    End Function

End Class

#Region "setting Item and its types class"

''' <summary>
''' Holds one setting's current value alongside its default, where the value came from, and whether
''' the user has changed it since the last Save.
''' </summary>
Public Class SettingItem

    Public Sub New(ByVal Name As String, ByVal Value As Object, ByVal DefaultValue As Object, ByVal IsDefault As Boolean, ByVal Config As ConfigFile)
        _name = Name
        _configFile = Config
        _value = Value
        _defaultValue = DefaultValue
        _isDefaultValue = IsDefault
    End Sub

    Private _value As Object

    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            ' The first assignment over a Nothing value does not count as a user change, while
            ' replacing any existing value does, even with an equal one.
            If _value IsNot Nothing Then
                _userModified = True
            End If
            _value = value
        End Set
    End Property

    ''' <summary>
    ''' For integer-derived settings values
    ''' </summary>
    Public ReadOnly Property ValueAsInt As Integer
        Get
            Dim i As Integer = 0
            ' The value is converted to text and parsed; text that does not parse, such as "abc",
            ' "3.5" or "True", gives 0.
            Integer.TryParse(CStr(Value), i)
            Return i
        End Get
    End Property

    Private ReadOnly _defaultValue As Object

    Public ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

    Private _configFile As ConfigFile

    Public Property Config As ConfigFile
        Get
            Return _configFile
        End Get
        Set(value As ConfigFile)
            _configFile = value
        End Set
    End Property

    Private _isDefaultValue As Boolean = False

    ''' <summary>
    ''' Set to True only for items filled from FTMainSettings defaults, not by comparing the value
    ''' with DefaultValue.
    ''' </summary>
    Public Property IsDefault As Boolean
        Get
            Return _isDefaultValue
        End Get
        Set(value As Boolean)
            _isDefaultValue = value
        End Set
    End Property

    Private _userModified As Boolean

    ''' <summary>
    ''' Shows if value were modified from user-friendly UI
    ''' </summary>
    Public Property IsUserModified As Boolean
        Get
            Return _userModified
        End Get
        Set(value As Boolean)
            _userModified = value
        End Set
    End Property

    Private _name As String


    ''' <summary>
    ''' Internal marks items filled from the application defaults; User marks items read from the
    ''' settings file.
    ''' </summary>
    Public Enum ConfigFile
        Internal = 0
        User = 1
    End Enum

    Public Function IsInternal() As Boolean
        If _configFile = ConfigFile.Internal Then
            Return True
        End If
        Return False
    End Function


    Public Function IsUserDefined() As Boolean
        If _configFile = ConfigFile.User Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Instead of .Key. 
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

End Class

#End Region
