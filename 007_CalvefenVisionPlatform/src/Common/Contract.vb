' Represents one contract row in [cm].[Contract], with its code, description, priority, type,
' dates and flags, plus two child charge-rate lists and a lazily loaded document list.
' DataPortal_Create fills in defaults. DataPortal_Fetch reads the row, then loads the child lists
' by the fetched Id and re-checks the priority rule. Insert and Update both run DoInsertUpdate
' inside a transaction scope: it calls the merge procedure, reads back the Id and audit values,
' then saves the children. Validation rules tie the three dates together and look up priority and
' contract type through the shared detail cache.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace Common
    <Serializable>
    Public NotInheritable Class Contract
        Inherits CalvefenBusinessBase(Of Contract)
        Implements ILockableObject
        Implements ICloneAsNew
        Implements IDocumentStoreList

        ''' <summary>
        ''' Id has no public setter. It changes only through LoadProperty in create, fetch and save,
        ''' or through SetProperty in CloneAsNew.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c As Contract) c.Id, "Id")
        Public Overrides ReadOnly Property Id As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Besides these attributes, Code is checked for uniqueness against the Code column of
        ''' [cm].[Contract] by the rule added in AddBusinessRules. Shadows hides a same-named member
        ''' of the base class.
        ''' </summary>
        <StringLength(25)>
        <Required>
        Public Shadows Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contract) c.Code, "Code")
        <StringLength(50)>
        <Required>
        Public Shadows Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contract) c.Description, "Description")
        ''' <summary>
        ''' Holds the id saved as PriorityId. It is resolved to PriorityDetails through the shared
        ''' cache, and ValidPriority checks it only when those details carry an Id above zero and
        ''' the contract is active.
        ''' </summary>
        Public Property Priority As Int32
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c As Contract) c.Priority)
        ''' <summary>
        ''' Holds the id saved as ContractTypeId, resolved to ContractTypeDetails through the shared
        ''' cache.
        ''' </summary>
        <Required>
        Public Property ContractType As Int32
            Get
                Return GetProperty(_ContractTypeProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_ContractTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ContractTypeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c As Contract) c.ContractType)
        Public Property Details As String
            Get
                Return GetProperty(_DetailsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DetailsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DetailsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As Contract) c.Details)
        ''' <summary>
        ''' A missing StartDate or EndDate leaves the range open on that side, so the date rules
        ''' skip comparisons against it and DoInsertUpdate adds no parameter for it.
        ''' </summary>
        Public Property StartDate As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c As Contract) c.StartDate)
        Public Property EndDate As Date?
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c As Contract) c.EndDate)

        ''' <summary>
        ''' Unlike the range ends, ReviewDate always has a value, defaulting to the system date on
        ''' create. It must fall within whichever of StartDate and EndDate are set.
        ''' </summary>
        <Required>
        Public Property ReviewDate As Date
            Get
                Return GetProperty(_ReviewDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_ReviewDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ReviewDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As Contract) c.ReviewDate)
        Public Property UseSpecialPrices As Boolean
            Get
                Return GetProperty(_UseSpecialPricesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseSpecialPricesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UseSpecialPricesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Contract) c.UseSpecialPrices)
        Public Shadows Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Contract) c.Active)
        ''' <summary>
        ''' Created empty by DataPortal_Create and loaded by contract Id on fetch. Its changes are
        ''' saved by FieldManager.UpdateChildren after the contract row itself.
        ''' </summary>
        Public ReadOnly Property LabourChargeRates As ContractLabourChargeRateList
            Get
                Return GetProperty(_LabourChargeRatesProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourChargeRatesProperty As PropertyInfo(Of ContractLabourChargeRateList) = RegisterProperty(Of ContractLabourChargeRateList)(Function(c As Contract) c.LabourChargeRates)
        Public ReadOnly Property ProductChargeRates As Common.ContractProductChargeRateList
            Get
                Return GetProperty(_ProductChargeRatesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductChargeRatesProperty As PropertyInfo(Of ContractProductChargeRateList) = RegisterProperty(Of ContractProductChargeRateList)(Function(c As Contract) c.ProductChargeRates)

        ''' <summary>
        ''' Looked up from the cache on every read using the current Priority, so it follows changes
        ''' to Priority without being stored in a field.
        ''' </summary>
        Public ReadOnly Property PriorityDetails As PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(Priority)
            End Get
        End Property

        Public ReadOnly Property ContractTypeDetails As ContractTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ContractTypeDetailInfo)(ContractType)
            End Get
        End Property

        ''' <summary>
        ''' Holds the result of the store lookup when the full Documents list has not been loaded.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Contract) c.DocumentsExist)
        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' Once the full list is loaded, its contents decide the answer, so documents added
                ' or removed in memory are reflected.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Documents.Any
                End If

                ' Otherwise the store is asked once per instance and the answer is kept. Later
                ' reads reuse it until Documents is loaded and takes over at the check above.
                If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                    LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
                End If
                Return ReadProperty(_DocumentsExistProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c As Contract) c.Documents)
        Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                ' Loaded on first access for this contract Id and type, then served from the
                ' field.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Defers entirely to the base class, so write permission follows its rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Duplicate check on Code against [cm].[Contract], with ContractId identifying the
            ' current record. The trailing 0 is the rule priority.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[Contract]", "Code", "ContractId", Nothing), 0)
            ValidationRules.AddRule(Of Contract)(AddressOf ValidPriority, _PriorityProperty)
            ValidationRules.AddRule(Of Contract)(AddressOf ValidContractType, _ContractTypeProperty)
            ValidationRules.AddRule(Of Contract)(AddressOf ValidateReviewDate, _ReviewDateProperty)
            ValidationRules.AddRule(Of Contract)(AddressOf ValidateStartEndDates, _EndDateProperty)
            ' Dependencies re-run the dependent property's rules when the source changes. A
            ' StartDate edit rechecks both EndDate and ReviewDate, an EndDate edit rechecks
            ' ReviewDate, and an Active edit rechecks Priority.
            ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _ReviewDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _ReviewDateProperty)
            ValidationRules.AddDependentProperty(_ActiveProperty, _PriorityProperty)
        End Sub

        ''' <summary>
        ''' Passes unless both dates are set and the end is earlier. For example, start day 10 and
        ''' end day 1 fails, while start day 10 and no end passes.
        ''' </summary>
        Private Shared Function ValidateStartEndDates(target As Contract, e As Csla.Validation.RuleArgs) As Boolean
            If target.EndDate IsNot Nothing AndAlso target.StartDate IsNot Nothing AndAlso target.EndDate < target.StartDate Then
                e.Description = "End date must be greater than or equal to the start date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The combined check runs first, so when both ends are set any breach gets the "between"
        ''' message. The one-sided checks only fire when the other end is missing. For example,
        ''' start day 5, end day 20 and review day 25 gives the first message; no start, end day 20
        ''' and review day 25 gives the second.
        ''' </summary>
        Private Shared Function ValidateReviewDate(target As Contract, e As Csla.Validation.RuleArgs) As Boolean
            If target.EndDate IsNot Nothing AndAlso target.StartDate IsNot Nothing AndAlso (target.EndDate < target.ReviewDate OrElse target.StartDate > target.ReviewDate) Then
                e.Description = "Review date must be between start date and end date."
                Return False
            End If
            If target.EndDate IsNot Nothing AndAlso target.EndDate < target.ReviewDate Then
                e.Description = "Review date must less than or equal to the end date."
                Return False
            End If
            If target.StartDate IsNot Nothing AndAlso target.StartDate > target.ReviewDate Then
                e.Description = "Review date must be greater than or equal to the start date."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Inactive contracts, and priorities whose cached details have Id zero or less, pass
        ''' without checks. Otherwise the priority must exist and be active for service.
        ''' </summary>
        Private Shared Function ValidPriority(target As Contract, e As Csla.Validation.RuleArgs) As Boolean
            If target.PriorityDetails.Id > 0 AndAlso target.Active Then
                If Not target.PriorityDetails.IsValid Then
                    e.Description = "Priority does not exist"
                    Return False
                End If

                If Not target.PriorityDetails.ServiceActive Then
                    e.Description = "Priority must be active for service"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Unlike ValidPriority, this runs regardless of Active. The type must exist and be active
        ''' when its cached details carry an Id above zero.
        ''' </summary>
        Private Shared Function ValidContractType(target As Contract, e As Csla.Validation.RuleArgs) As Boolean
            If target.ContractTypeDetails.Id > 0 Then
                If Not target.ContractTypeDetails.IsValid Then
                    e.Description = "Contract type does not exist."
                    Return False
                End If

                If Not target.ContractTypeDetails.Active Then
                    e.Description = "Contract type must be active."
                    Return False
                End If
            End If
            Return True
        End Function

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only from the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Looks up the ContractId for the given code with a parameterized scalar query, then loads
        ''' the full object by that id. No matching row gives a null result and a
        ''' DoesNotExistException.
        ''' </summary>
        Public Shared Function GetObject(code As String) As Contract
            Dim contractId As Int32? = ScalarCommand.Execute(Of Int32?)(String.Format("SELECT {0} 
                                                    FROM {1}
                                                    WHERE {2} = @Code", "ContractId", "[cm].[Contract]", "Code"), "@Code", code)

            If contractId IsNot Nothing Then
                Return CalvefenGeneralBusinessBase(Of Contract).GetObject(contractId.Value)
            Else
                Throw New Calvefen.Vision.Platform.Core.Exception.DoesNotExistException(GetType(Contract))
            End If
        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Defaults are loaded without triggering rules, and the base create runs last, after they
        ''' are in place.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_UseSpecialPricesProperty, False)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_StartDateProperty, Nothing)
            LoadProperty(_EndDateProperty, Nothing)
            ' The review date starts at the system date held by the CM user defaults.
            LoadProperty(_ReviewDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_LabourChargeRatesProperty, ContractLabourChargeRateList.NewList())
            LoadProperty(_ProductChargeRatesProperty, ContractProductChargeRateList.NewList())
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads the single row whose ContractId matches the criteria value.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of Contract, Integer))
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = manager.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[cm].[Contract]", "ContractId")
                    command.Parameters.AddWithValue("@Id", criteria.Value)
                    Using r As New ExtendedSafeDataReader(command.ExecuteReader)
                        ' A missing row raises DoesNotExistException instead of returning an empty
                        ' object.
                        If Not r.Read Then
                            Throw New DoesNotExistException(GetType(Contract))
                        End If
                        With r
                            LoadProperty(_IdProperty, .GetInteger("ContractId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_StartDateProperty, .GetNullableDateTime("StartDate"))
                            LoadProperty(_EndDateProperty, .GetNullableDateTime("EndDate"))
                            LoadProperty(_ReviewDateProperty, .GetDateTime("ReviewDate"))
                            LoadProperty(_DetailsProperty, .GetString("Details"))
                            LoadProperty(_PriorityProperty, .GetInteger("PriorityId"))
                            LoadProperty(_ContractTypeProperty, .GetInteger("ContractTypeId"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_UseSpecialPricesProperty, .GetBoolean("UseSpecialPrices"))
                            ' The audit fields are plain fields, so they are assigned directly
                            ' rather than through LoadProperty.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            ' The child lists are loaded after Id, so GetList receives the fetched
                            ' ContractId.
                            LoadProperty(_LabourChargeRatesProperty, ContractLabourChargeRateList.GetList(Id))
                            LoadProperty(_ProductChargeRatesProperty, ContractProductChargeRateList.GetList(Id))
                            ' Re-evaluates the priority rule on load, so a priority that has since
                            ' become invalid or not service-active is flagged on a freshly fetched
                            ' contract.
                            CheckRules(_PriorityProperty)
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs in a TransactionScope with a 600-second timeout, covering the contract row and the
        ''' child updates together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Csla.SingleCriteria(Of Contract, Integer))
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the procedure runs, inside the same transaction
                ' scope.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using command = manager.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[deleteContract]"
                    command.Parameters.AddWithValue("@ContractId", criteria.Value)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared by insert and update, since a single merge procedure handles both cases based on
        ''' the ContractId passed in.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only an existing record being saved as inactive goes through the inactivation
                ' check. New records and active ones skip it.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(Contract), Id, True)
                End If
                Using command = manager.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[mergeContract]"
                    ' InputOutput lets the procedure return the stored ContractId, which is read
                    ' back after execution.
                    Dim paramId = command.Parameters.AddWithValue("@ContractId", Id)
                    paramId.Direction = ParameterDirection.InputOutput
                    ' Now is sent as a starting value, and the timestamp the procedure returns
                    ' replaces it in the audit field.
                    Dim paramLastModifiedDateTime = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    paramLastModifiedDateTime.Direction = ParameterDirection.InputOutput
                    With command.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@Details", Details)
                        .AddWithValue("@PriorityId", Priority)
                        .AddWithValue("@ContractTypeId", ContractType)
                        ' Null dates add no parameter at all, so the procedure's handling of an
                        ' absent parameter decides what is stored.
                        If StartDate.HasValue Then
                            .AddWithValue("@StartDate", StartDate)
                        End If
                        If EndDate.HasValue Then
                            .AddWithValue("@EndDate", EndDate)
                        End If
                        .AddWithValue("@ReviewDate", ReviewDate)
                        .AddWithValue("@UseSpecialPrices", UseSpecialPrices)
                        .AddWithValue("@IsActive", Active)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                    End With
                    command.ExecuteNonQuery()
                    ' Reloads Id from the procedure's output before the children are saved, so
                    ' they see the stored ContractId.
                    LoadProperty(_IdProperty, CInt(paramId.Value))
                    _LastModifiedDateTime = CDate(paramLastModifiedDateTime.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' IsNew is still set at this point during an insert, so the creation audit
                    ' values copy the modification values just written.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    'UPDATE CHILDREN 
                    FieldManager.UpdateChildren(Me)
                    ' The log action is chosen by IsNew, as with the creation audit values above.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

#Region " ILockableObject "
        ''' <summary>
        ''' Explicit interface mappings that expose the contract's own Description and Id to the
        ''' locking interface.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements Core.ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

#Region " ICloneAsNew "
        ''' <summary>
        ''' Turns the loaded instance into an unsaved copy: it is marked new, gets a fresh Id and is
        ''' set active. The children and other values stay as they were.
        ''' </summary>
        Private Sub ICloneAsNew_CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
            ' Code is cleared with LoadProperty, which fires no rules. The PropertyHasChanged call
            ' below then runs the Required and duplicate checks on Code and marks the object
            ' changed.
            LoadProperty(_CodeProperty, String.Empty)
            SetProperty(_ActiveProperty, True)
            PropertyHasChanged(_CodeProperty.Name)
        End Sub

#End Region

    End Class

End Namespace
