' Represents one customer-to-contract link as an editable child object, plus a read-only view of
' the same rows and a list of those views for one customer. The editable object validates its
' dates against the contract details held in DetailInfoCache and against the system date from
' UserDefaultManager. It is filled from a reader row, saved through a single merge stored
' procedure that hands back the stored id, and deleted by id. The read-only view resolves its
' contract from the cache on first use, and its list is filled from one query filtered by
' customer.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common

Namespace Debtors
    ''' <summary>
    ''' Editable child whose Contract value selects the cached ContractDetailInfo that the
    ''' validation rules compare StartDate and EndDate against.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustomerContract
        Inherits CalvefenGeneralBusinessBase(Of CustomerContract)
        Implements ICloneAsNew

#Region " Properties & Methods "

#Region " Properties "
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As CustomerContract) c.Contract)
        <Required()> _
        Public Property Contract() As Integer
            Get
                Return GetProperty(_ContractProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ContractProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c As CustomerContract) c.StartDate)
        <Required()> _
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c As CustomerContract) c.EndDate)
        <Required()> _
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ContractDetailsProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c As CustomerContract) c.ContractDetails)
        '''<summary>
        ''' Get the ContractId underyling contract detail info object
        '''</summary>
        Private ReadOnly Property ContractDetails() As ContractDetailInfo
            Get
                ' Reloads when nothing is loaded yet or when the held details belong to another
                ' contract. For example, if Contract changes from 5 to 7, the stored Id 5 no
                ' longer matches 7, so the details for 7 are fetched from the cache.
                If Not FieldManager.FieldExists(_ContractDetailsProperty) OrElse ReadProperty(_ContractDetailsProperty).Id <> Contract Then
                    LoadProperty(_ContractDetailsProperty, DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(Contract))
                End If
                Return GetProperty(_ContractDetailsProperty)
            End Get
        End Property

#End Region

#Region " ICloneAsNew "

        ''' <summary>
        ''' Turns this instance into an unsaved copy, so the next save goes through Child_Insert and
        ''' the merge procedure. It gets a fresh provisional Id and resets the dates to today and
        ''' one year on, using the machine date rather than the system date that Child_Create uses.
        ''' Contract is kept.
        ''' </summary>
        Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_StartDateProperty, Date.Today)
            LoadProperty(_EndDateProperty, Date.Today.AddYears(1))
        End Sub

#End Region


        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The number is the rule priority, so the priority 0 checks on Contract and on the
            ' date order run before the priority 1 system-date checks.
            ValidationRules.AddRule(Of CustomerContract)(AddressOf ValidContract, _ContractProperty, 0)
            ValidationRules.AddRule(Of CustomerContract)(AddressOf ValidateStartEndDates, _EndDateProperty, 0)
            ValidationRules.AddRule(Of CustomerContract)(AddressOf CheckStartEndDates, _StartDateProperty, 1)
            ValidationRules.AddRule(Of CustomerContract)(AddressOf CheckStartEndDates, _EndDateProperty, 1)

            ' The True makes the link two-way, so changing either date re-runs the other date's
            ' rules.
            ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)
            ' ValidContract compares both dates with the contract's bounds, so a change to either
            ' date must re-run the Contract rules.
            ValidationRules.AddDependentProperty(_EndDateProperty, _ContractProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _ContractProperty)
        End Sub

        ''' <summary>
        ''' Equal dates pass, while a start of 1 Mar with an end of 28 Feb fails. No severity is
        ''' set, so this keeps the default severity.
        ''' </summary>
        Private Shared Function ValidateStartEndDates(target As CustomerContract, e As RuleArgs) As Boolean
            If target.EndDate < target.StartDate Then
                e.Description = "End date must be greater than or equal to the start date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' One method is registered on both date properties, and e.PropertyName decides which
        ''' single comparison runs. Both outcomes are Information severity, so they inform the user
        ''' without blocking a save. For example, with a system date of 10 May, a start of 12 May
        ''' flags StartDate.
        ''' </summary>
        Private Shared Function CheckStartEndDates(target As CustomerContract, e As RuleArgs) As Boolean
            ''check the input dates and inform user if going beyond the current system date
            ''this is so that bulk entries has a few day tolerence or to be able to make entries for prior date ranges
            If e.PropertyName.Equals(_StartDateProperty.Name) AndAlso target.StartDate > UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "Start Date is greater than the current system Date"
                e.Severity = RuleSeverity.Information
                Return False
            ElseIf e.PropertyName.Equals(_EndDateProperty.Name) AndAlso target.EndDate < UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "End Date is less than the current system Date"
                e.Severity = RuleSeverity.Information
                Return False
            End If


            Return True
        End Function

        ''' <summary>
        ''' The checks run in a fixed order and stop at the first failure, so only one message shows
        ''' at a time. An invalid contract keeps the default severity, and inactive or
        ''' out-of-lifetime contracts are Warnings. The date-bound checks apply only when the
        ''' contract has that bound and are Information severity.
        ''' </summary>
        Private Shared Function ValidContract(target As CustomerContract, e As RuleArgs) As Boolean
            If Not target.ContractDetails.IsValid Then
                e.Description = "Contract is invalid."
                Return False
            End If

            If Not target.ContractDetails.Active Then
                e.Severity = RuleSeverity.Warning
                e.Description = "Contract is inactive."
                Return False
            End If

            ''Then check start/end date
            If target.ContractDetails.EndDate.HasValue Then
                ' This fires when this record's end runs past the contract's end. For example, a
                ' contract ending 30 Jun and a record ending 31 Jul gives an Information message.
                If target.EndDate > target.ContractDetails.EndDate.Value Then
                    e.Severity = RuleSeverity.Information
                    e.Description = "Contract end date is less than the end date."
                    Return False
                End If
            End If

            If target.ContractDetails.StartDate.HasValue Then
                If target.StartDate < target.ContractDetails.StartDate.Value Then
                    e.Severity = RuleSeverity.Information
                    e.Description = "Contract start date is greater than the start date."
                    Return False
                End If
            End If

            ''Check if the contract information has passed end of life contract validity
            If target.ContractDetails.EndDate.HasValue Then
                ' This compares the contract itself with the system date, independent of this
                ' record's own dates.
                If target.ContractDetails.EndDate.Value < UserDefaultManager.GetManager.CM.SystemDate Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "Contract has passed it's expiry date."
                    Return False
                End If
            End If

            If target.ContractDetails.StartDate.HasValue Then
                If target.ContractDetails.StartDate.Value > UserDefaultManager.GetManager.CM.SystemDate Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "Contract has not reached it's commencement date."
                    Return False
                End If
            End If

            Return True
        End Function

#End Region

#Region " Constructor & Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only through the data portal factories
        ''' below. The flag turns off the base class's IEditableObject handling for this object.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Used by CustomerContractList.Child_Fetch for each reader row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CustomerContract
            Return DataPortal.FetchChild(Of CustomerContract)(dr)
        End Function

        ''' <summary>
        ''' Used by CustomerContractList.AddNewCore, so new rows receive the defaults set in
        ''' Child_Create.
        ''' </summary>
        Friend Shared Function GetObject() As CustomerContract
            Return DataPortal.CreateChild(Of CustomerContract)()
        End Function

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' The Id from GetNextId is provisional until DoInsertUpdate replaces it with the value the
        ''' merge procedure returns. The dates default from the system date, so a system date of 1
        ''' Jan gives an end of 1 Jan the following year.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' LoadProperty skips rules and change tracking, so the CheckRules call below
                ' evaluates every rule once after all columns are in.
                LoadProperty(_IdProperty, .GetInteger("CustomerContractId"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
                LoadProperty(_ContractProperty, .GetInteger("ContractId"))
            End With

            ''since this code is going to be refreshed when
            ''user is processing the contract screen,we need to 
            ''ensure that any value thats not from the grant time is to be refreshed
            CheckRules()
        End Sub

        ''' <summary>
        ''' Insert and update share the merge procedure, and parentId is the customer id passed down
        ''' by CustomerContractList.Child_Update.
        ''' </summary>
        Private Sub Child_Insert(parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_Update(parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        ''' <summary>
        ''' The row is identified only by this object's Id.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteCustomerContract]"
                    cmd.Parameters.AddWithValue("@CustomerContractId", ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()
                End Using

            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeCustomerContract]"

                    ' The current Id goes in and the stored id comes back through the same
                    ' parameter.
                    Dim paramId As New SqlClient.SqlParameter("@CustomerContractId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}

                    ' Allows the properties below to be read while the save runs without the
                    ' per-property checks.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(paramId)
                            .Parameters.AddWithValue("@CustomerId", ParentId)
                            .Parameters.AddWithValue("@StartDate", StartDate)
                            .Parameters.AddWithValue("@EndDate", EndDate)
                            .Parameters.AddWithValue("@ContractId", Contract)

                            .ExecuteNonQuery()

                            ' Replaces the provisional Id with the value the procedure wrote back,
                            ' so later deletes and updates target the stored row.
                            LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))

                        End With
                    End Using

                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only view of a CustomerContract row, built from the same columns as the editable class.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustomerContractDetailInfo
        Inherits CalvefenReadOnlyBase(Of CustomerContractDetailInfo)

#Region " Properties & Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        '''<summary>
        ''' Get the ServiceItemId value
        '''</summary>
        Private ReadOnly Property ServiceItemId() As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Holds the raw ContractId from the reader until Contract first resolves it. It is a plain
        ''' field rather than a registered property.
        ''' </summary>
        Private _ContractId As Integer
        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c As CustomerContractDetailInfo) c.Contract)
        '''<summary>
        ''' Get the ContractId underyling contract detail info object
        '''</summary>
        Public ReadOnly Property Contract() As ContractDetailInfo
            Get
                ' The details are loaded from the cache only once. Unlike
                ' CustomerContract.ContractDetails there is no Id comparison, because _ContractId
                ' cannot change after the fetch.
                If Not FieldManager.FieldExists(_ContractProperty) Then
                    LoadProperty(_ContractProperty, DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(_ContractId))
                End If
                Return GetProperty(_ContractProperty)
            End Get
        End Property


        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c As CustomerContractDetailInfo) c.StartDate)
        Public ReadOnly Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property


        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c As CustomerContractDetailInfo) c.EndDate)
        Public ReadOnly Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Constructor & Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CustomerContractDetailInfo
            Return DataPortal.FetchChild(Of CustomerContractDetailInfo)(dr)
        End Function

#End Region

#Region " Data Access Methods "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CustomerContractId"))
                LoadProperty(_ServiceItemIdProperty, .GetInteger("CustomerId"))
                _ContractId = .GetInteger("ContractId")
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class CustomerContractDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerContractDetailInfoList, CustomerContractDetailInfo)

#Region " Factory Methods "

        Public Sub New()

        End Sub

        Friend Shared Function GetList(CustomerId As Integer) As CustomerContractDetailInfoList
            Return DataPortal.FetchChild(Of CustomerContractDetailInfoList)(CustomerId)
        End Function

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' The list is made writable so Add works, and change events are suppressed so filling it
        ''' does not raise one notification per row. Both settings are restored after the reader is
        ''' drained. No ORDER BY is used, so rows come in whatever order the server returns them.
        ''' </summary>
        Private Sub Child_Fetch(CustomerId As Integer)
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf &
                                                    "                              FROM {0} " & vbCrLf &
                                                    "                              WHERE {1} = @Id",
                                  "[dr].[CustomerContract]",
                                  "CustomerId")

                    ' Table and column names are fixed text, and only the customer id comes from
                    ' the caller, as a parameter.
                    cmd.Parameters.AddWithValue("@Id", CustomerId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(CustomerContractDetailInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
