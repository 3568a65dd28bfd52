' Represents one contract attached to a job as an editable CSLA child object, holding a contract
' number and a start and end date. JobContractList makes new instances through GetObject() and
' loads saved ones through GetObject(dr), after which the data portal runs Child_Create or
' Child_Fetch. Validation rules check the dates against each other, against the system date from
' UserDefaultManager, and against the contract's own details, which ContractDetails takes from
' DetailInfoCache. Inserts and updates both go through a single merge procedure that returns the
' stored key.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class JobContract
        Inherits CalvefenGeneralBusinessBase(Of JobContract)
        Implements ICloneAsNew

#Region "Properties"

        ''' <summary>
        ''' Callers can only read Id. It is set through LoadProperty in Child_Create, CloneAsNew,
        ''' Child_Fetch and after the merge in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Contract)
        <Required()> _
        Public Property Contract() As Integer
            Get
                Return GetProperty(_ContractProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ContractProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        <Required()> _
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        <Required()> _
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ContractDetailsProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c) c.ContractDetails)
        Private ReadOnly Property ContractDetails As ContractDetailInfo
            Get
                ' The details are cached in a field and reloaded when they were never loaded or
                ' when their Id no longer matches Contract. For example, if Contract changes from
                ' 5 to 7, the cached Id 5 differs from 7, so the getter fetches the details for 7.
                If Not FieldManager.FieldExists(_ContractDetailsProperty) OrElse ReadProperty(_ContractDetailsProperty).Id <> Contract Then
                    LoadProperty(_ContractDetailsProperty, DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(Contract))
                End If
                Return GetProperty(_ContractDetailsProperty)
            End Get
        End Property

#End Region

#Region " Interface Implementation - ICloneAsNew "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' MarkNew makes the next save an insert through the merge procedure. The clone keeps
            ' its Contract, but it gets a new Id and a one-year span that starts at Date.Today,
            ' not at the configured system date that Child_Create uses.
            MarkNew()

            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_StartDateProperty, Date.Today)
            LoadProperty(_EndDateProperty, Date.Today.AddYears(1))
        End Sub

#End Region

#Region " Authorization and Validation Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The priority 0 rules (contract validity and end not before start) are registered
            ' ahead of the priority 1 rules, which compare the dates with the system date.
            ValidationRules.AddRule(Of JobContract)(AddressOf ValidContract, _ContractProperty, 0)
            ValidationRules.AddRule(Of JobContract)(AddressOf ValidateStartEndDates, _EndDateProperty, 0)
            ValidationRules.AddRule(Of JobContract)(AddressOf CheckStartEndDates, _StartDateProperty, 1)
            ValidationRules.AddRule(Of JobContract)(AddressOf CheckStartEndDates, _EndDateProperty, 1)
            ' The True argument makes the StartDate/EndDate dependency run both ways, so the
            ' end-before-start check runs again whichever date changes. The two lines after it
            ' rerun ValidContract when either date changes, because that rule compares both dates
            ' with the contract's dates.
            ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)
            ValidationRules.AddDependentProperty(_EndDateProperty, _ContractProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _ContractProperty)
        End Sub

        ''' <summary>
        ''' This rule is registered only on EndDate but also runs when StartDate changes because of
        ''' the dependency. Equal dates pass, so a one-day contract is valid.
        ''' </summary>
        Private Shared Function ValidateStartEndDates(ByVal target As JobContract, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.EndDate < target.StartDate Then
                e.Description = "End date must be greater than or equal to the start date"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function CheckStartEndDates(ByVal target As JobContract, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' This rule is registered on both dates, so e.PropertyName decides which comparison
            ' runs. Both failures have Information severity and report the date as lying outside
            ' the current system date without treating it as an error.
            If e.PropertyName.Equals(_StartDateProperty.Name) AndAlso target.StartDate > UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "Start Date is greater than the current system Date"
                e.Severity = Csla.Validation.RuleSeverity.Information
                Return False
            ElseIf e.PropertyName.Equals(_EndDateProperty.Name) AndAlso target.EndDate < UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "End Date is less than the current system Date"
                e.Severity = Csla.Validation.RuleSeverity.Information
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function ValidContract(ByVal target As JobContract, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The checks run in order, and the first failure sets the message and severity. An
            ' invalid contract keeps the default severity, an inactive or out-of-period contract
            ' gives a Warning, and dates outside the contract's own range give Information.
            If Not target.ContractDetails.IsValid Then
                e.Description = "Contract is invalid."
                Return False
            ElseIf Not target.ContractDetails.Active Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Contract is inactive."
                Return False
            ElseIf target.ContractDetails.EndDate.HasValue AndAlso target.EndDate > target.ContractDetails.EndDate.Value Then
                e.Severity = Csla.Validation.RuleSeverity.Information
                e.Description = "Contract end date is less than the end date."
                Return False
            ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.StartDate < target.ContractDetails.StartDate.Value Then
                e.Severity = Csla.Validation.RuleSeverity.Information
                e.Description = "Contract start date is greater than the start date."
                Return False
            ElseIf target.ContractDetails.EndDate.HasValue AndAlso target.ContractDetails.EndDate.Value < UserDefaultManager.GetManager.CM.SystemDate Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Contract has passed it's expiry date."
                Return False
            ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.ContractDetails.StartDate.Value > UserDefaultManager.GetManager.CM.SystemDate Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Contract has not reached it's commencement date."
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Csla Data Portal Methods "

        ''' <summary>
        ''' The reader must already be on the row to load; JobContractList calls this inside its
        ''' Read loop.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobContract
            Return DataPortal.FetchChild(Of JobContract)(dr)
        End Function

        Friend Shared Function GetObject() As JobContract
            Return DataPortal.CreateChild(Of JobContract)()
        End Function

        Private Sub Child_Create()
            ' LoadProperty sets the defaults without marking the object dirty and without running
            ' rules. The dates cover one year from the configured system date.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobContractId"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
                LoadProperty(_ContractProperty, .GetInteger("ContractId"))
            End With
            ' LoadProperty does not run validation, so the rules are checked here to make broken
            ' rules, such as an expired contract, visible as soon as the object loads.
            CheckRules()
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because the merge procedure handles both.
        ''' parentId is the owning Job's Id, which JobContractList.Child_Update passes down.
        ''' </summary>
        Private Sub Child_Insert(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_Update(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
            ' The row is deleted by this object's Id alone.
            Using CMD As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using SqlComm As SqlClient.SqlCommand = CMD.Connection.CreateCommand
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[jc].[deleteJobContract]"
                        .Parameters.AddWithValue("@JobContractId", ReadProperty(_IdProperty))

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer)
            Using CMD As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using SqlComm As SqlClient.SqlCommand = CMD.Connection.CreateCommand
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[jc].[mergeJobContract]"

                        Dim paramId As New SqlClient.SqlParameter("@JobContractId", SqlDbType.Int)
                        ' Using InputOutput sends the current Id into the procedure and brings the
                        ' stored key back in the same parameter.
                        paramId.Direction = ParameterDirection.InputOutput
                        paramId.Value = Id

                        ' BypassPropertyChecks lets the property getters below read values without
                        ' per-property authorization checks while saving.
                        Using BypassPropertyChecks
                            With SqlComm
                                .Parameters.Add(paramId)
                                .Parameters.AddWithValue("@JobId", ParentId)
                                .Parameters.AddWithValue("@StartDate", StartDate)
                                .Parameters.AddWithValue("@EndDate", EndDate)
                                .Parameters.AddWithValue("@ContractId", Contract)

                                .ExecuteNonQuery()
                            End With

                            ' The Id is replaced with the value the procedure returned, so after
                            ' an insert the object carries its database key. Later saves then pass
                            ' that key, and the merge updates the existing row.
                            LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))
                        End Using
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
