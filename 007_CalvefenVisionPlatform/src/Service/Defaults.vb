' Holds the service module's default settings as a single CSLA editable object whose Id is always
' 1. DataPortal_Fetch reads one row from a view, parses each text setting into a typed managed
' property, and loads the auto-number settings through separate TransactionAutoNumber lookups.
' DataPortal_Update writes back only the scalar settings that changed, one stored-procedure call
' each, then updates child objects and writes an application log entry, all in one transaction.
' GetSetting reads a single raw option by key without loading the object. ForceProject is tied to
' ProjectLevel: it cannot be written while ProjectLevel is None, and validation resets it to False
' in that case.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Service
    <Serializable()> _
    Public Class Defaults
        Inherits CalvefenGeneralBusinessBase(Of Defaults)
        Implements Core.ILockableObject

#Region " Business Methods "

#Region " Properties and Methods "

        ''' <summary>
        ''' Managed-property registrations. Each field is the key that GetProperty, SetProperty,
        ''' LoadProperty, ReadProperty and the dirty tracking in SaveDefault use for one setting,
        ''' and the lambda supplies the property name.
        ''' </summary>
        Private Shared ReadOnly _ProcessableInvoiceStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProcessableInvoiceStatus)
        Private Shared ReadOnly _AfterInvoiceStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AfterInvoiceStatus)
        Private Shared ReadOnly _ShowPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowPostingScreen)
        Private Shared ReadOnly _ServiceRequestTemplateNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceRequestTemplateNumber)
        Private Shared ReadOnly _ServiceActionTemplateNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceActionTemplateNumber)
        Private Shared ReadOnly _ServiceItemNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceItemNumber)
        Private Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceRequestNumber)
        Private Shared ReadOnly _ServiceQuoteNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceQuoteNumber)
        Private Shared ReadOnly _ServiceTaskNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceTaskNumber)
        Private Shared ReadOnly _MeterReadingNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.MeterReadingNumber)
        Private Shared ReadOnly _MeterServicingNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.MeterServicingNumber)
        Private Shared ReadOnly _MeterBillingNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.MeterBillingNumber)
        Private Shared ReadOnly _ServiceInvoiceRunWizardNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceInvoiceRunWizardNumber)
        Private Shared ReadOnly _ServiceJournalNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ServiceJournalNumber)
        ''' <summary>
        ''' Unlike the others, this registration gives an explicit name and a default of None, so a
        ''' new or unloaded instance reports no pictures rather than the enum's zero value.
        ''' </summary>
        Private Shared ReadOnly _IncludedPicturesProperty As PropertyInfo(Of Enumerations.IncludedPictureType) = RegisterProperty(Of Enumerations.IncludedPictureType)(Function(c) c.IncludedPictures, "IncludedPictures", Enumerations.IncludedPictureType.None)
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Private Shared ReadOnly _RequestRequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestRequestType)
        Private Shared ReadOnly _RequestAreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestArea)
        Private Shared ReadOnly _RequestStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestStatus)
        Private Shared ReadOnly _RequestPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestPriority)
        Private Shared ReadOnly _RequestDepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestDepartment)

        ''' <summary>
        ''' Fixed at 1 because there is only ever one set of service defaults. The same value is
        ''' reused for the lock id and the application log entry.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' The attributes on this and the other properties declare validation. The cross-property
        ''' checks are registered separately in AddBusinessRules.
        ''' </summary>
        <Validation.PositiveRange()> _
        Public Property ProcessableInvoiceStatus() As Integer
            Get
                Return GetProperty(_ProcessableInvoiceStatusProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProcessableInvoiceStatusProperty, value)
            End Set
        End Property
        <Validation.PositiveRange()> _
        Public Property AfterInvoiceStatus() As Integer
            Get
                Return GetProperty(_AfterInvoiceStatusProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AfterInvoiceStatusProperty, value)
            End Set
        End Property
        Public Property ShowPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowPostingScreenProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowPostingScreenProperty, value)
            End Set
        End Property
        Public Property ServiceRequestTemplateNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceRequestTemplateNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceRequestTemplateNumberProperty, value)
            End Set
        End Property
        Public Property ServiceActionTemplateNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceActionTemplateNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceActionTemplateNumberProperty, value)
            End Set
        End Property
        Public Property ServiceItemNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceItemNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceItemNumberProperty, value)
            End Set
        End Property
        Public Property ServiceRequestNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceRequestNumberProperty, value)
            End Set
        End Property
        Public Property ServiceQuoteNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceQuoteNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceQuoteNumberProperty, value)
            End Set
        End Property
        Public Property ServiceTaskNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceTaskNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceTaskNumberProperty, value)
            End Set
        End Property
        Public Property MeterReadingNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_MeterReadingNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_MeterReadingNumberProperty, value)
            End Set
        End Property
        Public Property MeterServicingNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_MeterServicingNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_MeterServicingNumberProperty, value)
            End Set
        End Property
        Public Property MeterBillingNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_MeterBillingNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_MeterBillingNumberProperty, value)
            End Set
        End Property
        Public Property ServiceInvoiceRunWizardNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceInvoiceRunWizardNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceInvoiceRunWizardNumberProperty, value)
            End Set
        End Property
        Public Property ServiceJournalNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ServiceJournalNumberProperty)
            End Get
            Set(value As Common.TransactionAutoNumber)
                SetProperty(_ServiceJournalNumberProperty, value)
            End Set
        End Property
        Public Property IncludedPictures() As Enumerations.IncludedPictureType
            Get
                Return GetProperty(_IncludedPicturesProperty)
            End Get
            Set(value As Enumerations.IncludedPictureType)
                SetProperty(_IncludedPicturesProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The Required check, ValidateProjectLevel and the licensing rule all attach to this
        ''' property, so changing it also triggers the reset of ForceProject.
        ''' </summary>
        <Validation.Required()> _
        Public Property ProjectLevel() As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
            Set(value As Enumerations.TransactionLevelMethod)
                SetProperty(_ProjectLevelProperty, value)
            End Set
        End Property
        Public Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ForceProjectProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' This and the four Request properties below hold integer ids for request defaults. Each
        ''' is checked by its own CommonRules validator registered in AddBusinessRules.
        ''' </summary>
        Public Property RequestRequestType() As Integer
            Get
                Return GetProperty(_RequestRequestTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RequestRequestTypeProperty, value)
            End Set
        End Property
        Public Property [RequestArea]() As Integer
            Get
                Return GetProperty(_RequestAreaProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RequestAreaProperty, value)
            End Set
        End Property
        Public Property [RequestStatus]() As Integer
            Get
                Return GetProperty(_RequestStatusProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RequestStatusProperty, value)
            End Set
        End Property
        Public Property [RequestPriority]() As Integer
            Get
                Return GetProperty(_RequestPriorityProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RequestPriorityProperty, value)
            End Set
        End Property
        Public Property [RequestDepartment]() As Integer
            Get
                Return GetProperty(_RequestDepartmentProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RequestDepartmentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads one option straight from the defaults table without the authorization check in
        ''' GetObject. Only the key is a SQL parameter. The column and table names are fixed
        ''' literals composed with String.Format, so the text never contains caller input. The raw
        ''' OptionValue is converted to T by ScalarCommand.
        ''' </summary>
        Public Shared Function GetSetting(Of T)(key As String) As T
            Return Core.Data.ScalarCommand.Execute(Of T)(String.Format("SELECT {0} FROM {1} WHERE {2} = @OptionKey", "OptionValue", "[sv].[Defaults]", "OptionKey"), _
                          New Dictionary(Of String, Object) From {{"@OptionKey", key}})
        End Function

        ''' <summary>
        ''' Convenience overload for callers that want the stored text unconverted.
        ''' </summary>
        Public Shared Function GetSetting(key As String) As String

            Return GetSetting(Of String)(key)
        End Function
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Blocks writes to ForceProject while ProjectLevel is None, so callers must set
        ''' ProjectLevel first. For example, setting ProjectLevel to None and then ForceProject to
        ''' True is refused. Setting ProjectLevel to a non-None value first lets the ForceProject
        ''' write through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = Enumerations.TransactionLevelMethod.None Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The base rules are added first, then the project, status, request type, area, priority
        ''' and department checks. Each rule reruns when its own property changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidServiceStatus, _RequestStatusProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidServiceRequestType, _RequestRequestTypeProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidServiceArea, _RequestAreaProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidServicePriority, _RequestPriorityProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidServiceDepartment, _RequestDepartmentProperty)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never marks the object invalid. It exists only for its side
        ''' effect: whenever ProjectLevel is None it clears ForceProject, keeping a stale True from
        ''' being saved.
        ''' </summary>
        Private Shared Function ValidateProjectLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.ProjectLevel = Enumerations.TransactionLevelMethod.None Then

                ' Needed because CanWriteProperty refuses ForceProject exactly when ProjectLevel
                ' is None, which is the only case this branch runs. Without the bypass, the reset
                ' would be rejected by the same rule it enforces.
                Using target.BypassPropertyChecks

                    target.ForceProject = False
                End Using
            End If

            Return True
        End Function

#End Region

#End Region

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' Returns a <see cref="Defaults" /> object, filled with data.
        ''' </summary>
        Public Shared Function GetObject() As Defaults
            ' The fetch is refused only when the user can neither edit nor access the object.
            ' Either permission alone is enough, although the message always names Edit.
            If Not CanEdit() AndAlso Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
            End If

            ' The fetch takes no criteria because there is just the one defaults record.
            Return DataPortal.Fetch(Of Defaults)()
        End Function

        ''' <summary> 
        ''' Creates a new object.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' The object can only be fetched and updated. Its row is expected to exist already,
            ' and a missing row surfaces as DoesNotExistException in DataPortal_Fetch.
            Throw New NotImplementedException("Cannot create this object")
        End Sub

        ''' <summary>
        ''' Loads an object from the database.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand

                    cm.CommandType = CommandType.Text
                    ' The view returns all settings as columns of one row. Only the first row is
                    ' read, and every value comes back as text to be parsed below.
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[sv].[DefaultsExpanded]")

                    Using dr = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)

                        ' An empty view means the defaults were never set up. That case is
                        ' reported as an error rather than returned as an object full of zero
                        ' values.
                        If Not dr.Read() Then

                            Throw New Core.Exception.DoesNotExistException(Me.GetType())
                        Else
                            ' Mange The special Cases 
                            Dim tempInt As Integer
                            ' The same two temporaries are reused for every column. This is
                            ' harmless because TryParse overwrites its output even on failure, so
                            ' unparsable text becomes 0 or False rather than the previous column's
                            ' value. For example, "abc" loads as 0, and "1" for a Boolean loads as
                            ' False, since Boolean.TryParse accepts only True or False in any
                            ' case.
                            Dim tempBool As Boolean

                            Boolean.TryParse(dr.GetString("ShowPostingScreen"), tempBool)
                            ' LoadProperty sets the value without running rules, authorization or
                            ' dirty marking, so a freshly fetched object has nothing for
                            ' SaveDefault to write.
                            LoadProperty(_ShowPostingScreenProperty, tempBool)

                            Integer.TryParse(dr.GetString("IncludedPictures"), tempInt)
                            ' LoadPropertyConvert turns the parsed integer into the enum type. An
                            ' unparsable value therefore maps to the enum member for 0.
                            LoadPropertyConvert(_IncludedPicturesProperty, tempInt)

                            Integer.TryParse(dr.GetString("ProcessableInvoiceStatus"), tempInt)
                            LoadProperty(_ProcessableInvoiceStatusProperty, tempInt)

                            Integer.TryParse(dr.GetString("AfterInvoiceStatus"), tempInt)
                            LoadProperty(_AfterInvoiceStatusProperty, tempInt)

                            Integer.TryParse(dr.GetString("ProjectLevel"), tempInt)
                            ' ProjectLevel is loaded before ForceProject. Because LoadProperty
                            ' skips rules, a stored ForceProject of True is kept here even when
                            ' ProjectLevel is None, until validation next runs.
                            LoadPropertyConvert(_ProjectLevelProperty, tempInt)

                            Boolean.TryParse(dr.GetString("ForceProject"), tempBool)
                            LoadProperty(_ForceProjectProperty, tempBool)

                            Integer.TryParse(dr.GetString("RequestArea"), tempInt)
                            LoadProperty(_RequestAreaProperty, tempInt)

                            Integer.TryParse(dr.GetString("RequestStatus"), tempInt)
                            LoadProperty(_RequestStatusProperty, tempInt)

                            Integer.TryParse(dr.GetString("RequestPriority"), tempInt)
                            LoadProperty(_RequestPriorityProperty, tempInt)

                            Integer.TryParse(dr.GetString("RequestDepartment"), tempInt)
                            LoadProperty(_RequestDepartmentProperty, tempInt)

                            Integer.TryParse(dr.GetString("RequestRequestType"), tempInt)
                            LoadProperty(_RequestRequestTypeProperty, tempInt)

                            ' The auto-number settings do not come from the view row. Each is
                            ' built by its own lookup from a type name, a table and a number
                            ' column.
                            LoadProperty(_ServiceRequestTemplateNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(RequestTemplate).Name, "[sv].[ServiceRequestTemplate]", "Code"))
                            LoadProperty(_ServiceActionTemplateNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(ServiceActionTemplate).Name, "[sv].[ServiceActionTemplate]", "ServiceActionTemplateNumber"))
                            LoadProperty(_ServiceItemNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(ServiceItem).Name, "[sv].[ServiceItem]", "Code"))
                            LoadProperty(_ServiceRequestNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(ServiceRequest).Name, "[sv].[ServiceRequest]", "ServiceRequestNumber"))
                            LoadProperty(_ServiceQuoteNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.ServiceQuote).Name, "[sv].[ServiceQuote]", "ServiceQuoteNumber"))
                            ' The task number is keyed on the ServiceAction type and the
                            ' ServiceAction table's ServiceActionNumber column.
                            LoadProperty(_ServiceTaskNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.ServiceAction).Name, "[sv].[ServiceAction]", "ServiceActionNumber"))
                            LoadProperty(_MeterReadingNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.MeterReading).Name, "[sv].[MeterReading]", "MeterReadingNumber"))
                            LoadProperty(_MeterBillingNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.MeterBilling).Name, "[sv].[MeterBilling]", "MeterBillingNumber"))
                            LoadProperty(_MeterServicingNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.MeterServicing).Name, "[sv].[MeterServicing]", "MeterServicingNumber"))
                            ' The invoice run wizard number is tied to the SalesInvoice table in
                            ' the dr schema and its SalesInvoiceNumber column, not a service
                            ' table.
                            LoadProperty(_ServiceInvoiceRunWizardNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.ServiceInvoiceRunWizard).Name, "[dr].[SalesInvoice]", "SalesInvoiceNumber"))
                            LoadProperty(_ServiceJournalNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.ServiceJournal).Name, "[sv].[ServiceJournal]", "ServiceJournalNumber"))

                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary> 
        ''' Updates an object in the database.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            ' The transaction scope covers every merge call, the child update and the log entry.
            ' If any of them throws, none of the changed settings are kept.
            Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand

                    cm.CommandType = CommandType.StoredProcedure
                    ' One stored procedure handles every key. Each SaveDefault call below runs it
                    ' once with a key and value pair.
                    cm.CommandText = "[sv].[mergeDefault]"

                    ' Only the scalar settings are listed here by their stored keys. The
                    ' auto-number properties are not written by this list.
                    SaveDefault(cm, "SHOW_POSTING_SCREEN", _ShowPostingScreenProperty)
                    SaveDefault(cm, "INCLUDED_PICTURES", _IncludedPicturesProperty)
                    SaveDefault(cm, "PROCESSABLE_INVOICE_STATUS", _ProcessableInvoiceStatusProperty)
                    SaveDefault(cm, "AFTER_INVOICE_STATUS", _AfterInvoiceStatusProperty)
                    SaveDefault(cm, "PROJECT_LEVEL", _ProjectLevelProperty)
                    SaveDefault(cm, "FORCE_PROJECT", _ForceProjectProperty)
                    SaveDefault(cm, "REQUEST_REQUEST_TYPE", _RequestRequestTypeProperty)
                    SaveDefault(cm, "REQUEST_AREA", _RequestAreaProperty)
                    SaveDefault(cm, "REQUEST_PRIORITY", _RequestPriorityProperty)
                    SaveDefault(cm, "REQUEST_STATUS", _RequestStatusProperty)
                    SaveDefault(cm, "REQUEST_DEPARTMENT", _RequestDepartmentProperty)

                    ' Lets CSLA's field manager update any child objects held in managed fields,
                    ' within the same transaction as the merges above.
                    FieldManager.UpdateChildren()

                    ' The entry is logged with the fixed Id 1, even when no setting was dirty and
                    ' no merge ran.
                    Admin.ApplicationLog.WriteEntry(Id, Me.GetType, Enumerations.ApplicationLogAction.Edit)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends one setting to the merge procedure only if its managed field is dirty, or if
        ''' ForceSave is True. No caller shown here passes ForceSave. The shared command is reused,
        ''' so its parameters are rebuilt on every call.
        ''' </summary>
        Private Sub SaveDefault(cm As System.Data.SqlClient.SqlCommand, optionKey As String, optionValue As Csla.Core.IPropertyInfo, Optional ForceSave As Boolean = False)

            If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then

                ' Cleared because the same command carries the previous key's parameters. Adding
                ' without clearing would leave duplicate parameter names.
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@OptionKey", optionKey)

                ' Booleans are sent as text, for example True becomes "True", which is the form
                ' Boolean.TryParse reads back in DataPortal_Fetch. Other values go in as their
                ' boxed property value, and the parameter type is inferred from it.
                cm.Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), ReadProperty(optionValue).ToString, ReadProperty(optionValue)))

                cm.ExecuteNonQuery()
            End If
        End Sub

        ''' <summary>
        ''' Self deletes the <see cref="Defaults" /> object from database.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete()
            ' Deletion is not supported. The defaults record is permanent.
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

#End Region

#Region " Locking Implementation "
        ''' <summary>
        ''' Implemented privately, so Description and ObjectId are reachable only through
        ''' ILockableObject. They give the lock a fixed label and a fixed id of 1, matching the
        ''' single record.
        ''' </summary>
        Private ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return "Service Defaults"
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property
#End Region

    End Class
End Namespace
