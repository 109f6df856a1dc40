Imports System
Imports System.Configuration
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Configuration.Provider
Imports JaldaRel.Log
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports JaldaRel.FileSystem

Namespace Settings
''' <summary>
''' Provides access to the file that stores the settings for all applications.
''' </summary> 
Public Class FTErrorCounterProvider
    Inherits SettingsProvider

    ''' <summary>
    ''' Root element name. Every XPath below starts with it, and CreateNewDocument uses it for a new
    ''' file.
    ''' </summary>
    Const Settingsroot As String = "Settings"

    ''' <summary>
    ''' Cached document, loaded once on first access and reused for all later reads and saves.
    ''' </summary>
    Private _mSettingsXml As XmlDocument = Nothing

    Public Overrides Sub Initialize(ByVal name As String, ByVal col As _
      System.Collections.Specialized.NameValueCollection)
        ' The name passed in is ignored, and the base is initialized with ApplicationName instead.
        MyBase.Initialize(Me.ApplicationName, col)
    End Sub
    ''' <summary>
    ''' Product name, or the executable name without its extension when that is blank, e.g.
    ''' "Backup.exe" gives "Backup". The setter discards its value, and "" is returned on failure.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Try
                If Application.ProductName.Trim.Length > 0 Then
                    Return Application.ProductName
                Else
                    Dim fi As New IO.FileInfo(Application.ExecutablePath)
                    Return fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
                End If
            Catch ex As Exception
                FTLog.Error(ex)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property
#Region " Support methods "
    ''' <summary> 
    ''' Retreives filename including path to be used for loading and saving settings.
    ''' </summary> 
    ''' <remarks>Could retreive the ApplicationName property as this is stored in the provider by the caller</remarks> 
    Public Overridable Function GetAppSettingsPath() As String
        ' Builds AppData\braveBex\<ProductShortname>\Settings and creates it when missing. On
        ' failure "" is returned, so the file name is combined alone and resolves against the
        ' current directory.
        Try
            'Used to determine where to store the settings         
            Dim settingsPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
            settingsPath = IO.Path.Combine(settingsPath, ModuleMains.ProductShortname)
            settingsPath = IO.Path.Combine(settingsPath, Settingsroot)
            Dim dirInfo As New IO.DirectoryInfo(settingsPath)
            If dirInfo.Exists = False Then
                dirInfo.Create()
            End If
            Return dirInfo.FullName
        Catch ex As Exception
            FTLog.Error(ex)

            Return ""
        End Try

    End Function
    Public Overridable Function GetAppSettingsFilename() As String
        Return "ErrorCounter.config"
    End Function
#End Region
    ''' <summary> 
    ''' Saves all application settings property values 
    ''' </summary> 
    ''' <param name="context"></param> 
    ''' <param name="propvals"></param> 
    ''' <remarks> 
    ''' This code will alter the selected values and persist 
    ''' them to the selected data store. In this example, settings are stored in an XML  
    ''' file located in the user's application data directory (see the private load and save methods). 
    ''' </remarks> 
    Public Overrides Sub SetPropertyValues(ByVal context As  _
      System.Configuration.SettingsContext, ByVal propvals  _
      As System.Configuration.SettingsPropertyValueCollection)
        Try
            ' Iterate through the settings to be stored 
            ' Only dirty settings are included in propvals, and only ones relevant to this provider 
            For Each propval As SettingsPropertyValue In propvals
                ' Each value goes into the in-memory document first, and the file is written once
                ' after the loop.
                Me.SetValue(propval)
            Next
            ' A failed save is not logged. The values then remain only in the cached document
            ' until a later save succeeds.
            Try
                'Commit changes to the Xml. 
                Me.SettingsXML.Save(System.IO.Path.Combine(GetAppSettingsPath, GetAppSettingsFilename))
            Catch ex As Exception
                ' Ignore if cant save device - may be write-protected 
            End Try
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

#Region " Standard implementation "
    ''' <summary>   
    ''' This loads the requested settings into a SettingsPropertyValueCollection. 
    ''' </summary> 
    ''' <param name="context"></param> 
    ''' <param name="props"></param> 
    ''' <returns></returns> 
    ''' <remarks>Standard implementation</remarks> 
    Public Overrides Function GetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal props _
      As System.Configuration.SettingsPropertyCollection) As System.Configuration.SettingsPropertyValueCollection
        ' Create new collection of values 
        Dim values As New SettingsPropertyValueCollection()
        Try
            ' Iterate through the settings to be retrieved 
            For Each setting As SettingsProperty In props
                ' Values come back as serialized strings marked clean, so reading does not count
                ' as a change.
                Dim value As New SettingsPropertyValue(setting)
                value.IsDirty = False
                value.SerializedValue = Me.GetValue(setting)
                values.Add(value)
            Next
            Return values
        Catch ex As Exception
            ' On an error the values gathered so far are returned.
            FTLog.Error(ex)
            Return values
        End Try
    End Function
#End Region
    ''' <summary> 
    ''' Loads file contents to Xml document. 
    ''' </summary> 
    ''' <remarks></remarks> 
    Private ReadOnly Property SettingsXML() As XmlDocument
        Get
            ' If doc is already open just return it. 
            If _mSettingsXml Is Nothing Then
                ' Create new document 
                _mSettingsXml = New XmlDocument()
                ' With no resolver, DTDs and external entities named in the file are not fetched.
                _mSettingsXml.XmlResolver = Nothing
                Try
                    ' A missing or unreadable file is replaced by an empty document in memory. It
                    ' reaches disk only on the next save.
                    Dim filename As String = System.IO.Path.Combine(GetAppSettingsPath(), GetAppSettingsFilename())
                    If IO.File.Exists(filename) Then
                        ' Load document from file store 
                        _mSettingsXml.Load(filename)
                    Else
                        ' If no file, create document with declaration and root. 
                        CreateNewDocument()
                    End If
                Catch
                    ' in case load fails 
                    CreateNewDocument()
                End Try
            End If
            Return _mSettingsXml
        End Get

    End Property
    ''' <summary> 
    ''' Creates XML declaration and root. 
    ''' </summary> 
    ''' <remarks></remarks> 
    Private Sub CreateNewDocument()
        Try
            ' Create new XML declaration 
            Dim xmlDec As XmlDeclaration = _mSettingsXml.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
            ' The declaration goes first, then the single root element.
            _mSettingsXml.AppendChild(CType(xmlDec, XmlNode))

            ' Create new root element 
            Dim oRoot As XmlNode = _mSettingsXml.CreateNode(XmlNodeType.Element, Settingsroot, "")
            _mSettingsXml.AppendChild(oRoot)
        Catch
        End Try
    End Sub
    ''' <summary> 
    ''' Reads the saved user-scoped property from the roaming user settings. 
    ''' </summary> 
    ''' <param name="setting"></param> 
    ''' <returns></returns> 
    ''' <remarks></remarks> 
    Private Function GetValue(ByVal setting As System.Configuration.SettingsProperty) As String
        ' Roaming settings sit directly under Settings and the others under Settings/MainSettings.
        ' A missing element yields the default as text, e.g. "0" for the FTErrorCounter counters.
        ' Any error yields "".
        Dim value As String = ""
        Try
            Dim oSetting As XmlNode
            If Me.IsRoaming(setting) Then
                ' The setting name is used as an XPath step and as an element name, so it must be
                ' a valid XML name.
                oSetting = Me.SettingsXML.SelectSingleNode("Settings/" & setting.Name)
            Else
                oSetting = Me.SettingsXML.SelectSingleNode("Settings/MainSettings/" & setting.Name)
            End If

            If oSetting Is Nothing Then
                If Not setting.DefaultValue Is Nothing Then
                    value = setting.DefaultValue.ToString()
                Else
                    value = ""
                End If
            Else
                value = oSetting.InnerText
            End If
        Catch
            ' return empty value above 
        End Try

        Return value
    End Function

    ''' <summary> 
    ''' Stores the passed user-scoped property to the roaming user settings. 
    ''' </summary> 
    ''' <param name="propVal"></param> 
    ''' <remarks></remarks> 
    Private Sub SetValue(ByVal propVal As System.Configuration.SettingsPropertyValue)
        Dim oSettingElement As XmlElement
        Dim myElement As XmlElement
        Try
            ' A lookup that throws, or finds a node that is not an element, leaves myElement
            ' Nothing, and a new element is created below.
            If Me.IsRoaming(propVal.Property) Then
                myElement = DirectCast(Me.SettingsXML.SelectSingleNode("Settings/" & propVal.Name), XmlElement)
            Else
                myElement = DirectCast(Me.SettingsXML.SelectSingleNode("Settings/MainSettings/" & propVal.Name), XmlElement)
            End If

        Catch
            ' Setting element does not exist in Xml document. 
            myElement = Nothing
        End Try
        Try
            If Not (myElement Is Nothing) Then
                ' A Nothing SerializedValue throws here. The error is only logged and the value is
                ' not stored.
                myElement.InnerText = propVal.SerializedValue.ToString()
            ElseIf Me.IsRoaming(propVal.Property) Then
                ' store in roaming section 
                myElement = Me.SettingsXML.CreateElement(propVal.Name)
                myElement.InnerText = propVal.SerializedValue.ToString()
                Me.SettingsXML.SelectSingleNode(Settingsroot).AppendChild(myElement)
            Else
                ' become unroamed section. Only add it if it is needed 
                Try
                    ' SelectSingleNode returns Nothing for a missing node, which the check below
                    ' handles. The Catch covers a node that is not an element.
                    oSettingElement = DirectCast(Me.SettingsXML.SelectSingleNode("Settings/MainSettings"), XmlElement)
                Catch ex As Exception
                    oSettingElement = Me.SettingsXML.CreateElement("MainSettings")
                    Me.SettingsXML.SelectSingleNode(Settingsroot).AppendChild(oSettingElement)
                End Try

                If oSettingElement Is Nothing Then
                    oSettingElement = Me.SettingsXML.CreateElement("MainSettings")
                    Me.SettingsXML.SelectSingleNode(Settingsroot).AppendChild(oSettingElement)
                End If

                myElement = Me.SettingsXML.CreateElement(propVal.Name)
                myElement.InnerText = propVal.SerializedValue.ToString()
                oSettingElement.AppendChild(myElement)
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary> 
    ''' Determines if the passed setting is roaming or should be stored locally. 
    ''' In this scheme, the designation of whether or not the setting is roaming 
    ''' is applied through attributes in the Settings.vb or Settings.Designer.vb file. 
    ''' </summary> 
    ''' <param name="prop">The property to check</param> 
    ''' <returns>Boolean. True if the setting is roaming, false otherwise</returns> 
    ''' <remarks></remarks> 
    Private Function IsRoaming(ByVal prop As SettingsProperty) As Boolean
        ' Returns True only when the property carries SettingsManageabilityAttribute. The
        ' FTErrorCounter counters carry none, so they are stored under MainSettings.
        Try
            For Each d As DictionaryEntry In prop.Attributes
                Dim a As Attribute = DirectCast(d.Value, Attribute)

                If TypeOf a Is SettingsManageabilityAttribute Then
                    Return True
                End If
            Next
        Catch ex As Exception
            FTLog.Error(ex)
        End Try

        Return False
    End Function
End Class
End Namespace
