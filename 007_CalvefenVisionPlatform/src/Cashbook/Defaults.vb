' Provides the cashbook module's settings in two forms: DefaultInfo, a read-only snapshot kept in
' one shared cache, and Defaults, an editable object for the single settings record whose Id is 1.
' Both read the first row of [cb].[DefaultsExpanded] and parse each column from its text, so a
' value that does not parse becomes 0 or False. DefaultInfo is refetched only after CacheHelper
' reports its stored retrieval date as stale, and it loads its two tax control accounts on first
' access from stored IDs. Defaults stops the force flags from being set while their level is None,
' and saves every setting through the [cb].[mergeDefault] procedure inside one transaction scope.
Imports System.Security
Imports System.Security.Permissions
Imports System.Text
Imports System.Transactions
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Cashbook

    ''' <summary>
    ''' Read-only view of the cashbook defaults that other code gets through GetCachedObject or
    ''' GetObject, so the settings row is not fetched on every use.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Account ID parsed during DataPortal_Fetch and kept outside the field manager;
        ''' TaxOnPaymentControl turns it into an account object on first access.
        ''' </summary>
        Dim _TaxOnPaymentControlID As Integer
        ''' <summary>
        ''' Same as the payment ID, but for the receipt control account that TaxOnReceiptControl
        ''' loads.
        ''' </summary>
        Dim _TaxOnReceiptControlID As Integer

        ''' <summary>
        ''' Sets the project level being used
        ''' </summary>
        Public ReadOnly Property ProjectLevel() As TransactionLevelMethod
            Get
                Return MyBase.GetProperty(_ProjectLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
            RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)

        ''' <summary>
        ''' Defines if project codes are forced to be entered
        ''' </summary>
        Public ReadOnly Property ForceProject() As Boolean
            Get
                Return MyBase.GetProperty(_ForceProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ForceProject)

        ''' <summary>
        ''' Sets is the auto posting screen is to show
        ''' </summary>
        Public ReadOnly Property ShowAutoPostingScreen() As Boolean
            Get
                Return MyBase.GetProperty(_ShowAutoPostingScreenProperty)
            End Get
        End Property
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)

        ''' <summary>
        ''' Tax on payment account to automatically generate global tax transactions
        ''' </summary>
        Public ReadOnly Property TaxOnPaymentControl() As GeneralLedger.AccountDetailInfo
            Get
                ' The field does not exist until the first read, so the account lookup runs once;
                ' later reads find the field and return the loaded object without another fetch.
                If Not FieldManager.FieldExists(_TaxOnPaymentControlProperty) Then
                    LoadProperty(_TaxOnPaymentControlProperty, AccountDetailInfo.GetObject(_TaxOnPaymentControlID))
                End If
                Return MyBase.GetProperty(_TaxOnPaymentControlProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered but not filled by DataPortal_Fetch; only the TaxOnPaymentControl getter loads
        ''' it, from _TaxOnPaymentControlID.
        ''' </summary>
        Private Shared ReadOnly _TaxOnPaymentControlProperty As PropertyInfo(Of AccountDetailInfo) = _
            RegisterProperty(Of AccountDetailInfo)(Function(c) c.TaxOnPaymentControl)

        ''' <summary>
        ''' Tax on receipt account to automatically generate global tax transactions
        ''' </summary>
        Public ReadOnly Property TaxOnReceiptControl() As GeneralLedger.AccountDetailInfo
            Get
                ' Lazy load like TaxOnPaymentControl: the first read fetches the account for
                ' _TaxOnReceiptControlID and stores it in the field, and later reads reuse it.
                If Not FieldManager.FieldExists(_TaxOnReceiptControlProperty) Then
                    LoadProperty(_TaxOnReceiptControlProperty, AccountDetailInfo.GetObject(_TaxOnReceiptControlID))
                End If
                Return MyBase.GetProperty(_TaxOnReceiptControlProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxOnReceiptControlProperty As PropertyInfo(Of AccountDetailInfo) = _
            RegisterProperty(Of AccountDetailInfo)(Function(c) c.TaxOnReceiptControl)

        ''' <summary>
        ''' Sets the method of analysis code to be used
        ''' </summary>
        Public ReadOnly Property AnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return MyBase.GetProperty(_AnalysisCodeLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
            RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)

        ''' <summary>
        ''' Sets if an analysis code is to be forced to be entered
        ''' </summary>
        Public ReadOnly Property ForceAnalysisCode() As Boolean
            Get
                Return MyBase.GetProperty(_ForceAnalysisCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)

#End Region

#Region " Factory Methods "

        ' Holds the date the object was created
        Private _retrievedOn As DateTime = DateTime.Now

        ' Defines the cached object to be used
        Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Fetches only when no instance is cached, either on first use or after InvalidateCache
        ''' has cleared it; otherwise it returns the same shared instance with no staleness check.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If

            Return cachedObject
        End Function

        ''' <summary>
        ''' Retrieves the defaults for the system
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            ' The staleness check runs first, so this returns a new instance only when CacheHelper
            ' says a refresh is needed; a cache that is still current is returned unchanged.
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Invalidates the cache memory object so that it is renewed on next access
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            ' Nothing is cached yet, so there is nothing to drop; GetCachedObject will fetch on
            ' its next call anyway.
            If Not cachedObject Is Nothing Then
                ' Staleness is judged from _retrievedOn, which the fetch sets from the
                ' RetrieveDate column, under the key "CashbookDefaults". Setting the field to
                ' Nothing makes the next GetCachedObject call fetch again.
                If CacheHelper.RefreshRequired("CashbookDefaults", cachedObject._retrievedOn) Then
                    cachedObject = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the first row of the expanded defaults view and parses each setting from its text,
        ''' using zero or False when a value does not parse.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[cb].[DefaultsExpanded]")
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' An empty view means no settings row exists, so the fetch fails rather
                        ' than returning defaults built from nothing.
                        If Not edr.Read Then
                            Throw New DoesNotExistException(Me.GetType)
                        End If

                        With edr
                            ' level and enabled are reused for every column. TryParse overwrites
                            ' them even when it fails, so a column that does not parse gives 0 or
                            ' False, not the value left from the previous column.
                            Dim level As Integer
                            Dim enabled As Boolean

                            ' Only the ID is stored here. For example, the text "15" gives 15,
                            ' while empty text gives 0, and the account itself is looked up later
                            ' by TaxOnPaymentControl.
                            Integer.TryParse(.GetString("TaxOnPaymentControl"), level)
                            _TaxOnPaymentControlID = level

                            Integer.TryParse(.GetString("TaxOnReceiptControl"), level)
                            _TaxOnReceiptControlID = level

                            ' Project settings come from the row only when the licence includes
                            ' project maintenance; otherwise the stored values are ignored.
                            If LicenseRights.ModuleRights.HasProjectMaintenance Then
                                ' Load the project settings
                                Integer.TryParse(.GetString("ProjectLevel"), level)
                                LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, level)

                                Boolean.TryParse(.GetString("ForceProject"), enabled)
                                LoadProperty(_ForceProjectProperty, enabled)
                            Else
                                ' Without project rights the snapshot always reports no project
                                ' level and no forced project, whatever the table holds.
                                LoadProperty(_ProjectLevelProperty, TransactionLevelMethod.None)
                                LoadProperty(_ForceProjectProperty, False)
                            End If

                            ' Load the analysis code levels
                            Integer.TryParse(.GetString("AnalysisCodeLevel"), level)
                            ' The parsed integer is converted to the TransactionLevelMethod value
                            ' with the same number.
                            LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, level)

                            ' Loads the settings
                            Boolean.TryParse(.GetString("ForceAnalysisCode"), enabled)
                            LoadProperty(_ForceAnalysisCodeProperty, enabled)

                            Boolean.TryParse(.GetString("ShowAutoPostingScreen"), enabled)
                            LoadProperty(_ShowAutoPostingScreenProperty, enabled)

                            ' Sets the retrieval date
                            _retrievedOn = .GetDateTime("RetrieveDate")
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents the cashbook settings for the system
    ''' </summary>
    <Serializable()> _
    Public Class Defaults
        Inherits CalvefenGeneralBusinessBase(Of Defaults)
        Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' Holds the only object which should exist for defaults
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Fixed at 1 because only one settings record exists; ILockableObject.Id below
                ' returns the same number.
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Sets the project level being used
        ''' </summary>
        ''' <remarks>If no projects then this must be set to none</remarks>
        Public Property ProjectLevel() As TransactionLevelMethod
            Get
                Return MyBase.GetProperty(_ProjectLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                MyBase.SetProperty(_ProjectLevelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
            RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)

        ''' <summary>
        ''' Defines if project codes are forced to be entered
        ''' </summary>
        Public Property ForceProject() As Boolean
            Get
                Return MyBase.GetProperty(_ForceProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_ForceProjectProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ForceProject)

        ''' <summary>
        ''' Sets the method of analysis code to be used
        ''' </summary>
        Public Property AnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return MyBase.GetProperty(_AnalysisCodeLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                MyBase.SetProperty(_AnalysisCodeLevelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
            RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)

        ''' <summary>
        ''' Sets if an analysis code is to be forced to be entered
        ''' </summary>
        Public Property ForceAnalysisCode() As Boolean
            Get
                Return MyBase.GetProperty(_ForceAnalysisCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_ForceAnalysisCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)

        ''' <summary>
        ''' Sets the company template number to be used in creating the batches
        ''' </summary>
        Public Property CashbookTemplateNumber() As TransactionAutoNumber
            Get
                Return MyBase.GetProperty(_CashbookTemplateNumberProperty)
            End Get
            Set(ByVal value As TransactionAutoNumber)
                MyBase.SetProperty(_CashbookTemplateNumberProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CashbookTemplateNumberProperty As PropertyInfo(Of TransactionAutoNumber) = _
            RegisterProperty(Of TransactionAutoNumber)(Function(c) c.CashbookTemplateNumber)

        ''' <summary>
        ''' Sets the cashbook number to be used
        ''' </summary>
        Public Property CashBookNumber() As TransactionAutoNumber
            Get
                Return MyBase.GetProperty(_CashBookNumberProperty)
            End Get
            Set(ByVal value As TransactionAutoNumber)
                MyBase.SetProperty(_CashBookNumberProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CashBookNumberProperty As PropertyInfo(Of TransactionAutoNumber) = _
            RegisterProperty(Of TransactionAutoNumber)(Function(c) c.CashBookNumber)

        ''' <summary>
        ''' Sets is the auto posting screen is to show
        ''' </summary>
        Public Property ShowAutoPostingScreen() As Boolean
            Get
                Return MyBase.GetProperty(_ShowAutoPostingScreenProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_ShowAutoPostingScreenProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)

        ''' <summary>
        ''' Tax on payment account to automatically generate global tax transactions
        ''' </summary>
        <Required()> _
        Public Property TaxOnPaymentControl() As Integer
            Get
                Return MyBase.GetProperty(_TaxOnPaymentControlProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_TaxOnPaymentControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TaxOnPaymentControlProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.TaxOnPaymentControl)

        ''' <summary>
        ''' Tax on receipt account to automatically generate global tax transactions
        ''' </summary>
        <Required()> _
        Public Property TaxOnReceiptControl() As Integer
            Get
                Return MyBase.GetProperty(_TaxOnReceiptControlProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_TaxOnReceiptControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TaxOnReceiptControlProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.TaxOnReceiptControl)

#End Region

#Region " Static Methods "

        ''' <summary>
        ''' Gets a specific setting from the options
        ''' </summary>
        Public Shared Function GetSetting(Of T)(ByVal Key As String) As T
            ' The key is passed as the @OptionKey parameter; only the fixed column and table names
            ' are formatted into the SQL text. ScalarCommand converts the single returned value to
            ' T.
            Return ScalarCommand.Execute(Of T)( _
                String.Format("SELECT {0} FROM {1} WHERE {2} = @OptionKey", _
                    "OptionValue", "[cb].[Defaults]", "OptionKey"), _
                New Dictionary(Of String, Object) From {{"@OptionKey", Key}})
        End Function

        ''' <summary>
        ''' Convenience overload that returns the option value as a string.
        ''' </summary>
        Public Shared Function GetSetting(ByVal Key As String) As String
            Return GetSetting(Of String)(Key)
        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Stops the force flags from being edited while their matching level is None, so a setter
        ''' call for them is refused; every other property uses the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Example: with ProjectLevel at None, setting ForceProject to True is refused, while
            ' any level other than None passes the property to the base check.
            If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = TransactionLevelMethod.None Then
                Return False
            ElseIf propertyName = _ForceAnalysisCodeProperty.Name AndAlso AnalysisCodeLevel = TransactionLevelMethod.None Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' ValidateProjectLevel is added before ProjectsAreLicensed, so both rules run whenever
            ' ProjectLevel changes.
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateAnalysisLevel, _AnalysisCodeLevelProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _TaxOnPaymentControlProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _TaxOnReceiptControlProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)
        End Sub

        ''' <summary>
        ''' Considers the validity of projects levels
        ''' </summary>
        Private Shared Function ValidateProjectLevel(ByVal target As Defaults, ByVal e As RuleArgs) As Boolean
            ' Cashbook allows no project level by header: setting ByHeader breaks the rule with
            ' this description and returns early.
            If target.ProjectLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "Cashbook cannot have project level by header"
                Return False
            End If

            ' Clearing ForceProject when the level is None keeps the pair consistent without a
            ' separate save-time check.
            If target.ProjectLevel = TransactionLevelMethod.None Then
                ' CanWriteProperty refuses ForceProject while the level is None, so the write has
                ' to bypass property checks or it would be blocked.
                Using target.BypassPropertyChecks
                    target.ForceProject = False
                End Using
            End If

            Return True
        End Function

        ''' <summary>
        ''' Considers the validity of analysis code levels
        ''' </summary>
        Private Shared Function ValidateAnalysisLevel(ByVal target As Defaults, ByVal e As RuleArgs) As Boolean

            ' Same clearing as ValidateProjectLevel, for the analysis flag. This rule has no
            ' invalid level, so it always returns True.
            If target.AnalysisCodeLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceAnalysisCode = False
                End Using
            End If

            Return True
        End Function

#End Region

#Region " Factory Methods "

        Public Shared Function GetObject() As Defaults
            ' Either edit or access permission is enough; the exception is thrown only when the
            ' user has neither.
            If Not CanEdit() AndAlso Not CanAccess() Then Throw New SecurityException(String.Format( _
                "User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))

            ' Fetching is the only way to get this object, because create and delete both throw.
            Return DataPortal.Fetch(Of Defaults)()
        End Function

        ''' <summary>
        ''' The settings record is expected to exist already, so creating a new one is not
        ''' supported.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            Throw New NotImplementedException("Cannot create this object")
        End Sub

        Private Sub DataPortal_Fetch()
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[cb].[DefaultsExpanded]")
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' A missing row raises DoesNotExistException, as in DefaultInfo.
                        If Not edr.Read Then
                            Throw New DoesNotExistException(Me.GetType)
                        End If

                        With edr
                            Dim level As Integer
                            Dim enabled As Boolean

                            ' Load the project settings
                            Integer.TryParse(.GetString("ProjectLevel"), level)
                            ' Unlike DefaultInfo, this object loads the project settings whatever
                            ' the licence rights.
                            LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, level)

                            Integer.TryParse(.GetString("TaxOnPaymentControl"), level)
                            LoadProperty(_TaxOnPaymentControlProperty, level)

                            Integer.TryParse(.GetString("TaxOnReceiptControl"), level)
                            LoadProperty(_TaxOnReceiptControlProperty, level)

                            Boolean.TryParse(.GetString("ForceProject"), enabled)
                            LoadProperty(_ForceProjectProperty, enabled)

                            ' Load the analysis code levels
                            Integer.TryParse(.GetString("AnalysisCodeLevel"), level)
                            LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, level)

                            Boolean.TryParse(.GetString("ForceAnalysisCode"), enabled)
                            LoadProperty(_ForceAnalysisCodeProperty, enabled)

                            Boolean.TryParse(.GetString("ShowAutoPostingScreen"), enabled)
                            LoadProperty(_ShowAutoPostingScreenProperty, enabled)

                            ' The two numbering settings do not come from the reader; each is
                            ' built from the entity type name, its table and the column that holds
                            ' the number.
                            LoadProperty(_CashbookTemplateNumberProperty, _
                                         TransactionAutoNumber.GetTransactionAutoNumber( _
                                                GetType(CashbookTemplate).Name, _
                                                "[cb].[CashbookTemplate]", _
                                                "Code"))

                            LoadProperty(_CashBookNumberProperty, _
                                         TransactionAutoNumber.GetTransactionAutoNumber( _
                                                GetType(Cashbook.Transaction.Cashbook).Name, _
                                                "[cb].[Cashbook]", _
                                                "CashbookNumber"))

                        End With
                    End Using

                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            ' The TransactionScope attribute runs the option saves and the child updates in one
            ' transaction, so a failure rolls them all back together.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    ' The same command runs once per option. SaveDefault resets its parameters
                    ' before each call.
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cb].[mergeDefault]"


                    ' Project level should never be set to none and have
                    ' force project to be true
                    If ReadProperty(_ProjectLevelProperty) = TransactionLevelMethod.None Then
                        ' LoadProperty does not mark the field dirty, but SaveDefault's ForceSave
                        ' defaults to True, so the corrected False is still written.
                        If ReadProperty(_ForceProjectProperty) Then
                            LoadProperty(_ForceProjectProperty, False)
                        End If
                    End If


                    ' Perform the actual save
                    SaveDefault(cm, "PROJECT_LEVEL", _ProjectLevelProperty)
                    ' Each of these calls uses the default ForceSave of True, so all seven options
                    ' are written on every save, changed or not.
                    SaveDefault(cm, "FORCE_PROJECT", _ForceProjectProperty)
                    SaveDefault(cm, "ANALYSIS_LEVEL", _AnalysisCodeLevelProperty)
                    SaveDefault(cm, "FORCE_ANALYSIS", _ForceAnalysisCodeProperty)
                    SaveDefault(cm, "SHOW_AUTO_POSTING_SCREEN", _ShowAutoPostingScreenProperty)
                    SaveDefault(cm, "TAX_ON_PAYMENT_CONTROL", _TaxOnPaymentControlProperty)
                    SaveDefault(cm, "TAX_ON_RECEIPT_CONTROL", _TaxOnReceiptControlProperty)


                    ' The two auto-number properties are not written by SaveDefault, so any child
                    ' objects held in managed fields are saved here.
                    FieldManager.UpdateChildren()

                    ' The edit is logged against Id 1 after all options have been sent.
                    ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Edit)
                End Using

            End Using
        End Sub

        ''' <summary>
        ''' Saves an option value to the table
        ''' </summary>
        ''' <param name="cm">Command object to be used</param>
        ''' <param name="OptionKey">Option to be saved</param>
        ''' <param name="optionValue">Value of the option</param>
        ''' <remarks>
        ''' Only updates new entries and does not remove previous one
        ''' </remarks>
        Private Sub SaveDefault(ByVal cm As SqlClient.SqlCommand, _
                ByVal OptionKey As String, ByVal optionValue As IPropertyInfo, Optional ByVal ForceSave As Boolean = True)
            ' With ForceSave True the condition always holds; passing False would limit the write
            ' to fields the field manager reports as dirty.
            If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
                ' Clearing is needed because the command is shared; otherwise the second call
                ' would add a second @OptionKey and @OptionValue.
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@OptionKey", OptionKey)
                ' Booleans are sent as text such as "True", which Boolean.TryParse reads back in
                ' the fetch methods; other types are passed as they are.
                cm.Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), _
                    ReadProperty(optionValue).ToString, ReadProperty(optionValue)))
                cm.ExecuteNonQuery()
            End If
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete()
            ' The single settings record cannot be deleted through this object.
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

#End Region

#Region " Interfaces "

        ''' <summary>
        ''' Describes the object which is being locked
        ''' </summary>
        Private ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                ' Fixed text that names this object wherever ILockableObject.Description is read.
                Return "Cashbook Defaults"
            End Get
        End Property

        ''' <summary>
        ''' Returns 1, matching Id, so the lock always refers to the single settings record.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

#End Region

    End Class

End Namespace
