' Builds a read-only snapshot of company-wide defaults, mostly outgoing mail settings plus
' spell-check language and quantity precision, and a read-only list of output methods. DefaultInfo
' keeps one shared instance: GetObject first asks InvalidateCache whether the cached copy is
' stale, then GetCachedObject fetches through the data portal only when nothing is cached.
' DataPortal_Fetch runs in three ordered stages: load the defaults row from the database, swap
' Outlook for Office365 in cloud mode, then optionally replace the mail fields from application
' settings. OutputMethodLookupInfoList unlocks itself, adds one child per table row, and locks
' itself again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace Common

#Region "DefaultInfo"

    ''' <summary>
    ''' Holds one row of defaults; every value is written only during DataPortal_Fetch through
    ''' LoadProperty and is exposed through read-only getters.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits CalvefenReadOnlyBase(Of DefaultInfo)

#Region " Business Methods "
        ''' <summary>
        ''' Set when the instance is constructed, which happens inside the data portal fetch, so it
        ''' records the retrieval time that InvalidateCache passes to CacheHelper.RefreshRequired.
        ''' </summary>
        Private _retrievedOn As DateTime = DateTime.Now
        ''' <summary>
        ''' One instance is shared by every caller in the process; Nothing means the next
        ''' GetCachedObject call hits the database.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Application-setting keys looked up by the override block at the end of DataPortal_Fetch.
        ''' </summary>
        Public Class CONSTANTS
            Public Const OVERRIDE_EMAIL_SETTINGS As String = "OVERRIDE_EMAIL_SETTINGS"
            Public Const EMAIL_SERVER As String = "EMAIL_SERVER"
            Public Const EMAIL_PORT As String = "EMAIL_PORT"
            ''' <summary>
            ''' The constant's name and its key differ: the setting actually read for the mail user
            ''' name is EMAIL_LOGIN.
            ''' </summary>
            Public Const EMAIL_USER As String = "EMAIL_LOGIN"
            Public Const EMAIL_PASSWORD As String = "EMAIL_PASSWORD"
            Public Const EMAIL_USELOGIN As String = "EMAIL_USELOGIN"
            Public Const EMAIL_USESSL As String = "EMAIL_USESSL"
            Public Const EMAIL_FROM As String = "EMAIL_FROM"
            Public Const EMAIL_BCC As String = "EMAIL_BCC"
            Public Const EMAIL_REPLY_TO As String = "EMAIL_REPLY_TO"
            Public Const EMAIL_REPLY_TO_USER As String = "EMAIL_REPLY_TO_USER"
            Public Const EMAIL_USEOUTLOOK As String = "EMAIL_USEOUTLOOK"
            Public Const DISABLE_OUTLOOK As String = "DISABLE_OUTLOOK"
            Public Const MAX_PARALLEL_DUP As String = "MAX_PARALLEL_DUP"
        End Class

        ''' <summary>
        ''' Nothing converts to 0 for Integer, so every instance reports Id 0.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Loaded only by the application-settings override; when no override applies it stays at
        ''' its default of False.
        ''' </summary>
        Private Shared ReadOnly _UseOutlookProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseOutlook)
        Public ReadOnly Property UseOutlook As Boolean
            Get
                Return GetProperty(_UseOutlookProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the database, but replaced with Office365 when the stored value is Outlook and
        ''' cloud mode is on.
        ''' </summary>
        Private Shared ReadOnly _EmailTypeProperty As PropertyInfo(Of EmailType) = RegisterProperty(Of EmailType)(Function(c) c.EmailType)
        Public ReadOnly Property EmailType As EmailType
            Get
                Return GetProperty(_EmailTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Server)
        Public ReadOnly Property Server As String
            Get
                Return GetProperty(_ServerProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets 0 from the database path when the stored port cannot be parsed, and 25 from the
        ''' override path in the same case.
        ''' </summary>
        Private Shared ReadOnly _PortNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PortNumber)
        Public ReadOnly Property PortNumber As Integer
            Get
                Return GetProperty(_PortNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)
        Public ReadOnly Property UserName As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _PasswordProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Password)
        Public ReadOnly Property Password As String
            Get
                Return GetProperty(_PasswordProperty)
            End Get
        End Property

        Private Shared ReadOnly _LoginRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LoginRequired)
        Public ReadOnly Property LoginRequired As Boolean
            Get
                Return GetProperty(_LoginRequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseSSLProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseSSL)
        Public ReadOnly Property UseSSL As Boolean
            Get
                Return GetProperty(_UseSSLProperty)
            End Get
        End Property

        Private Shared ReadOnly _FromAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FromAddress)
        Public ReadOnly Property FromAddress As String
            Get
                Return GetProperty(_FromAddressProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReplyToProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReplyTo)
        Public ReadOnly Property ReplyTo As String
            Get
                Return GetProperty(_ReplyToProperty)
            End Get
        End Property

        ''' <summary>
        ''' Records the database flag only; the substitution of the user's address into ReplyTo
        ''' happens separately during the fetch.
        ''' </summary>
        Private Shared ReadOnly _ReplyToUserProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReplyToUser)
        Public ReadOnly Property ReplyToUser As Boolean
            Get
                Return GetProperty(_ReplyToUserProperty)
            End Get
        End Property

        Private Shared ReadOnly _BCCProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BCC)
        Public ReadOnly Property BCC As String
            Get
                Return GetProperty(_BCCProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExchangeVersionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ExchangeVersion)
        Public ReadOnly Property ExchangeVersion As Integer
            Get
                Return GetProperty(_ExchangeVersionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a registered property: each read is delegated to DeviceSettingsInfo's own cache, so
        ''' the value can change between reads of the same DefaultInfo.
        ''' </summary>
        Public ReadOnly Property DeviceSettings As Admin.DeviceSettingsInfo
            Get
                Return Admin.DeviceSettingsInfo.GetCachedObject
            End Get
        End Property

        Private Shared ReadOnly _SpellCheckLanguageProperty As PropertyInfo(Of SpellCheckLanguage) = RegisterProperty(Of SpellCheckLanguage)(Function(c) c.SpellCheckLanguage)
        Public ReadOnly Property SpellCheckLanguage As SpellCheckLanguage
            Get
                Return GetProperty(_SpellCheckLanguageProperty)
            End Get
        End Property

        ''' <summary>
        ''' The fetch always loads 1 here; no column or setting is consulted.
        ''' </summary>
        Private Shared ReadOnly _MaxParallelDupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.MaxParallelDup)
        Public ReadOnly Property MaxParallelDup As Integer
            Get
                Return GetProperty(_MaxParallelDupProperty)
            End Get
        End Property

        ''' <summary>
        ''' Falls back to Transaction.QUANTITY_PRECISION when the stored value does not parse as an
        ''' integer.
        ''' </summary>
        Private Shared ReadOnly _QuantityPrecisionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuantityPrecision)
        Public ReadOnly Property QuantityPrecision As Integer
            Get
                Return GetProperty(_QuantityPrecisionProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Lazily fetches on first use and after each invalidation; later calls return the same
        ''' instance without touching the database.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If
            Return cachedObject
        End Function

        ''' <summary>
        ''' Unlike GetCachedObject, this runs the staleness check first, so a stale copy is
        ''' refetched while a fresh one is reused.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Clears the cache only when an instance exists and RefreshRequired reports that the
        ''' "CommonDefaults" entry changed after _retrievedOn; with nothing cached it does nothing.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            If cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("CommonDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The order matters: the cloud-mode swap must see the EmailType loaded from the row, and
        ''' the override must run last so its values win. When the view returns no rows, every
        ''' property keeps its type default, including 0 for QuantityPrecision and MaxParallelDup.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Only the first row of the view is read; any further rows are ignored.
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[cm].[DefaultsExpanded]")
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            LoadProperty(_SpellCheckLanguageProperty, dr.GetEnum(Of SpellCheckLanguage)("SpellCheckLanguage"))
                            LoadProperty(_EmailTypeProperty, dr.GetEnum(Of EmailType)("EmailType"))
                            LoadProperty(_ServerProperty, dr.GetString("MailServer"))
                            LoadProperty(_PasswordProperty, dr.GetString("MailPassword"))
                            LoadProperty(_FromAddressProperty, dr.GetString("MailFrom"))

                            LoadProperty(_BCCProperty, dr.GetString("MailBCC"))
                            LoadProperty(_ReplyToProperty, dr.GetString("MailReplyTo"))
                            LoadProperty(_UserNameProperty, dr.GetString("MailUser"))

                            LoadProperty(_MaxParallelDupProperty, 1)

                            ' Integer.TryParse writes 0 to t on failure, so a stored port of "abc"
                            ' yields PortNumber 0.
                            Dim t As Integer
                            Integer.TryParse(dr.GetString("MailServerPort"), t)
                            LoadProperty(_PortNumberProperty, t)

                            ' The flag variable is reused for several columns; TryParse resets it
                            ' to False on each failed parse, so a previous column's value cannot
                            ' carry over.
                            Dim l As Boolean
                            Boolean.TryParse(dr.GetString("MailLoginRequired"), l)
                            LoadProperty(_LoginRequiredProperty, l)
                            Boolean.TryParse(dr.GetString("MailReplyToUser"), l)
                            LoadProperty(_ReplyToUserProperty, l)

                            Boolean.TryParse(dr.GetString("MailUseSSL"), l)
                            LoadProperty(_UseSSLProperty, l)

                            ' Parses the same column again; when it is true and the current
                            ' principal has an email address, that address replaces the
                            ' MailReplyTo value loaded above.
                            Boolean.TryParse(dr.GetString("MailReplyToUser"), l)
                            If l AndAlso Not String.IsNullOrWhiteSpace(Principal.CurrentPrincipal.EmailAddress) Then
                                LoadProperty(_ReplyToProperty, Principal.CurrentPrincipal.EmailAddress)
                            End If

                            ' t is reused from the port parse; a failed parse writes 0, so an
                            ' unparsable ExchangeVersion becomes 0 rather than the port number.
                            Integer.TryParse(dr.GetString("ExchangeVersion"), t)
                            LoadProperty(_ExchangeVersionProperty, t)

                            ' Unlike the other numeric columns, a failed parse falls back to a
                            ' constant instead of 0: "3" gives 3, while an empty value gives
                            ' Transaction.QUANTITY_PRECISION.
                            If Integer.TryParse(dr.GetString("QuantityPrecision"), t) Then
                                LoadProperty(_QuantityPrecisionProperty, t)
                            Else
                                LoadProperty(_QuantityPrecisionProperty, Common.Transaction.QUANTITY_PRECISION)
                            End If
                        End If
                    End Using
                End Using
            End Using
            ' Runs after the reader and connection are closed and reads the value through the
            ' property getter, so it sees what the row supplied.
            If UserDefaultManager.CloudMode AndAlso EmailType = EmailType.Outlook Then
                LoadProperty(_EmailTypeProperty, EmailType.Office365)
            End If

            ' The override applies only when the setting equals "True" ignoring case; a missing
            ' setting is Nothing and leaves the database values alone. Inside, each mail field is
            ' replaced even if its own key is missing, which yields Nothing, while EmailType,
            ' ExchangeVersion and QuantityPrecision keep their database values.
            If String.Equals(Boolean.TrueString, System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.OVERRIDE_EMAIL_SETTINGS), StringComparison.InvariantCultureIgnoreCase) Then
                Dim server = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_SERVER)
                LoadProperty(_ServerProperty, server)
                Dim pwd = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_PASSWORD)
                LoadProperty(_PasswordProperty, pwd)
                Dim fromAddress = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_FROM)
                LoadProperty(_FromAddressProperty, fromAddress)

                Dim BccAddress = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_BCC)
                LoadProperty(_BCCProperty, BccAddress)

                Dim replyAddress = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_REPLY_TO)
                ' The user's own address wins when EMAIL_REPLY_TO_USER parses as true and the
                ' principal has an address; otherwise the configured reply address is used, even
                ' if it is Nothing.
                Dim replyToUser As Boolean
                Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_REPLY_TO_USER), replyToUser)
                If replyToUser AndAlso Not String.IsNullOrWhiteSpace(Principal.CurrentPrincipal.EmailAddress) Then
                    LoadProperty(_ReplyToProperty, Principal.CurrentPrincipal.EmailAddress)
                Else
                    LoadProperty(_ReplyToProperty, replyAddress)
                End If

                Dim username = System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_USER)
                LoadProperty(_UserNameProperty, username)

                ' The reply-to flag variable is reused to hold the Outlook flag; a failed parse
                ' leaves it False.
                replyToUser = False
                Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_USEOUTLOOK), replyToUser)
                LoadProperty(_UseOutlookProperty, replyToUser)

                ' TryParse writes 0 on failure, so the explicit reset to 25 is needed: "587" gives
                ' 587, while "abc" or a missing key gives 25.
                Dim port As Integer = 25
                If Not Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_PORT), port) Then port = 25
                LoadProperty(_PortNumberProperty, port)

                ' These two flags are true only for an exact, case-insensitive "true"; unlike
                ' Boolean.TryParse, surrounding spaces make the comparison fail.
                LoadProperty(_LoginRequiredProperty, String.Equals(Boolean.TrueString, System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_USELOGIN), StringComparison.InvariantCultureIgnoreCase))

                LoadProperty(_UseSSLProperty, String.Equals(Boolean.TrueString, System.Configuration.ConfigurationManager.AppSettings(CONSTANTS.EMAIL_USESSL), StringComparison.InvariantCultureIgnoreCase))

            End If

        End Sub

#End Region

    End Class

#End Region

#Region " OutputMethodLookupInfo "

    ''' <summary>
    ''' One row of the core.OutputMethod table, shaped for the combo checked list interface.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OutputMethodLookupInfo
        Inherits CalvefenReadOnlyBase(Of OutputMethodLookupInfo)
        Implements Reporting.IComboCheckedList

#Region " Business Methods "
        Private _Id As Integer

        Public Overrides ReadOnly Property Id() As Integer Implements Reporting.IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _description As String

        Public ReadOnly Property Description() As String Implements Reporting.IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Every output method reports itself active; the table's columns are not consulted.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements Reporting.IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances can only come from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The caller must already have advanced the reader to a row; FetchChild passes it to
        ''' Child_Fetch, which reads that row without moving the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As OutputMethodLookupInfo
            Return DataPortal.FetchChild(Of OutputMethodLookupInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the id and display text from the current row only.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("OutputMethodId")
                _description = .GetString("OutputMethod")
            End With

        End Sub

#End Region

#Region "IComboCheckedList"

        ''' <summary>
        ''' Satisfies the interface's Code member privately and always returns an empty string.
        ''' </summary>
        Private ReadOnly Property _Code As String Implements Reporting.IComboCheckedList.Code
            Get
                Return String.Empty
            End Get
        End Property

#End Region

    End Class

#End Region

#Region " OutputMethodLookupInfoList "

    ''' <summary>
    ''' Read-only list holding one OutputMethodLookupInfo for every row of core.OutputMethod.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OutputMethodLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of OutputMethodLookupInfoList, OutputMethodLookupInfo)


#Region " Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            ' The list must be unlocked for Add to work, and change events are muted so that
            ' loading does not raise one event per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[core].[OutputMethod]")
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Adds one child per row in the order the reader returns them; an empty
                        ' table leaves an empty list.
                        While dr.Read
                            Me.Add(OutputMethodLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again and restores events, so callers receive a read-only list.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
