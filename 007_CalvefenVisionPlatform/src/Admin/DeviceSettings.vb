' Holds per-machine device settings (display options, the chosen signature plugin and
' pay-and-process plugin assignments) that are kept in an XML file, not a database.
' DataPortal_Fetch loads the shared DeviceSettings.config, or builds a default document when that
' file is missing. It switches to a per-user file when the shared file enables UserMode,
' reconciles the plugin entries against PayProcessDevicePluginList and copies the values into
' properties. The full XML is also kept as text in DocumentStream:
' UpdatePayAndProcessPluginSettings edits that text in place, and DataPortal_Update parses it,
' overwrites it with the current property values and saves it to the shared or per-user path.
Imports System.Xml
Imports System.Reflection
Imports Calvefen.Vision.Platform.Common
Imports System.Configuration
Imports System.IO
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports Csla

Namespace Admin

  ''' <summary>
  ''' Device Settings
  ''' <para>Device settings are stored in an XML file "DeviceSettings.config" in the common programs folder </para>
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()> _
  Public Class DeviceSettings
    Inherits Core.CalvefenGeneralBusinessBase(Of DeviceSettings)

#Region " Properties "

#Region " Device Settings "

    ' None persisted Id
    Private Shared ReadOnly _DocumentStreamProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentStream)

    ''' <summary>
    ''' Always 0, since the settings live in a file rather than as a keyed record.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Document Stream
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DocumentStream() As String
      Get
        Return GetProperty(_DocumentStreamProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DocumentStreamProperty, value)
      End Set
    End Property

    ' None Persisted User Mode
    Private Shared ReadOnly _UserModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UserMode)

    ''' <summary>
    ''' Read-only and set only during fetch from the GeneralSettings section of the shared file; it
    ''' decides which file DataPortal_Update writes to.
    ''' </summary>
    Public ReadOnly Property UserMode() As Boolean
      Get
        Return GetProperty(_UserModeProperty)
      End Get
    End Property

#End Region

#Region " Display Settings "

    ' Set Accepted UI Property
    Private Shared ReadOnly _ApplicationUiProperty As PropertyInfo(Of Core.Enumerations.ApplicationUI) = _
    RegisterProperty(Of Core.Enumerations.ApplicationUI)(Function(c) c.ApplicationUI)

    ''' <summary>
    ''' Application UI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ApplicationUI() As Core.Enumerations.ApplicationUI
      Get
        Return GetProperty(_ApplicationUiProperty)
      End Get
      Set(ByVal value As Core.Enumerations.ApplicationUI)
        SetProperty(_ApplicationUiProperty, value)
      End Set
    End Property

    ' Default Font
    Private Shared ReadOnly _DefaultFontProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultFont)

    ''' <summary>
    ''' String Default Font
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultFont() As String
      Get
        Return GetProperty(_DefaultFontProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DefaultFontProperty, value)
      End Set
    End Property

    ' Default Font Size
    Private Shared ReadOnly _DefaultFontSizeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DefaultFontSize)

    ''' <summary>
    ''' Decimal Default Font Size
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultFontSize() As Decimal
      Get
        Return GetProperty(_DefaultFontSizeProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_DefaultFontSizeProperty, value)
      End Set
    End Property

    ' UseDirectX
    Private Shared ReadOnly _UseDirectXProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseDirectX)

    ''' <summary>
    ''' Use Direct X
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseDirectX() As Boolean
      Get
        Return GetProperty(_UseDirectXProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_UseDirectXProperty, value)
      End Set
    End Property

    ' Dpi Aware
    Private Shared ReadOnly _DpiAwareProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DpiAware)

    ''' <summary>
    ''' Dpi Aware
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DpiAware() As Boolean
      Get
        Return GetProperty(_DpiAwareProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_DpiAwareProperty, value)
      End Set
    End Property

    ' Low Resource Mode
    Private Shared ReadOnly _LowResourceModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LowResourceMode)

    ''' <summary>
    ''' Low Resource Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LowResourceMode() As Boolean
      Get
        Return GetProperty(_LowResourceModeProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_LowResourceModeProperty, value)
      End Set
    End Property

    ' Use Kiosk Mode
    Private Shared ReadOnly _KioskModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.KioskMode)

    ''' <summary>
    ''' Kiosk Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property KioskMode() As Boolean
      Get
        Return GetProperty(_KioskModeProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_KioskModeProperty, value)
      End Set
    End Property

#End Region

#Region " Signature Plugins Settings "

    Private Shared ReadOnly _SignatureDevicePluginProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SignatureDevicePlugin)

    ''' <summary>
    ''' Selected Signature Device Plugin
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SignatureDevicePlugin() As String
      Get
        Return GetProperty(_SignatureDevicePluginProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SignatureDevicePluginProperty, value)
      End Set
    End Property

#End Region

#Region " Pay And Process Plugin Settings "

    ''' <summary>
    ''' Filled during fetch from PayProcessDevicePluginList.GetList; each item's Plugin value is
    ''' read from, and saved back to, the PayAndProcessPlugins section.
    ''' </summary>
    Private Shared ReadOnly _PayProcessDevicePluginsProperty As PropertyInfo(Of PayProcessDevicePluginList) = RegisterProperty(Of PayProcessDevicePluginList)(Function(c) c.PayProcessDevicePlugins)

    ''' <summary>
    ''' Collection Of Pay And Proccess Devices Plugins
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PayProcessDevicePlugins() As PayProcessDevicePluginList
      Get
        Return GetProperty(_PayProcessDevicePluginsProperty)
      End Get
    End Property

#End Region

#End Region

#Region " Contructors "

    Public Sub New()
      ' require use of factory
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' GetObject is the entry point that runs DataPortal_Fetch through the data portal, so each
    ''' call rereads the settings file after the access check passes.
    ''' </summary>
    Public Shared Function GetObject() As DeviceSettings


      If CanAccess() = False Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(DeviceSettings).Name))
      End If

      Return DataPortal.Fetch(Of DeviceSettings)()

    End Function

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Adds the CSLA validation rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' Binds CheckFontSize to DefaultFontSize, so the rule runs whenever that property is changed
      ' through SetProperty.
      ValidationRules.AddRule(Of DeviceSettings)(AddressOf CheckFontSize, _DefaultFontSizeProperty)

    End Sub

    ''' <summary>
    ''' Accepts sizes from 1 to 15 inclusive and reports a failure through e.Description. The
    ''' default 8.25 passes, 0.5 fails with the lower-bound message, and 16 fails with the
    ''' upper-bound one.
    ''' </summary>
    Public Shared Function CheckFontSize(ByVal target As DeviceSettings, _
                                        ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.DefaultFontSize < 1 Then
        e.Description = "Default font size cannot be less than 1"
        Return False
      ElseIf target.DefaultFontSize > 15 Then
        e.Description = "Default font size cannot be greater than 15"
        Return False
      End If

      Return True

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Builds the path from the executing assembly's folder after mapping it through
    ''' ProgramFilesToCommon. With UserMode False the file name is DeviceSettings.config; with True
    ''' the Windows user name is inserted, so a user named clerk gets DeviceSettings.clerk.config.
    ''' </summary>
    Private Function GetDocumentPath(ByVal UserMode As Boolean) As String

      Dim Extension As String = String.Empty

      If (UserMode) Then
        Extension = String.Format(".{0}", Environment.UserName)
      End If

      Return Path.Combine(ProgramFilesToCommon(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)), String.Format("DeviceSettings{0}.config", Extension))

    End Function

    ''' <summary>
    ''' Retrieve and element
    ''' </summary>
    ''' <param name="document">Document</param>
    ''' <param name="element">Element name</param>
    ''' <param name="key">Key attribute</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetElement(ByVal document As XDocument, ByVal element As String, ByVal key As String) As XElement

      Try

        ' Finds the first Add child of the named section whose Key attribute equals key, or
        ' Nothing when none matches. A missing section, or an Add element without a Key attribute,
        ' throws inside the query.
        Return (From result In document.Root.Element(element).Elements("Add") Where result.Attribute("Key").Value = key).FirstOrDefault

      Catch ex As Exception

        ' Any such failure is reported as one generic corrupt-settings error, and the original
        ' exception is not attached.
        Throw New Exception("Corrupt device settings")

      End Try

    End Function

    ''' <summary>
    ''' Create an element
    ''' </summary>
    ''' <param name="key">Setting key</param>
    ''' <param name="value">Setting value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateElement(ByVal key As String, ByVal value As String) As XElement

      Dim Element As XElement

      Element = New XElement("Add")
      Element.Add(New XAttribute("Key", key), New XAttribute("Value", value))

      Return Element

    End Function

    ''' <summary>
    ''' Get a setting value
    ''' </summary>
    ''' <param name="document">Document</param>
    ''' <param name="element">Element name</param>
    ''' <param name="key">Setting key</param>
    ''' <param name="attribute">Attribute name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetValue(ByVal document As XDocument, ByVal element As String, ByVal key As String, ByVal attribute As String) As String

      ' Nothing means the key is absent, and LoadDocumentSettings treats that as "use the
      ' default"; a matched element that lacks the requested attribute throws here instead.
      Dim ChildElement As XElement = Me.GetElement(document, element, key)

      If ChildElement IsNot Nothing Then
        Return ChildElement.Attribute(attribute).Value
      End If

      Return Nothing

    End Function

    ''' <summary>
    ''' Update element
    ''' </summary>
    ''' <param name="document">Document</param>
    ''' <param name="element">Element name</param>
    ''' <param name="key">Setting key</param>
    ''' <param name="value">Setting value</param>
    ''' <remarks></remarks>
    Private Sub UpdateValue(ByRef document As XDocument, ByVal element As String, ByVal key As String, ByVal value As String)

      Dim ChildElement As XElement = Me.GetElement(document, element, key)

      If ChildElement IsNot Nothing Then
        ' Clearing all attributes and re-adding only Key and Value drops any extra attributes the
        ' element had.
        ChildElement.Attributes.Remove()
        ChildElement.Add(New XAttribute("Key", key), New XAttribute("Value", value))
      Else
        ' A missing key is appended as a new Add element, so a save also fills in settings an
        ' older file lacks; the section itself must exist or this throws.
        document.Root.Element(element).Add(Me.CreateElement(key, value))
      End If

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Rewrites the Add entry for key in PayAndProcessPluginSettings with Key plus one attribute
    ''' per dictionary entry, creating the entry if absent. It works on the parsed DocumentStream
    ''' and stores the result back there, so the change only reaches disk when DataPortal_Update
    ''' later parses and saves that text.
    ''' </summary>
    Public Sub UpdatePayAndProcessPluginSettings(ByVal key As String, ByVal attributes As Dictionary(Of String, String))

      Dim Found As Boolean = False
      Dim Document As XDocument = XDocument.Parse(Me.DocumentStream)
      Dim PluginSettings As XElement = Me.GetElement(Document, "PayAndProcessPluginSettings", key)

      If PluginSettings IsNot Nothing Then
        ' Existing attributes are removed so only the new set remains; Key is re-added first
        ' because GetElement matches on it.
        PluginSettings.Attributes.Remove()
        Found = True
      Else
        PluginSettings = New XElement("Add")
        Found = False
      End If

      PluginSettings.Add(New XAttribute("Key", key))

      For Each attribute As KeyValuePair(Of String, String) In attributes
        PluginSettings.Add(New XAttribute(attribute.Key, attribute.Value))
      Next

      ' Only a newly created element needs attaching; an existing one was already edited in place
      ' inside the document.
      If Found = False Then
        Document.Root.Element("PayAndProcessPluginSettings").Add(PluginSettings)
      End If

      ' LoadProperty stores the text without marking the object dirty; DeviceSettingsMarkDirty is
      ' the public way to flag the object so it gets saved.
      Me.LoadProperty(_DocumentStreamProperty, Document.ToString)

    End Sub

#End Region

#Region " Public Methods "

    Public Sub DeviceSettingsMarkDirty()

      MyBase.MarkDirty()

    End Sub

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch()

      Dim Document As XDocument = Nothing

      ' Try and load a config file
      If File.Exists(Me.GetDocumentPath(False)) Then

        Try

          Document = XDocument.Load(Me.GetDocumentPath(False))

          ' UserMode is read from the shared file only; the contents of a per-user file never
          ' change it.
          Me.LoadUserModeSettings(Document)

          ' When user mode is on and a per-user file exists, that file replaces the shared
          ' document for everything that follows; without one, the shared settings are used.
          If Me.UserMode = True AndAlso File.Exists(Me.GetDocumentPath(True)) Then
            Document = XDocument.Load(Me.GetDocumentPath(True))
          End If

        Catch ex As Exception
          ' Load or parse errors from either file surface as the same corrupt-settings error.
          Throw New Exception("Corrupt device settings")
        End Try
      Else
        ' With no shared file, a default document is built in memory, and nothing is written until
        ' an update saves it.
        Document = Me.CreateDocument
      End If

      'Update Plugins
      Me.UpdatePayAndProcessPlugins(Document)
      ' Runs after UpdatePayAndProcessPlugins, so each listed plugin already has an entry to read.
      Me.LoadDocumentSettings(Document)
      'Save To ConfigProperty
      Me.LoadProperty(_DocumentStreamProperty, Document.ToString)

      ' No settings file. Add the default pay and process plugin settings
      If File.Exists(Me.GetDocumentPath(False)) = False Then
        ' Only when the shared file is absent: an entry with Address and Port attributes is added
        ' under the given key through UpdatePayAndProcessPluginSettings, which reparses the
        ' DocumentStream stored just above.
        Dim Attributes As New Dictionary(Of String, String)
        Attributes.Add("Address", "127.0.0.1")
        Attributes.Add("Port", "2011")
        Me.UpdatePayAndProcessPluginSettings("29E564508DA040E0B7AE7F3DFB1ABC46", Attributes)
      End If

    End Sub

    ''' <summary>
    ''' Builds the skeleton the other methods expect. It has a DeviceSettings root with five
    ''' sections, defaults for UserMode and the display options, Signature set to None, and empty
    ''' plugin sections that are filled later.
    ''' </summary>
    Private Function CreateDocument() As XDocument

      Dim Document As XDocument = New XDocument

      Dim Settings As XElement = New XElement("DeviceSettings")
      Dim GeneralSettings As XElement = New XElement("GeneralSettings")
      Dim DisplaySettings As XElement = New XElement("DisplaySettings")
      Dim SignaturePlugins As XElement = New XElement("SignaturePlugins")
      Dim PayAndProcessPlugins As XElement = New XElement("PayAndProcessPlugins")
      Dim PayAndProcessPluginSettings As XElement = New XElement("PayAndProcessPluginSettings")

      GeneralSettings.Add(Me.CreateElement("UserMode", False.ToString))
      DisplaySettings.Add(Me.CreateElement("ApplicationUI", Core.Enumerations.ApplicationUI.Default.ToString))
      DisplaySettings.Add(Me.CreateElement("DefaultFont", "Tahoma"))
      ' 8.25 matches the fallback in LoadDocumentSettings and lies within the 1 to 15 range that
      ' CheckFontSize allows.
      DisplaySettings.Add(Me.CreateElement("DefaultFontSize", (8.25D).ToString))
      DisplaySettings.Add(Me.CreateElement("LowResourceMode", False.ToString))
      DisplaySettings.Add(Me.CreateElement("KioskMode", False.ToString))
      DisplaySettings.Add(Me.CreateElement("UseDirectX", True.ToString))
      DisplaySettings.Add(Me.CreateElement("DpiAware", True.ToString))
      SignaturePlugins.Add(Me.CreateElement("Signature", "None"))

      Settings.Add(GeneralSettings)
      Settings.Add(DisplaySettings)
      Settings.Add(SignaturePlugins)
      Settings.Add(PayAndProcessPlugins)
      Settings.Add(PayAndProcessPluginSettings)
      Document.Add(Settings)

      Return Document

    End Function

    ''' <summary>
    ''' Update Settings Document With New PayAndProcessDevice Plugins List Stored Plugins
    ''' </summary>
    Private Sub UpdatePayAndProcessPlugins(ByRef document As XDocument)

      'Grab possible plugins 
      Dim possiblePlugins = PayProcessDevicePluginList.GetList()

      'Add Plugins MISSING from document file
      For Each plugin As PayProcessDevicePlugin In possiblePlugins
        ' Adds an entry with Value None for each available plugin whose Id has no matching Key in
        ' PayAndProcessPlugins.
        If (From p In document.Root.Element("PayAndProcessPlugins").Elements() Where p.Attribute("Key").Value = plugin.Id.ToString).FirstOrDefault Is Nothing Then
          document.Root.Element("PayAndProcessPlugins").Add(Me.CreateElement(plugin.Id.ToString, "None"))
        End If
      Next

      'Remove obsolete plugins in document file
      For Each plugin As XElement In document.Root.Element("PayAndProcessPlugins").Elements.ToList()
        ' The loop walks a ToList snapshot, so removing elements does not disturb the enumeration;
        ' any entry whose Key matches no available plugin Id is dropped.
        If possiblePlugins.FirstOrDefault(Function(obj) obj.Id.ToString = plugin.Attribute("Key").Value) Is Nothing Then
          plugin.Remove()
        End If
      Next

    End Sub

    Private Sub LoadUserModeSettings(ByVal document As XDocument)

      Dim IsInUserMode As Boolean = False

      ' A missing or unparseable value falls back to False, which means the shared file is used.
      If Boolean.TryParse(Me.GetValue(document, "GeneralSettings", "UserMode", "Value"), IsInUserMode) Then
        Me.LoadProperty(_UserModeProperty, IsInUserMode)
      Else
        Me.LoadProperty(_UserModeProperty, False)
      End If
    End Sub

    ''' <summary>
    ''' Copies each setting into its property with LoadProperty, so no rules run and the object
    ''' stays clean. Missing or unparseable values get defaults: ApplicationUI Default, font size
    ''' 8.25, UseDirectX and DpiAware True, LowResourceMode and KioskMode False, Signature None.
    ''' DefaultFont has no fallback and can be Nothing.
    ''' </summary>
    Private Sub LoadDocumentSettings(ByVal document As XDocument)

      Dim EnumSetting As Core.Enumerations.ApplicationUI = Core.Enumerations.ApplicationUI.Default
      Dim BooleanSetting As Boolean = False
      Dim DecimalSetting As Decimal = 0
      ' A fresh plugin list is loaded here, and its Plugin values are filled from the document at
      ' the end of this method.
      Me.LoadProperty(_PayProcessDevicePluginsProperty, PayProcessDevicePluginList.GetList)
      Me.LoadProperty(_DefaultFontProperty, Me.GetValue(document, "DisplaySettings", "DefaultFont", "Value"))
      Me.LoadProperty(_SignatureDevicePluginProperty, Me.GetValue(document, "SignaturePlugins", "Signature", "Value"))

      If Me.SignatureDevicePlugin Is Nothing Then
        Me.LoadProperty(_SignatureDevicePluginProperty, "None")
      End If

      ' Enum.TryParse returns False for Nothing or for a name the enumeration lacks, and that
      ' value then maps to Default.
      If [Enum].TryParse(Me.GetValue(document, "DisplaySettings", "ApplicationUI", "Value"), EnumSetting) Then
        Me.LoadProperty(Of Core.Enumerations.ApplicationUI)(_ApplicationUiProperty, EnumSetting)
      Else
        Me.LoadProperty(Of Core.Enumerations.ApplicationUI)(_ApplicationUiProperty, Core.Enumerations.ApplicationUI.Default)
      End If

      ' Parsed with the current culture, the same culture DataPortal_Update uses when it writes
      ' the value with ToString.
      If Decimal.TryParse(Me.GetValue(document, "DisplaySettings", "DefaultFontSize", "Value"), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, DecimalSetting) Then
        Me.LoadProperty(Of Decimal)(_DefaultFontSizeProperty, DecimalSetting)
      Else
        Me.LoadProperty(_DefaultFontSizeProperty, 8.25)
      End If

      If Boolean.TryParse(Me.GetValue(document, "DisplaySettings", "UseDirectX", "Value"), BooleanSetting) Then
        Me.LoadProperty(_UseDirectXProperty, BooleanSetting)
      Else
        Me.LoadProperty(_UseDirectXProperty, True)
      End If

      If Boolean.TryParse(Me.GetValue(document, "DisplaySettings", "DpiAware", "Value"), BooleanSetting) Then
        Me.LoadProperty(_DpiAwareProperty, BooleanSetting)
      Else
        Me.LoadProperty(_DpiAwareProperty, True)
      End If

      If Boolean.TryParse(Me.GetValue(document, "DisplaySettings", "LowResourceMode", "Value"), BooleanSetting) Then
        Me.LoadProperty(_LowResourceModeProperty, BooleanSetting)
      Else
        Me.LoadProperty(_LowResourceModeProperty, False)
      End If

      If Boolean.TryParse(Me.GetValue(document, "DisplaySettings", "KioskMode", "Value"), BooleanSetting) Then
        Me.LoadProperty(_KioskModeProperty, BooleanSetting)
      Else
        Me.LoadProperty(_KioskModeProperty, False)
      End If

      ' Every plugin has an entry after UpdatePayAndProcessPlugins, so Plugin gets either None or
      ' the saved value.
      For Each plugin As PayProcessDevicePlugin In Me.PayProcessDevicePlugins
        plugin.Plugin = Me.GetValue(document, "PayAndProcessPlugins", plugin.Id.ToString, "Value")
      Next

    End Sub

    ''' <summary>
    ''' Update
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub DataPortal_Update()

      ' Starts from DocumentStream rather than the file, so edits from
      ' UpdatePayAndProcessPluginSettings and entries added during fetch are kept; UserMode itself
      ' is not written back.
      Dim document As XDocument = XDocument.Parse(Me.DocumentStream)

      Me.UpdateValue(document, "DisplaySettings", "ApplicationUI", Me.ApplicationUI.ToString)
      Me.UpdateValue(document, "DisplaySettings", "DefaultFont", Me.DefaultFont)
      Me.UpdateValue(document, "DisplaySettings", "DefaultFontSize", Me.DefaultFontSize.ToString)
      Me.UpdateValue(document, "DisplaySettings", "UseDirectX", Me.UseDirectX.ToString)
      Me.UpdateValue(document, "DisplaySettings", "DpiAware", Me.DpiAware.ToString)
      Me.UpdateValue(document, "DisplaySettings", "LowResourceMode", Me.LowResourceMode.ToString)
      Me.UpdateValue(document, "DisplaySettings", "KioskMode", Me.KioskMode.ToString)
      Me.UpdateValue(document, "SignaturePlugins", "Signature", Me.SignatureDevicePlugin)

      For Each plugin As PayProcessDevicePlugin In Me.PayProcessDevicePlugins
        Me.UpdateValue(document, "PayAndProcessPlugins", plugin.Id.ToString, plugin.Plugin)
      Next

      Try
        ' Writes to the per-user file when UserMode is on and to the shared file otherwise, then
        ' clears the DeviceSettings cache held by the default manager so later reads see the
        ' change.
        document.Save(Me.GetDocumentPath(Me.UserMode))
        DefaultManager.GetManager().CM.DeviceSettings.InvalidateCache()
      Catch
        ' A failure in either the save or the cache invalidation becomes one generic error.
        Throw New Exception("Could not save device settings")
      End Try

    End Sub

#End Region

  End Class
End Namespace
