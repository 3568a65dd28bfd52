' Represents a fixed-asset depreciation method stored in [fa].[DepreciationMethod], together with
' its child list of depreciation lines. Factory and data portal methods create, fetch, merge and
' delete the row, with an application log entry for each change. Validation ties the parent to its
' lines: lines must add up to 100 percent when TotalUnits is zero, or to TotalUnits otherwise.
' Changes to the lines are routed back through the Code property so those rules run again. System
' records are locked against editing, except for Active and Description.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets
    <Serializable()>
    Public NotInheritable Class DepreciationMethod
        Inherits CalvefenBusinessBase(Of DepreciationMethod)
        Implements ILockableObject

#Region " Member Variables & Objects "

        ''' <summary>
        ''' Property descriptors shared by all instances; values are stored through the field
        ''' manager, and LoadProperty writes them without running rules.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TotalUnitsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TotalUnits)
        Private Shared ReadOnly _PeriodFrequencyProperty As PropertyInfo(Of Core.Enumerations.DepreciationFrequency) = RegisterProperty(Of Core.Enumerations.DepreciationFrequency)(Function(c) c.PeriodFrequency)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Not loaded by DataPortal_Fetch; the Lines getter fills this field the first time it is
        ''' read.
        ''' </summary>
        Private Shared ReadOnly _LinesProperty As PropertyInfo(Of DepreciationMethodLineList) = RegisterProperty(Of DepreciationMethodLineList)(Function(c) c.Lines)
        Private Shared ReadOnly _SystemProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.System)

#End Region

#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required(),
        StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        <Required(),
        StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <PositiveRange()>
        Public Property TotalUnits() As Integer
            Get
                Return GetProperty(_TotalUnitsProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TotalUnitsProperty, value)
            End Set
        End Property

        Public Property PeriodFrequency() As Core.Enumerations.DepreciationFrequency
            Get
                Return GetProperty(_PeriodFrequencyProperty)
            End Get
            Set(ByVal value As Core.Enumerations.DepreciationFrequency)
                SetProperty(_PeriodFrequencyProperty, value)
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Public ReadOnly Property Lines() As DepreciationMethodLineList
            Get
                ' Lazy load by the current Id on first access. A new object uses the Id from
                ' GetNextId, so the fetch runs with that Id.
                If Not FieldManager.FieldExists(_LinesProperty) Then
                    LoadProperty(_LinesProperty, DepreciationMethodLineList.GetList(Id))
                End If
                Return GetProperty(_LinesProperty)
            End Get
        End Property

        Public ReadOnly Property System() As Boolean
            Get
                Return GetProperty(_SystemProperty)
            End Get
        End Property

        ''' <summary>
        ''' When a line or the line list changes, the parent marks Code as changed. Code carries
        ''' ValidTotals and the duplicate check, so the totals are checked again after every line
        ''' edit.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Reading Lines here can trigger the lazy load. While the list has change events
            ' turned off, child changes do not recheck Code.
            If Me.Lines.RaiseListChangedEvents AndAlso (TypeOf e.ChildObject Is DepreciationMethodLineList OrElse TypeOf e.ChildObject Is DepreciationMethodLine) Then
                PropertyHasChanged(_CodeProperty.Name)
            End If
        End Sub

        Private ReadOnly Property Description1 As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Active and Description defer to the base authorization check. Every other property is
        ''' writable exactly when the record is not a system one.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' out of the box only the active and description properties can be written.
            If propertyName.Equals(_ActiveProperty.Name) OrElse propertyName.Equals(_DescriptionProperty.Name) Then
                Return MyBase.CanWriteProperty(propertyName)
            End If
            Return Not System
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' ValidTotals is attached to Code rather than TotalUnits, so both line changes (via
            ' OnChildChanged) and TotalUnits changes (via the dependency below) reach it through
            ' Code.
            With ValidationRules
                ' Checks that no other row in [fa].[DepreciationMethod] has the same Code, with
                ' DepreciationMethodId identifying this record's own row.
                .AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[DepreciationMethod]", "Code", "DepreciationMethodId"))
                .AddRule(Of DepreciationMethod)(AddressOf ValidPeriodFrequency, _PeriodFrequencyProperty)
                .AddRule(Of DepreciationMethod)(AddressOf ValidTotals, _CodeProperty)
                ' Changing TotalUnits re-runs the Code rules, so ValidTotals compares the lines
                ' against the new total.
                .AddDependentProperty(_TotalUnitsProperty, _CodeProperty)
            End With
        End Sub

        Private Shared Function ValidPeriodFrequency(target As DepreciationMethod, e As Csla.Validation.RuleArgs) As Boolean
            ' System records skip this check, so they may keep NotApplicable.
            If Not target.System AndAlso target.PeriodFrequency = Core.Enumerations.DepreciationFrequency.NotApplicable Then
                e.Description = "Period frequency cannot be 'Not Applicable'"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Two mutually exclusive modes chosen by TotalUnits. With TotalUnits = 0, lines with
        ''' percentages 40, 35 and 25 sum to 100 and pass, but 40 and 35 sum to 75 and fail. With
        ''' TotalUnits = 120, lines with UnitsInPeriod 60 and 60 pass, and 60 and 50 fail. An empty
        ''' line list fails either mode unless TotalUnits is also zero and the sum... no, an empty
        ''' list sums to 0, so it fails both modes for non-system records.
        ''' </summary>
        Private Shared Function ValidTotals(target As DepreciationMethod, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.System AndAlso target.TotalUnits = 0 AndAlso target.Lines.Sum(Function(obj) obj.DepreciationPercentage) <> 100 Then
                e.Description = "Depreciation lines percentage must total 100%"
                Return False
            End If
            If Not target.System AndAlso target.TotalUnits <> 0 AndAlso target.Lines.Sum(Function(obj) obj.UnitsInPeriod) <> target.TotalUnits Then
                e.Description = String.Format("Depreciation lines units in period must total {0}", target.TotalUnits)
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New() ' Require use of factory methods.
        End Sub

        ''' <summary>
        ''' Resolves the code to an id with a parameterised scalar query, then delegates to the
        ''' integer GetObject overload. A code with no row yields Nothing and raises
        ''' DoesNotExistException.
        ''' </summary>
        Public Overloads Shared Function GetObject(code As String) As DepreciationMethod
            Dim depMethodId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                         "DepreciationMethodId", "[fa].[DepreciationMethod]", "Code"),
                                                "@Code", code)
            If depMethodId IsNot Nothing Then
                Return GetObject(depMethodId.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(DepreciationMethod))
            End If
        End Function

        ''' <summary>
        ''' Defaults for a new record: Active is True, frequency is Yearly, and System stays False,
        ''' so ValidPeriodFrequency and ValidTotals apply. The Id from GetNextId is later replaced
        ''' by the one the merge procedure returns.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_PeriodFrequencyProperty, Core.Enumerations.DepreciationFrequency.Yearly)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads only the first matching row; no row raises DoesNotExistException. Values are
        ''' loaded with LoadProperty, so fetching does not trigger rules or mark the object changed.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of DepreciationMethod, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @DepreciationMethodId",
                             "[fa].[DepreciationMethod]", "DepreciationMethodId")
                    cmd.Parameters.AddWithValue("@DepreciationMethodId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            If Not .Read Then
                                Throw New Core.Exception.DoesNotExistException(GetType(DepreciationMethod))
                            End If

                            LoadProperty(_IdProperty, .GetInteger("DepreciationMethodId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_SystemProperty, .GetBoolean("IsSystem"))
                            LoadProperty(_TotalUnitsProperty, .GetInteger("TotalUnits"))
                            ' The frequency is stored as an integer id and converted to the
                            ' enumeration here.
                            LoadPropertyConvert(_PeriodFrequencyProperty, .GetInteger("DepreciationFrequencyId"))

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate under a TransactionScope, so the merge, the log
        ''' entry and the child updates commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of DepreciationMethod, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[deleteDepreciationMethod]"
                    With cmd.Parameters
                        .AddWithValue("@DepreciationMethodId", criteria.Value)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' An existing record being saved as inactive is first passed to
        ''' InactiveDeleteRule.CanMakeRecordInactive. An exception from it stops the save before the
        ''' merge command runs.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(DepreciationMethod), Id, True)
                End If

                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeDepreciationMethod]"
                    With cmd.Parameters
                        ' InputOutput because the merge procedure hands back the stored id, which
                        ' is read after execution.
                        Dim sqlparam_DepreciationMethodId As SqlClient.SqlParameter = .AddWithValue("@DepreciationMethodId", Id)
                        sqlparam_DepreciationMethodId.Direction = ParameterDirection.InputOutput

                        ' The local Now value is only the input. The value the procedure writes
                        ' back becomes _LastModifiedDateTime.
                        Dim sqlparam_LastModifedOn As SqlClient.SqlParameter = .AddWithValue("@LastModifiedOn", Now())
                        sqlparam_LastModifedOn.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        .AddWithValue("@TotalUnits", TotalUnits)
                        ' The enumeration value is passed as the frequency id, matching the
                        ' integer read back in DataPortal_Fetch.
                        .AddWithValue("@DepreciationFrequencyId", PeriodFrequency)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        cmd.ExecuteNonQuery()

                        'recover the new id and save it
                        LoadProperty(_IdProperty, sqlparam_DepreciationMethodId.Value)

                        'recover the lastmodifiedon
                        _LastModifiedDateTime = sqlparam_LastModifedOn.Value
                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        ' IsNew is still true at this point during an insert, so the creation
                        ' fields copy the modification fields. On updates they keep their fetched
                        ' values.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                        ' Logged with the Id returned by the procedure, choosing Insert or Update
                        ' from IsNew before the object is marked old.
                        Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Insert, Core.Enumerations.ApplicationLogAction.Update))
                    End With
                End Using

                'Update child objects
                MyBase.FieldManager.UpdateChildren(Me)
            End Using
        End Sub

#End Region

    End Class
End Namespace
