' Loads application settings from an XML file with a Settings/MainSettings section, merges them
' with the defaults exposed by FTMainSettings.Default, and writes selected user changes back. The
' constructor fixes the file path and the list of keys allowed to persist. GetValues then reads
' the document through the lazily loaded SettingsXML property and builds a dictionary of
' SettingItem objects keyed by setting name. Entries found in the file are marked as user-config
' values, and any property absent from the file is filled from its default and flagged IsDefault.
' Callers edit SettingItem.Value, which sets IsUserModified, and Save writes back only modified
' entries whose keys are in FreeVariables before rewriting the whole file.
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports System.IO
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports System.Xml

Namespace Settings

    Public Class FTSettingsProvider
        Implements IDisposable

#Region "Declarations"
        ''' <summary>
        ''' Name of the document element that Save and CreateNewDocument look up with
        ''' SelectSingleNode; it must match the root written to disk and the "Settings/..." XPath
        ''' strings used elsewhere.
        ''' </summary>
        Private Const SETTINGSROOT As String = "Settings"
        ''' <summary>
        ''' Cached settings document, loaded on first access of SettingsXML; setting it to Nothing
        ''' (Reload, Dispose) forces the next access to read the file again or create a new one.
        ''' </summary>
        Private m_SettingsXML As XmlDocument = Nothing
        ''' <summary>
        ''' Live map from setting name to SettingItem. The field initializer supplies an empty
        ''' dictionary during construction, and that is what Save sees if CreateNewDocument runs
        ''' while the constructor's GetValues is still loading.
        ''' </summary>
        Private _valueCollection As Generic.Dictionary(Of String, SettingItem) = New Generic.Dictionary(Of String, SettingItem)
        Private settingsFilePath As String
        ''' <summary>
        ''' Keys that Save is allowed to write to the file and that FreeParamsOnly accepts as
        ''' non-default; every other key stays in memory only.
        ''' </summary>
        Private FreeVariables As List(Of String)
#End Region

#Region "Public properties"

        ''' <summary>
        ''' Returns the live dictionary rather than a copy, so edits made through it are what Save
        ''' later persists. The rebuild branch is reached only after Dispose has cleared the field,
        ''' and it rereads the file because Dispose also clears the cached document.
        ''' </summary>
        Public ReadOnly Property Items() As Generic.Dictionary(Of String, SettingItem)
            Get
                If Not _valueCollection Is Nothing Then
                    Return _valueCollection
                Else
                    _valueCollection = GetValues()
                    Return _valueCollection
                End If
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' The path and FreeVariables must be set before GetValues runs. Loading goes through
        ''' settingsFilePath, and a missing or unreadable file triggers CreateNewDocument, which
        ''' calls Save and reads FreeVariables. An empty or omitted SettingsPath uses the
        ''' overridable folder and file name; since these are called from this constructor, a
        ''' derived override runs before the derived class's own constructor body.
        ''' </summary>
        Public Sub New(Optional ByVal SettingsPath As String = "")
            FreeVariables = New List(Of String)
            ' отключены настройки, значение которых от клиента к клиенту может меняться
            FreeVariables.Add("DestinationPath")
            FreeVariables.Add("CreateDestinationPath")
            FreeVariables.Add("SyncInterval")
            FreeVariables.Add("PSTToBackup")
            FreeVariables.Add("ActivationCode")
            FreeVariables.Add("SyncStartTime")
            FreeVariables.Add("SkipNonLocalPSTs")
            If String.IsNullOrEmpty(SettingsPath) Then
                settingsFilePath = Path.Combine(GetAppSettingsPath(), GetAppSettingsFilename())
            Else
                settingsFilePath = SettingsPath
            End If
            _valueCollection = GetValues()
        End Sub

#End Region

#Region "Indexers"

        ''' <summary>
        ''' Get throws KeyNotFoundException for a name that is neither in the file nor a
        ''' FTMainSettings property. Set adds or replaces the whole SettingItem without touching
        ''' IsUserModified, so Save writes the new item only if its own flag is already set.
        ''' </summary>
        Default Public Property Item(ByVal Name As String) As SettingItem
            Get
                Return _valueCollection.Item(Name)
            End Get
            Set(ByVal value As SettingItem)
                _valueCollection(Name) = value
            End Set
        End Property

#End Region

#Region "Implement Helper methods (Path and File Name)"
        ''' <summary>
        ''' Gets The Directory for the Settings Configuration file
        ''' </summary>
        Public Overridable Function GetAppSettingsPath() As String
            Return GetSettingsFolder()
        End Function

        ''' <summary>
        ''' Gets the File Name for the Settings Configuration file
        ''' </summary>
        Public Overridable Function GetAppSettingsFilename() As String
            ' Combined with GetAppSettingsPath by the constructor, so overriding either one
            ' changes where both loading and Save go.
            Return "Settings.config"
        End Function

#End Region

#Region "Implement Add-in Specific Behaviors"

        ''' <summary>
        ''' Merges a Hashtable of Default Values with values from the Application
        ''' Configuration file (if one exists)
        ''' </summary>
        Private Function GetValues() As Generic.Dictionary(Of String, SettingItem)
            ' Builds a fresh dictionary in two passes: first the file values, then defaults for
            ' every FTMainSettings property not yet present, so file entries always win over
            ' defaults. Elements whose names match no property on FTMainSettings.Default's type
            ' are ignored.
            Dim scType As Type
            Dim resData As New Generic.Dictionary(Of String, SettingItem)

            Dim el As XmlNode
            el = SettingsXML.SelectSingleNode("Settings/MainSettings")

            'Load values from Settings.config
            Try
                ' If the document has no MainSettings element, every setting comes from the
                ' defaults loop below.
                If Not el Is Nothing Then
                    For Each els As XmlNode In el.ChildNodes
                        If Not FTMainSettings.Default.GetType.GetProperty(els.Name) Is Nothing Then
                            ' An element with at most one child holds a scalar or a single-entry
                            ' list. More than one child is always read as a string list, whatever
                            ' the default's type.
                            If Not els.ChildNodes.Count > 1 Then
                                scType = FTMainSettings.Default(els.Name).GetType
                                ' List entries are trimmed and duplicates dropped; for example,
                                ' children " a ", "a" and "b" give the collection {a, b}. A list
                                ' element saved by Save as "*" has one text child, so it reads
                                ' back as a one-entry collection holding "*".
                                If TypeOf (FTMainSettings.Default(els.Name)) Is System.Collections.Specialized.StringCollection Then
                                    Dim strCol As New StringCollection
                                    For Each ssw As XmlNode In els.ChildNodes
                                        If Not strCol.Contains(ssw.InnerText.Trim) Then
                                            strCol.Add(ssw.InnerText.Trim)
                                        End If
                                    Next
                                    Dim ss As SettingItem
                                    ss = New SettingItem(els.Name,
                                                         strCol,
                                                         FTMainSettings.Default(els.Name),
                                                         False,
                                                         SettingItem.ConfigFile.User)
                                    resData.Add(els.Name, ss)
                                    ss = Nothing
                                Else
                                    Dim objValue As Object
                                    Try
                                        ' Converts the trimmed text to the default's runtime type;
                                        ' for example, "30" becomes Integer 30 for an Integer
                                        ' default. The single space Save writes for an empty value
                                        ' trims to "", which stays "" for a String default. Text
                                        ' that does not convert, such as "" for a numeric default,
                                        ' skips the element so the defaults loop supplies the
                                        ' value.
                                        objValue = Convert.ChangeType(els.InnerText.Trim, scType)
                                    Catch ex As Exception
                                        Continue For
                                    End Try

                                    Dim si As New SettingItem(els.Name,
                                                              objValue,
                                                              FTMainSettings.Default(els.Name),
                                                              False,
                                                              SettingItem.ConfigFile.User)
                                    resData.Add(els.Name, si)
                                End If
                            Else
                                Dim strCol As New StringCollection
                                For Each ssw As XmlNode In els.ChildNodes
                                    If Not strCol.Contains(ssw.InnerText.Trim) Then
                                        strCol.Add(ssw.InnerText.Trim)
                                    End If
                                Next
                                Dim ss As SettingItem
                                ss = New SettingItem(els.Name,
                                                     strCol,
                                                     FTMainSettings.Default(els.Name),
                                                     False,
                                                     SettingItem.ConfigFile.User)
                                resData.Add(els.Name,
                                            ss)
                                ss = Nothing
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Any failure inside the loop, including Add throwing on a repeated element name,
                ' ends file reading at that point; settings not yet read fall back to defaults
                ' below.
                FTLog.Error(ex.Message)
            End Try

            'Load default values
            For Each sd As SettingsProperty In FTMainSettings.Default.Properties
                ' Defaults are marked IsDefault and Internal, and the same object is passed as
                ' both value and default.
                If Not resData.ContainsKey(sd.Name) Then
                    Dim srv = FTMainSettings.Default(sd.Name)
                    Dim si As New SettingItem(sd.Name,
                                                     srv,
                                                     srv,
                                                     True,
                                                     SettingItem.ConfigFile.Internal)
                    resData.Add(sd.Name,
                                    si)
                End If
            Next

            Return resData
        End Function

        ''' <summary>
        ''' Copies every MainSettings child of the external file into Document, skipping ConfigPath
        ''' and comment nodes. It replaces the inner XML of a matching element or appends a new one
        ''' under Document's own MainSettings. Document is changed in place and also returned. A
        ''' missing external file leaves it untouched, and any error is logged with changes made
        ''' before it kept.
        ''' </summary>
        Private Function UpdateValues(ByVal ExternalConfig As String, ByVal Document As XmlDocument) As XmlDocument
            Dim ExportedDocument As New XmlDocument
            ' With no resolver, loading does not fetch external DTDs or entities referenced by the
            ' file.
            ExportedDocument.XmlResolver = Nothing
            Dim el, root As XmlNode
            Try
                If File.Exists(ExternalConfig) Then
                    ExportedDocument.Load(ExternalConfig)
                    root = ExportedDocument.SelectSingleNode("Settings/MainSettings")
                    For Each element As XmlNode In root.ChildNodes
                        If Not element.Name = "ConfigPath" And Not element.NodeType = XmlNodeType.Comment Then
                            el = Document.SelectSingleNode("Settings/MainSettings/" & element.Name)
                            If Not el Is Nothing Then
                                el.InnerXml = element.InnerXml
                            Else
                                el = Document.CreateElement(element.Name)
                                el.InnerXml = element.InnerXml
                                Document.SelectSingleNode("Settings/MainSettings").AppendChild(el)
                            End If
                        End If
                    Next
                End If
                ExportedDocument = Nothing
            Catch ex As Exception
                FTLog.Error(ex.Message)

            End Try
            Return Document
        End Function
#End Region

#Region "Implement Add-in specific persistence code"

        ''' <summary>
        ''' Gets or Sets the XML Document that holds the settings
        ''' </summary>
        ''' <returns>The XmlDocument containing the settings</returns>
        ''' <remarks>This property encapsulates opening and creating the settings file
        ''' if necessary and makes sure the internal document is initialized.
        ''' </remarks>
        Private ReadOnly Property SettingsXML() As XmlDocument
            Get
                ' Loads lazily. An existing file is parsed, while a missing file or any load error
                ' goes to CreateNewDocument, which tries to save its skeleton to settingsFilePath
                ' and so can replace an unreadable file.
                If m_SettingsXML Is Nothing Then
                    m_SettingsXML = New XmlDocument
                    m_SettingsXML.XmlResolver = Nothing
                    Try
                        If File.Exists(settingsFilePath) Then
                            m_SettingsXML.Load(settingsFilePath)
                        Else
                            ' В папке с настройками почему-то отсутствует файл настроек
                            ' По идее это значит, что настроек нет и юзер запустил клиента первый раз
                            CreateNewDocument()
                        End If
                    Catch ex As Exception
                        CreateNewDocument()
                    End Try
                End If

                Return m_SettingsXML
            End Get
        End Property

        ''' <summary>
        ''' Helper method to create a new XML document. Called internally
        ''' when the XML document can't be loaded due to load failure
        ''' </summary>
        Private Sub CreateNewDocument()
            ' Builds an XML declaration, a Settings root and an empty MainSettings element in
            ' m_SettingsXML, then saves at once. Save reaches SettingsXML again, but m_SettingsXML
            ' is already non-Nothing, so no recursive load happens. Any exception is swallowed, so
            ' callers cannot tell whether the skeleton was written.
            Try
                Dim xd As XmlDeclaration
                Dim xRoot As XmlNode
                Dim xe As XmlElement

                xd = m_SettingsXML.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
                m_SettingsXML.AppendChild(xd)
                xRoot = m_SettingsXML.CreateNode(XmlNodeType.Element, SETTINGSROOT, "")
                m_SettingsXML.AppendChild(xRoot)

                xe = m_SettingsXML.CreateElement("MainSettings")

                m_SettingsXML.SelectSingleNode(SETTINGSROOT).AppendChild(xe)
                Save()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Save Settings back to the .config file
        ''' </summary>
        Public Sub Save()
            ' Makes sure a MainSettings element exists under the root before writing. If the root
            ' itself is missing, el stays Nothing, and any append to it below throws inside the
            ' next Try and is logged.
            Dim el As XmlNode
            Try
                el = SettingsXML.SelectSingleNode("Settings/MainSettings")
            Catch ex As Exception
                el = SettingsXML.CreateElement("MainSettings")
                SettingsXML.SelectSingleNode(SETTINGSROOT).AppendChild(el)
            End Try
            If el Is Nothing AndAlso Not SettingsXML.SelectSingleNode(SETTINGSROOT) Is Nothing Then
                el = SettingsXML.CreateElement("MainSettings")
                SettingsXML.SelectSingleNode(SETTINGSROOT).AppendChild(el)
            End If

            Try
                Dim ndExists As XmlNode

                ' Only keys in FreeVariables with IsUserModified set are written, and PSTToBackup
                ' is the only list value written. Each list entry becomes a <Pst> child, an empty
                ' list becomes the text "*", and an empty scalar becomes a single space, which
                ' GetValues trims back to empty.
                For Each item As Generic.KeyValuePair(Of String, SettingItem) In _valueCollection
                    ' Не сохраняем в настройках то, что юзер не может менять
                    If Not FreeVariables.Contains(item.Key) Then
                        Continue For
                    End If

                    If item.Value.IsUserModified Then
                        If TypeOf item.Value.Value Is System.Collections.Specialized.StringCollection And Not (String.Equals(item.Key, "PSTToBackup")) Then
                            Continue For
                        End If

                        Try
                            ndExists = SettingsXML.SelectSingleNode("Settings/MainSettings/" & item.Key)
                        Catch ex As Exception
                            ndExists = Nothing
                        End Try

                        If Not ndExists Is Nothing Then
                            ' An existing element is cleared with RemoveAll and rewritten in full,
                            ' so stale list entries do not survive.
                            If TypeOf item.Value.Value Is System.Collections.Specialized.StringCollection Then
                                'Remove old entries and do complete overwrite
                                If DirectCast(item.Value.Value, StringCollection).Count > 0 Then
                                    If ndExists.HasChildNodes Then
                                        ndExists.RemoveAll()
                                    End If

                                    For Each value As String In item.Value.Value
                                        Dim ndValue As XmlNode = m_SettingsXML.CreateElement("Pst")
                                        ndValue.InnerText = value
                                        ndExists.AppendChild(ndValue)
                                    Next
                                Else
                                    If ndExists.HasChildNodes Then
                                        ndExists.RemoveAll()
                                    End If
                                    ndExists.InnerText = "*"
                                End If
                            Else
                                If ndExists.HasChildNodes Then
                                    ndExists.RemoveAll()
                                End If
                                If String.IsNullOrEmpty(item.Value.Value.ToString()) Then
                                    ndExists.InnerText = " "
                                Else
                                    ndExists.InnerText = item.Value.Value.ToString()
                                End If

                            End If
                        Else
                            If TypeOf item.Value.Value Is StringCollection Then
                                If DirectCast(item.Value.Value, StringCollection).Count > 0 Then
                                    ndExists = SettingsXML.CreateElement(item.Key)
                                    For Each value As String In item.Value.Value
                                        Dim ndValue As XmlNode = m_SettingsXML.CreateElement("Pst")
                                        ndValue.InnerText = value
                                        ndExists.AppendChild(ndValue)
                                    Next
                                    el.AppendChild(ndExists)
                                Else
                                    ndExists = SettingsXML.CreateElement(item.Key)
                                    ndExists.InnerText = "*"
                                    el.AppendChild(ndExists)
                                End If
                            Else
                                ndExists = SettingsXML.CreateElement(item.Key)
                                If String.IsNullOrEmpty(item.Value.Value.ToString()) Then
                                    ndExists.InnerText = " "
                                Else
                                    ndExists.InnerText = item.Value.Value.ToString()
                                End If
                                el.AppendChild(ndExists)
                            End If
                        End If
                        ' Clearing the flag after writing means a second Save with no further
                        ' edits writes nothing new for this item.
                        item.Value.IsUserModified = False
                    End If

                Next
            Catch ex As Exception
                FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "SettingsErr2"), ex.Message))
            End Try

            Try
                ' Runs even if the loop above failed, so items written before the error are still
                ' saved. The file is rewritten even when no item changed.
                SettingsXML.Save(settingsFilePath)
            Catch ex As Exception
                FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "SettingsErr3"), ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Returns False as soon as any item read from the file (IsDefault False) has a key outside
        ''' FreeVariables. Items filled from defaults never count, and an empty dictionary returns
        ''' True.
        ''' </summary>
        Public Function FreeParamsOnly() As Boolean
            For Each item As Generic.KeyValuePair(Of String, SettingItem) In _valueCollection
                If Not item.Value.IsDefault Then
                    If Not FreeVariables.Contains(item.Key) Then
                        Return False
                    End If
                End If
            Next
            Return True
        End Function

#End Region

#Region "Reload Values"
        ''' <summary>
        ''' Enable call to reload the Global Values
        ''' </summary>
        Public Sub Reload()
            ' Dropping the cached document makes GetValues read the file again. Edits not yet
            ' passed to Save are lost because the dictionary is replaced, and callers holding the
            ' old Items dictionary keep the old objects.
            m_SettingsXML = Nothing
            _valueCollection = GetValues()
        End Sub
#End Region

#Region "Dispose"

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Because the cached document is cleared too, Items rebuilds the dictionary from disk
            ' on its next access.
            _valueCollection = Nothing
            If Not m_SettingsXML Is Nothing Then
                m_SettingsXML = Nothing
            End If
        End Sub

#End Region

#Region "Additional internal checks"

        ''' <summary>
        ''' Returns True only when every content filter is inactive: private items and custom forms
        ''' are synced (True), all SyncInLastMonths* limits are zero or less, and SkipFolders is
        ''' empty. The comparisons are late-bound on Object values, and each key must exist or
        ''' KeyNotFoundException is thrown.
        ''' </summary>
        Public Function AllFiltersOff() As Boolean
            If _valueCollection("SyncPrivateItems").Value = False Then
                Return False
            End If
            If _valueCollection("SyncInLastMonths").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncInLastMonthsCalendar").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncInLastMonthsJournal").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncInLastMonthsMails").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncInLastMonthsTasks").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncCustomForms").Value = False Then
                Return False
            End If
            If DirectCast(_valueCollection("SkipFolders").Value, StringCollection).Count > 0 Then
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Applies the same test only to the settings that span item types: private items, the
        ''' general SyncInLastMonths limit and custom forms. Per-type month limits and SkipFolders
        ''' are ignored.
        ''' </summary>
        Public Function GlobalFiltersOff() As Boolean
            If _valueCollection("SyncPrivateItems").Value = False Then
                Return False
            End If
            If _valueCollection("SyncInLastMonths").Value > 0 Then
                Return False
            End If
            If _valueCollection("SyncCustomForms").Value = False Then
                Return False
            End If


            Return True
        End Function
        ''' <summary>
        ''' Maps each filter key to True when that filter is active, using the same tests as
        ''' AllFiltersOff; for example, SyncInLastMonthsMails = 3 gives True and SyncPrivateItems =
        ''' True gives False. SkipFolders is not included.
        ''' </summary>
        Public Function GetItemsFilters() As Generic.Dictionary(Of String, Boolean)
            Dim fsd As New Generic.Dictionary(Of String, Boolean)

            fsd.Add("SyncPrivateItems",
                    _valueCollection("SyncPrivateItems").Value = False)

            fsd.Add("SyncInLastMonths",
                    _valueCollection("SyncInLastMonths").Value > 0)

            fsd.Add("SyncInLastMonthsCalendar",
                    _valueCollection("SyncInLastMonthsCalendar").Value > 0)

            fsd.Add("SyncInLastMonthsJournal",
                    _valueCollection("SyncInLastMonthsJournal").Value > 0)

            fsd.Add("SyncInLastMonthsMails",
                    _valueCollection("SyncInLastMonthsMails").Value > 0)

            fsd.Add("SyncInLastMonthsTasks",
                    _valueCollection("SyncInLastMonthsTasks").Value > 0)

            fsd.Add("SyncCustomForms",
                    _valueCollection("SyncCustomForms").Value = False)

            Return fsd
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Holds one setting's current value and its default, where it came from (User file or Internal
    ''' default), and whether it was edited since the last Save.
    ''' </summary>
    Public Class SettingItem

#Region "Declarations"
        Private _value As Object
        Private _defaultValue As Object
        Private _configFile As ConfigFile
        Private _isDefaultValue As Boolean = False
        ''' <summary>
        ''' Set by the Value setter and cleared by Save after the item is written.
        ''' </summary>
        Private _userModified As Boolean
        Private _name As String
#End Region

        Sub New(ByVal Name As String,
                ByVal Value As Object,
                ByVal DefaultValue As Object,
                ByVal IsDefault As Boolean,
                ByVal Config As ConfigFile)
            _name = Name
            _configFile = Config
            _value = Value
            _defaultValue = DefaultValue
            _isDefaultValue = IsDefault
        End Sub

#Region "Public enumerators"
        Public Enum ConfigFile
            Internal
            User
        End Enum

#End Region

#Region "Properties"
        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(ByVal value As Object)
                ' Only replacing a non-Nothing value counts as a user edit, so an item whose value
                ' is Nothing stores the assignment without being marked, and Save skips it.
                ' Assigning an equal value still marks the item.
                If Not _value Is Nothing Then
                    _userModified = True
                End If
                _value = value
            End Set
        End Property
        Public ReadOnly Property DefaultValue() As Object
            Get
                Return _defaultValue
            End Get
        End Property

        Public Property Config() As ConfigFile
            Get
                Return _configFile
            End Get
            Set(ByVal value As ConfigFile)
                _configFile = value
            End Set
        End Property

        ''' <summary>
        ''' True only for items created from FTMainSettings defaults. Changing Value does not clear
        ''' it, so FreeParamsOnly ignores edited defaults.
        ''' </summary>
        Public Property IsDefault() As Boolean
            Get
                Return _isDefaultValue
            End Get
            Set(ByVal value As Boolean)
                _isDefaultValue = value
            End Set
        End Property
        Public Property IsUserModified() As Boolean
            Get
                Return _userModified
            End Get
            Set(ByVal value As Boolean)
                _userModified = value
            End Set
        End Property

#End Region

#Region "Public routines"
        ''' <summary>
        ''' Compares against Config, which GetValues sets to Internal for defaults; Config is
        ''' writable, so the result reflects the latest assignment.
        ''' </summary>
        Public Function IsInternal() As Boolean
            If _configFile = ConfigFile.Internal Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True for entries GetValues read from the settings file, unless Config has since been
        ''' reassigned.
        ''' </summary>
        Public Function IsUserDefined() As Boolean
            If _configFile = ConfigFile.User Then
                Return True
            End If
            Return False
        End Function
#End Region

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
    End Class

End Namespace
