' Reads device and display settings from XML config files into a read-only object. The object is
' fetched once through the data portal and kept in a shared field until InvalidateCache clears it.
' DataPortal_Fetch loads the shared DeviceSettings.config. If that file's GeneralSettings section
' turns UserMode on and a per-user file exists, every other setting is read from the per-user file
' instead. Missing or unparsable values fall back to built-in defaults. The text of the chosen
' document is kept, so PayProcessDevicePlugins and GetPayAndProcessPluginSettings can reparse it
' later to look up plugin entries by key.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Admin

  Public Class DeviceSettingsInfo
    Inherits CalvefenReadOnlyBase(Of DeviceSettingsInfo)

#Region "Singleton Pattern"

    ''' <summary>
    ''' Shared by every caller; Nothing means the settings have not been fetched yet or were
    ''' invalidated.
    ''' </summary>
    Private Shared CachedObject As DeviceSettingsInfo = Nothing

#End Region

#Region "Business Methods"

    ''' <summary>
    ''' Fetches lazily on the first call. Later calls return the same instance, so edits to the
    ''' files are not seen until InvalidateCache runs.
    ''' </summary>
    Public Shared Function GetCachedObject() As DeviceSettingsInfo

      If CachedObject Is Nothing Then

        CachedObject = DataPortal.Fetch(Of DeviceSettingsInfo)()

      End If

      Return CachedObject

    End Function

#End Region

    ''' <summary>
    ''' Clears the shared cache, so the next GetCachedObject call goes through DataPortal_Fetch
    ''' again and rereads the files.
    ''' </summary>
    Friend Sub InvalidateCache()

      If CachedObject IsNot Nothing Then

        CachedObject = Nothing

      End If

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Places the file in the folder that ConnectionManager.ProgramFilesToCommon derives from the
    ''' executing assembly's folder. With UserMode True and a user name of U, the file name is
    ''' DeviceSettings.U.config; otherwise it is DeviceSettings.config.
    ''' </summary>
    Private Function GetDocumentPath(UserMode As Boolean) As String
      Dim UserSuffix As String = String.Empty
      If UserMode Then
        UserSuffix = String.Format(".{0}", Environment.UserName)
      End If

      Return Path.Combine(ConnectionManager.ProgramFilesToCommon(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)), String.Format("DeviceSettings{0}.config", UserSuffix))
    End Function

    ''' <summary>
    ''' Returns the named attribute of the matching Add entry, or Nothing when no entry matches. If
    ''' the entry exists but lacks the attribute, the access throws, and in DataPortal_Fetch that
    ''' sends the whole load to the defaults.
    ''' </summary>
    Private Function GetValue(document As XDocument, element As String, key As String, attribute As String) As String
      Dim SettingElement As XElement = GetElement(document, element, key)

      If SettingElement IsNot Nothing Then
        GetValue = SettingElement.Attribute(attribute).Value
      Else
        GetValue = Nothing
      End If
    End Function

    ''' <summary>
    ''' Text of the document the settings were read from, per-user or shared, or Nothing when
    ''' defaults were loaded; the plugin lookups reparse it on demand.
    ''' </summary>
    Private ReadOnly Property DocumentStream As String
      Get
        Return GetProperty(_DocumentStreamProperty)
      End Get
    End Property

    Private Shared ReadOnly _DocumentStreamProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentStream)

    ''' <summary>
    ''' Returns the first Add child of the root's named section whose Key attribute equals key. A
    ''' missing section, or any Add without a Key attribute, raises an exception that is caught
    ''' here, so the result is Nothing even if a later entry would have matched.
    ''' </summary>
    Private Function GetElement(document As XDocument, element As String, key As String) As XElement
      Try
        GetElement = (From CustomSetting In document.Root.Element(element).Elements("Add")
                      Where CustomSetting.Attribute("Key").Value = key).FirstOrDefault
      Catch
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Does the same lookup in the PayAndProcessPluginSettings section of the stored text. Any
    ''' failure returns Nothing, including no stored text, no matching key or a missing attribute.
    ''' </summary>
    Public Function GetPayAndProcessPluginSettings(key As String, attribute As String) As String
      Try
        Return (From CustomSetting In XDocument.Parse(DocumentStream).Root.Element("PayAndProcessPluginSettings").Elements("Add")
                Where CustomSetting.Attribute("Key").Value = key).FirstOrDefault.Attribute(attribute).Value()
      Catch
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Read from the shared file's GeneralSettings section; it decides whether the per-user file is
    ''' used, and cloud mode forces it True after loading.
    ''' </summary>
    Public ReadOnly Property UserMode As Boolean
      Get
        Return GetProperty(_UserModeProperty)
      End Get
    End Property

    Private Shared ReadOnly _UserModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UserMode)

    Public ReadOnly Property ApplicationUI As ApplicationUI
      Get
        Return GetProperty(_ApplicationUiProperty)
      End Get
    End Property

    Private Shared ReadOnly _ApplicationUiProperty As PropertyInfo(Of ApplicationUI) = RegisterProperty(Of ApplicationUI)(Function(c) c.ApplicationUI)

    Public ReadOnly Property DefaultFont As String
      Get
        Return GetProperty(_DefaultFontProperty)
      End Get
    End Property

    Private Shared ReadOnly _DefaultFontProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultFont)

    Public ReadOnly Property DefaultFontSize As Decimal
      Get
        Return GetProperty(_DefaultFontSizeProperty)
      End Get
    End Property

    Private Shared ReadOnly _DefaultFontSizeProperty As PropertyInfo(Of System.Decimal) = RegisterProperty(Of System.Decimal)(Function(c) c.DefaultFontSize)

    Public ReadOnly Property UseDirectX As Boolean
      Get
        Return GetProperty(_UseDirectXProperty)
      End Get
    End Property

    Private Shared ReadOnly _UseDirectXProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseDirectX)

    Public ReadOnly Property DpiAware As Boolean
      Get
        Return GetProperty(_DpiAwareProperty)
      End Get
    End Property

    Private Shared ReadOnly _DpiAwareProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DpiAware)

    Public ReadOnly Property LowResourceMode As Boolean
      Get
        Return GetProperty(_LowResourceModeProperty)
      End Get
    End Property

    Private Shared ReadOnly _LowResourceModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LowResourceMode)

    Public ReadOnly Property KioskMode As Boolean
      Get
        Return GetProperty(_KioskModeProperty)
      End Get
    End Property

    Private Shared ReadOnly _KioskModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.KioskMode)

    Public ReadOnly Property SignatureDevicePlugin As String
      Get
        Return GetProperty(_SignatureDevicePluginProperty)
      End Get
    End Property

    Private Shared ReadOnly _SignatureDevicePluginProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SignatureDevicePlugin)

    ''' <summary>
    ''' Built on first access and then kept in the field manager, so later reads return the same
    ''' list without reparsing.
    ''' </summary>
    Public ReadOnly Property PayProcessDevicePlugins As PayProcessDevicePluginList
      Get
        If Not FieldManager.FieldExists(_PayProcessDevicePluginsProperty) Then
          Dim PayProcessDevicePluginList As PayProcessDevicePluginList = Admin.PayProcessDevicePluginList.GetList()
          ' With no stored document, as after a defaults load, the list is returned exactly as
          ' GetList produced it.
          If String.IsNullOrWhiteSpace(DocumentStream) Then
            LoadProperty(_PayProcessDevicePluginsProperty, PayProcessDevicePluginList)
          Else
            Dim document As XDocument = XDocument.Parse(DocumentStream)
            For Each plugin As PayProcessDevicePlugin In PayProcessDevicePluginList
              ' Each plugin's Id is its key in the PayAndProcessPlugins section; a plugin with no
              ' entry gets Plugin set to Nothing.
              plugin.Plugin = GetValue(document, "PayAndProcessPlugins", plugin.Id.ToString, "Value")
            Next

            LoadProperty(_PayProcessDevicePluginsProperty, PayProcessDevicePluginList)
          End If
        End If


        Return GetProperty(_PayProcessDevicePluginsProperty)
      End Get
    End Property

    Private Shared ReadOnly _PayProcessDevicePluginsProperty As PropertyInfo(Of PayProcessDevicePluginList) = RegisterProperty(Of PayProcessDevicePluginList)(Function(c) c.PayProcessDevicePlugins)


    ''' <summary>
    ''' Fixed at 0, since only one settings object exists.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return 0
      End Get
    End Property


#End Region
#Region "Data Portal"

    ''' <summary>
    ''' Called by the data portal from GetCachedObject. Any exception while reading the documents
    ''' discards partial values and loads every default.
    ''' </summary>
    Private Sub DataPortal_Fetch()

      If File.Exists(GetDocumentPath(False)) Then

        Try

          Dim Document As XDocument = XDocument.Load(GetDocumentPath(False))
          Dim appUI As ApplicationUI = ApplicationUI.Default
          Dim Boolvalue As Boolean = False
          Dim DecimalValue As System.Decimal = 0

          ' UserMode is read from the shared file before the document can be swapped, so the
          ' per-user file never decides user mode.
          If Boolean.TryParse(GetValue(Document, "GeneralSettings", "UserMode", "Value"), Boolvalue) Then
            LoadProperty(_UserModeProperty, Boolvalue)
          Else
            LoadProperty(_UserModeProperty, False)
          End If

          ' If user mode is on but the per-user file is absent, the shared document stays in use
          ' for all remaining settings.
          If UserMode AndAlso File.Exists(GetDocumentPath(True)) Then
            Document = XDocument.Load(GetDocumentPath(True))
          End If

          ' Unlike LoadDefaultValues, a missing DefaultFont entry here leaves the font as Nothing
          ' rather than Tahoma.
          LoadProperty(_DefaultFontProperty, GetValue(Document, "DisplaySettings", "DefaultFont", "Value"))
          LoadProperty(_SignatureDevicePluginProperty, GetValue(Document, "SignaturePlugins", "Signature", "Value"))

          ' A missing signature entry becomes "None", the same value the defaults use.
          If SignatureDevicePlugin Is Nothing Then
            LoadProperty(_SignatureDevicePluginProperty, "None")
          End If

          ' Enum.TryParse accepts member names and numeric strings; a missing or unknown value
          ' falls back to ApplicationUI.Default.
          If [Enum].TryParse(Of ApplicationUI)(GetValue(Document, "DisplaySettings", "ApplicationUI", "Value"), appUI) Then
            LoadProperty(_ApplicationUiProperty, appUI)
          Else
            LoadProperty(_ApplicationUiProperty, ApplicationUI.Default)
          End If

          ' The size is read in the current culture, as DeviceSettings writes it, but without
          ' thousands separators, so a dotted "8.25" on a comma-decimal machine falls back to 8.25.
          If Decimal.TryParse(GetValue(Document, "DisplaySettings", "DefaultFontSize", "Value"), NumberStyles.Float, CultureInfo.CurrentCulture, DecimalValue) Then
            LoadProperty(_DefaultFontSizeProperty, DecimalValue)
          Else
            LoadProperty(_DefaultFontSizeProperty, 8.25)
          End If

          ' Each Boolean setting accepts only what Boolean.TryParse accepts, "True" or "False" in
          ' any case. Anything else, including a missing entry, takes the value in the Else
          ' branch, which matches LoadDefaultValues.
          If Boolean.TryParse(GetValue(Document, "DisplaySettings", "UseDirectX", "Value"), Boolvalue) Then
            LoadProperty(_UseDirectXProperty, Boolvalue)
          Else
            LoadProperty(_UseDirectXProperty, True)
          End If

          If Boolean.TryParse(GetValue(Document, "DisplaySettings", "DpiAware", "Value"), Boolvalue) Then
            LoadProperty(_DpiAwareProperty, Boolvalue)
          Else
            LoadProperty(_DpiAwareProperty, True)
          End If

          If Boolean.TryParse(GetValue(Document, "DisplaySettings", "LowResourceMode", "Value"), Boolvalue) Then
            LoadProperty(_LowResourceModeProperty, Boolvalue)
          Else
            LoadProperty(_LowResourceModeProperty, False)
          End If

          If Boolean.TryParse(GetValue(Document, "DisplaySettings", "KioskMode", "Value"), Boolvalue) Then
            LoadProperty(_KioskModeProperty, Boolvalue)
          Else
            LoadProperty(_KioskModeProperty, False)
          End If

          ' Stored last, and only when every read above succeeded, so it holds the document that
          ' was actually used.
          LoadProperty(_DocumentStreamProperty, Document.ToString)
        Catch
          LoadDefaultValues()
        End Try
      Else
        LoadDefaultValues()
      End If

      ' Runs after either path, so cloud mode overrides both file values and defaults. Forcing
      ' UserMode here does not reload the per-user document.
      If UserDefaultManager.CloudMode() Then
        LoadProperty(_KioskModeProperty, True)

        LoadProperty(_UseDirectXProperty, False)

        LoadProperty(_UserModeProperty, True)
      End If
    End Sub

    ''' <summary>
    ''' Used when the shared file is missing or reading it fails. The Nothing document text makes
    ''' the plugin lookups leave the list as fetched and return Nothing.
    ''' </summary>
    Private Sub LoadDefaultValues()
      LoadProperty(_DocumentStreamProperty, Nothing)
      LoadProperty(_UserModeProperty, False)
      LoadProperty(_ApplicationUiProperty, ApplicationUI.Default)
      LoadProperty(_DefaultFontProperty, "Tahoma")
      LoadProperty(_DefaultFontSizeProperty, 8.25)
      LoadProperty(_UseDirectXProperty, True)
      LoadProperty(_DpiAwareProperty, True)
      LoadProperty(_LowResourceModeProperty, False)
      LoadProperty(_KioskModeProperty, False)
      LoadProperty(_SignatureDevicePluginProperty, "None")
    End Sub

#End Region

  End Class

End Namespace
