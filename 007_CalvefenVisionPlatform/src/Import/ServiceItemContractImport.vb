' Represents one link between a service item and a contract during an import. The record is loaded
' by code from the ServiceItemContractExport view, or created with default dates when no row
' matches. The list's fetch calls GetServiceItemContract for each file row and then applies the
' file values to the result. The registered rules check that the dates are in order and flag dates
' that lie beyond the system date or outside the contract's own range. They also test the contract
' read from the detail cache and report a new record whose code is not '0'. Once the record
' exists, CanWriteProperty refuses changes to its service item and contract.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.Interfaces
Imports Calvefen.Vision.Platform.Validation

Namespace Import
<Serializable()>
<TypeDescriptionProvider(GetType(Platform.Core.CalvefenTypeDescriptionProvider(Of ServiceItemContractImport)))>
Public Class ServiceItemContractImport
    Inherits ImportBusinessBase(Of ServiceItemContractImport)

#Region "Fields"
    ''' <summary>
    ''' Registered managed properties. The fetch and create paths fill them with LoadProperty, which
    ''' bypasses the setters and the rule checks a setter would trigger.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItem)
    Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Contract)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of System.DateTime) = RegisterProperty(Of System.DateTime)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of System.DateTime) = RegisterProperty(Of System.DateTime)(Function(c) c.EndDate)
#End Region


#Region "Constructors"

    Public Sub New()

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read-only: 0 for a created record, or the ServiceItemContractId column for a fetched one.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer

        <Browsable(False)>
        Get
            Return GetProperty(_IdProperty)
        End Get

    End Property

    <IgnoreForUpdate>
    <RequiredForNew>
    <RequiredForUpdate>
    <Validation.StringLength(25)>
    <ImportProperty("@Code")>
    Public ReadOnly Property Code As String
        Get
            ' Code is the record id as text, or the fetched code when that code is not a number.
            If FetchCode IsNot Nothing Then Return FetchCode
            Return String.Format("{0}", GetProperty(_IdProperty))
        End Get
    End Property

    ''' <summary>
    ''' Required for a new record. Once the record is not new, CanWriteProperty refuses writes to
    ''' it.
    ''' </summary>
    <RequiredForNew>
    <IgnoreForUpdate>
    <ImportProperty("@ServiceItemId", "Calvefen.Vision.WinUI.Controls.RepositoryItemServiceItemLookUpEdit")>
    Public Property ServiceItem As Integer
        Get
            Return GetProperty(_ServiceItemProperty)
        End Get
        Set(value As Integer)
            SetProperty(_ServiceItemProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Contract has no IgnoreForUpdate attribute, but CanWriteProperty still blocks it on an
    ''' existing record. Setting it runs ValidContract.
    ''' </summary>
    <RequiredForNew>
    <ImportProperty("ContractId", "Calvefen.Vision.WinUI.Controls.RepositoryItemContractLookupEdit")>
    Public Property Contract As Integer
        Get
            Return GetProperty(_ContractProperty)
        End Get
        Set(value As Integer)
            SetProperty(_ContractProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the system date when a record is created.
    ''' </summary>
    <ImportProperty("@StartDate")>
    <RequiredForNew>
    Public Property StartDate As DateTime
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to one year after the system date when a record is created. ValidateStartEndDates
    ''' is attached to this property.
    ''' </summary>
    <ImportProperty("@EndDate")>
    <RequiredForNew>
    Public Property EndDate As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the contract's details from the shared cache, keyed by the current Contract id, on
    ''' every access. Each rule therefore sees the contract that is selected at that moment.
    ''' </summary>
    Public ReadOnly Property ContractDetails As ContractDetailInfo
        <Browsable(False)>
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(Contract)
        End Get
    End Property
#End Region

#Region "Override Methods"
    ''' <summary>
    ''' Existing records may not have their service item or contract reassigned.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Only existing records are restricted; a new record may set either key before it is
        ' inserted.
        If Not IsNew Then
            If propertyName.Equals(_ServiceItemProperty.Name) OrElse propertyName.Equals(_ContractProperty.Name) Then
                Return False
            End If
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Unnumbered rules run at the default priority, the date-range checks at priority 1 and the
    ''' not-found check at priority 5. CSLA runs lower priorities first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of ServiceItemContractImport)(AddressOf ValidContract, _ContractProperty)
        ValidationRules.AddRule(Of ServiceItemContractImport)(AddressOf ValidateStartEndDates, _EndDateProperty)
        ValidationRules.AddRule(Of ServiceItemContractImport)(AddressOf CheckStartEndDates, _StartDateProperty, 1)
        ValidationRules.AddRule(Of ServiceItemContractImport)(AddressOf CheckStartEndDates, _EndDateProperty, 1)
        ' Links the two dates in both directions, so changing either date re-runs the rules of the
        ' other. For example, editing StartDate re-evaluates the date-order rule held on EndDate.
        ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)
        ' Attached by the name "Code" because Code has no registered PropertyInfo.
        ValidationRules.AddRule(Of ServiceItemContractImport)(AddressOf RecordIsNotFound, "Code", 5)

    End Sub


    ''' <summary>
    ''' This is the validation rule that is used to display an error message if the record being imported
    ''' does not exist.  If the id is 0 then the system understands that a new record is being inserted.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function RecordIsNotFound(ByVal target As ServiceItemContractImport, ByVal e As RuleArgs) As Boolean

        ' Fails only for new records; a fetched record passes whatever its code is. For example, a
        ' file code with no matching row yields a new record, and this rule reports it as an error
        ' unless its Code reads "0".
        If Not target.Code.Equals("0") AndAlso target.IsNew Then
            e.Description = String.Format("Contract {0} does not exist. New Contracts must have a code of '0'", target.Code)
            e.Severity = RuleSeverity.Error
            Return False
        End If

        Return True
    End Function

    Private Shared Function ValidateStartEndDates(target As ServiceItemContractImport, e As RuleArgs) As Boolean
        ' Equal dates pass. An end date one day before the start date fails with the default Error
        ' severity.
        If target.EndDate < target.StartDate Then
            e.Description = "End date must be greater than or equal to the start date"
            Return False
        End If

        Return True
    End Function

    Private Shared Function CheckStartEndDates(target As ServiceItemContractImport, e As RuleArgs) As Boolean

        ' One method serves both date properties and branches on the property being checked.
        If e.PropertyName.Equals(_StartDateProperty.Name) Then

            ' A future start date or a past end date is only reported as Information. Returning
            ' here skips the contract re-check below.
            If target.StartDate > UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "Start Date is greater than the current system Date"
                e.Severity = RuleSeverity.Information
                Return False
            End If

        ElseIf e.PropertyName.Equals(_EndDateProperty.Name) Then

            If target.EndDate < UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "End Date is less than the current system Date"
                e.Severity = RuleSeverity.Information
                Return False
            End If

        End If

        ' When the dates fall outside the contract's own start or end, the Contract rules run
        ' again, so ValidContract's date messages follow the dates as they change. This rule
        ' itself still returns True.
        If target.ContractDetails.EndDate.HasValue AndAlso target.EndDate > target.ContractDetails.EndDate.Value Then
            target.CheckRules(_ContractProperty)
        ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.StartDate < target.ContractDetails.StartDate.Value Then
            target.CheckRules(_ContractProperty)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Valid contract: valid, active, covering the dates and current at the system date.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ValidContract(target As ServiceItemContractImport, e As RuleArgs) As Boolean
        ' Checks run in order and only the first failure is reported: validity, active flag,
        ' record end after contract end, record start before contract start, then the contract's
        ' end or start against the system date.
        If Not target.ContractDetails.IsValid Then
            e.Description = "Contract is invalid."
            Return False

        ElseIf Not target.ContractDetails.Active Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Contract is inactive."
            Return False

        ElseIf target.ContractDetails.EndDate.HasValue AndAlso target.EndDate > target.ContractDetails.EndDate.Value Then
            ' The date mismatches with the contract are Information level, while an invalid
            ' contract keeps the default Error severity. Only that Error makes the record invalid.
            e.Severity = RuleSeverity.Information
            e.Description = "Contract end date is less than the end date."
            Return False

        ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.StartDate < target.ContractDetails.StartDate.Value Then
            e.Severity = RuleSeverity.Information
            e.Description = "Contract start date is greater than the start date."
            Return False

        ElseIf target.ContractDetails.EndDate.HasValue AndAlso target.ContractDetails.EndDate.Value < UserDefaultManager.GetManager.CM.SystemDate Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Contract has passed it's expiry date."
            Return False

        ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.ContractDetails.StartDate.Value > UserDefaultManager.GetManager.CM.SystemDate Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Contract has not reached it's commencement date."
            Return False
        Else
            Return True
        End If
    End Function

    'Same conditions as the first checks of ValidContract
    Private Shared Function ValidServiceItem(target As ServiceItemContractImport, e As RuleArgs) As Boolean
        If Not target.ContractDetails.IsValid Then
            e.Description = "Contract is invalid."
            Return False

        ElseIf Not target.ContractDetails.Active Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Contract is inactive."
            Return False

        Else
            Return True
        End If
    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Goes through the data portal, which routes the SingleCriteria to the String overload of
    ''' DataPortal_Fetch below.
    ''' </summary>
    Public Shared Function GetServiceItemContract(Code As String) As ServiceItemContractImport
        Return DataPortal.Fetch(Of ServiceItemContractImport)(New SingleCriteria(Of ServiceItemContractImport, String)(Code))
    End Function

#End Region

#Region "Data Access"
    ''' <summary>
    ''' Loads a service item contract record
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceItemContractImport, String))
        ' Uses the Platform connection from the company connection manager. The requested code is
        ' passed as the @Code parameter rather than being formatted into the SQL text.
        Using cm = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using Command As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                Command.CommandType = CommandType.Text
                Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", _
                                                    "[sv].[ServiceItemContractExport]", "Code")
                Command.Parameters.AddWithValue("@Code", criteria.Value)
                Using reader As New ExtendedSafeDataReader(Command.ExecuteReader)
                    ' Only the first matching row is read.
                    Dim canRead As Boolean = reader.Read
                    ' A missing row with code "0" is a request for a new record. Defaults are
                    ' created and the rules are run at once, so their messages show before any
                    ' values are mapped.
                    If Not canRead AndAlso criteria.Value = "0" Then
                        DataPortal_Create()
                        CheckRules()
                        Exit Sub

                    ElseIf Not canRead Then

                        ' A missing row with any other code still yields a new record, and
                        ' KeepRequestedCode is given the requested code. The record stays IsNew,
                        ' so RecordIsNotFound applies to it.
                        DataPortal_Create()
                        KeepRequestedCode(_IdProperty, criteria.Value)

                        MarkNew()
                        CheckRules()
                        Exit Sub
                    Else
                        With reader
                            ' Values from the found row are loaded without a CheckRules call on
                            ' this path, unlike the two create paths above.
                            LoadProperty(_IdProperty, .GetInteger("ServiceItemContractId"))
                            LoadProperty(_ServiceItemProperty, .GetInteger("ServiceItemId"))
                            LoadProperty(_ContractProperty, .GetInteger("ContractId"))
                            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))

                        End With
                    End If
                End Using
            End Using

        End Using
    End Sub

    Private Overloads Sub DataPortal_Create()
        ' Id 0 makes Code read "0". The default range runs from the system date to one year later,
        ' so ValidateStartEndDates passes and neither check in CheckStartEndDates fires for these
        ' defaults.
        LoadProperty(Of Integer)(_IdProperty, 0)
        LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))
        ' Base creation runs after the defaults are loaded, and then the record is marked new.
        MyBase.DataPortal_Create()
        MarkNew()
    End Sub

#End Region

End Class
End Namespace
