' Represents one editable tax code row of [cm].[TaxCode] on the platform's CSLA business base,
' with every value held in a registered property. DataPortal_Fetch loads a row by TaxCodeId and
' keeps the stored base tax id apart from the editable one, so the base-code rule can compare the
' two later. GetObject(code) first turns a code into its id and then loads through the general
' base class. Inserts and updates both go through DoInsertUpdate, which calls the merge procedure
' and reads back the id and last-modified time. Deletes write a log entry and then call their own
' procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common

    ''' <summary>
    ''' Sealed and serializable so it can cross the CSLA data portal; ILockableObject is met by the
    ''' private Lockable members at the end.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TaxCode
        Inherits CalvefenBusinessBase(Of TaxCode)
        Implements ILockableObject

#Region "Class Constants"

        ''' <summary>
        ''' Stored in the TaxCalculationOrderId column as its integer value. Fetch converts it back
        ''' with LoadPropertyConvert, and save passes the enum value straight to the merge
        ''' procedure.
        ''' </summary>
        Public Enum TaxCalculationOrder
            None = 0
            TopDown = 1
            BottomUp = 2
        End Enum

#End Region

#Region " Business Methods "


        ''' <summary>
        ''' Callers can only read this. It is set through LoadProperty, first from GetNextId in
        ''' DataPortal_Create and then from the id the merge procedure returns on save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(10)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Saved rounded to four decimal places by DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _RateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Rate)
        <PositiveRange()> _
        Public Property Rate() As Decimal
            Get
                Return GetProperty(_RateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_RateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Threshold)
        Public Property Threshold As Decimal
            Get
                Return GetProperty(_ThresholdProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The third RegisterProperty argument gives new objects a default of True, so a newly
        ''' created tax code starts active.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active, "Active", True)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property


        'get base tax code
        Private _OriginalBaseTaxId As Integer
        ''' <summary>
        ''' Zero means no base tax code: the validation rule skips it, and TaxCodeInfo builds a base
        ''' description only when the id is above zero.
        ''' </summary>
        Private Shared ReadOnly _BaseTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BaseTaxCode)
        Public Property BaseTaxCode As Integer
            Get
                Return GetProperty(_BaseTaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BaseTaxCodeProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _CalculationOrderProperty As PropertyInfo(Of TaxCalculationOrder) = RegisterProperty(Of TaxCalculationOrder)(Function(c) c.CalculationOrder)
        Public Property CalculationOrder() As TaxCalculationOrder
            Get
                Return GetProperty(_CalculationOrderProperty)
            End Get
            Set(ByVal value As TaxCalculationOrder)
                SetProperty(_CalculationOrderProperty, value)
            End Set
        End Property


        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Rejects a Code already present in [cm].[TaxCode]. The args name the table, the
            ' checked column and the key column, and the trailing 1 is passed as the rule
            ' priority.
            ValidationRules.AddRule(Of TaxCode, NoDuplicatesAllowedArgs)( _
                AddressOf NoDuplicatesAllowed, _
                New NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[TaxCode]", "Code", "TaxCodeId"), 1)

            ' Because the rule is attached to BaseTaxCode, CSLA re-runs ValidBaseTaxCode whenever
            ' that property is set.
            ValidationRules.AddRule(AddressOf ValidBaseTaxCode, _BaseTaxCodeProperty)

        End Sub

        ''' <summary>
        ''' New objects and a zero base pass without a database call. Otherwise any match from the
        ''' hierarchy function fails the rule. Example: editing code 5 whose stored base is 3 and
        ''' choosing 7 counts rows of InvalidTaxCodeHierarchy(5, 3) with TaxCodeId 7; a count of 1
        ''' sets the error text and returns False.
        ''' </summary>
        Private Shared Function ValidBaseTaxCode(target As TaxCode, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsNew OrElse (target.BaseTaxCode = 0) Then
                Return True
            Else
                Dim params As New Dictionary(Of String, Object)
                params.Add("@TaxCodeId", target.Id)
                params.Add("@BaseTaxCodeId", target._OriginalBaseTaxId)
                params.Add("@NewBaseTaxId", target.BaseTaxCode)

                ' Builds SELECT COUNT(TaxCodeId) FROM [cm].[InvalidTaxCodeHierarchy](@TaxCodeId,
                ' @BaseTaxCodeId) WHERE TaxCodeId = @NewBaseTaxId.
                ' TaxCodeLookupInfoList.GetBaseTaxList excludes the rows of the same function, so
                ' the lookup list and this rule agree when they are given the same pair of ids.
                If ScalarCommand.Execute(Of Integer)( _
                        String.Format("SELECT COUNT({0}) FROM {1}({2}, {3}) WHERE {0} = {4}", _
                                      "TaxCodeId", "[cm].[InvalidTaxCodeHierarchy]", _
                                      "@TaxCodeId", "@BaseTaxCodeId", "@NewBaseTaxId"), params) <> 0 Then
                    e.Description = "This base tax code is invalid"
                    Return False
                End If

                Return True
            End If

        End Function

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Looks up the TaxCodeId for an exact Code match and hands that id to the general base
        ''' class's GetObject. When the lookup yields no value, DoesNotExistException is thrown
        ''' instead.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As TaxCode
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?) _
                (String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "TaxCodeId", "[cm].[TaxCode]", "Code"), "@Code", code)

            If id.HasValue Then
                Return CalvefenGeneralBusinessBase(Of TaxCode).GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(TaxCode))
            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal keeps creation on the calling side of the data portal. The Id is loaded from
        ''' GetNextId before the base create runs.
        ''' </summary>
        <RunLocal()> _
        Private Shadows Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads the single row whose TaxCodeId matches the criteria value and throws
        ''' DoesNotExistException when the reader returns no row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxCode, Integer))

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = manager.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TaxCodeId", _
                                                        "[cm].[TaxCode]", "TaxCodeId")

                    command.Parameters.AddWithValue("@TaxCodeId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            With dr

                                LoadProperty(_IdProperty, .GetInteger("TaxCodeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' The stored base id is kept in a plain field as well as the
                                ' property, so ValidBaseTaxCode can pass the saved value to the
                                ' hierarchy function even after BaseTaxCode has been edited.
                                _OriginalBaseTaxId = .GetInteger("BaseTaxCodeId")
                                LoadProperty(_BaseTaxCodeProperty, _OriginalBaseTaxId)
                                LoadProperty(_RateProperty, .GetDecimal("TaxRate"))
                                LoadProperty(_ThresholdProperty, .GetDecimal("Threshold"))
                                LoadPropertyConvert(Of TaxCalculationOrder, Integer) _
                                    (_CalculationOrderProperty, .GetInteger("TaxCalculationOrderId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                ' The audit fields are assigned directly rather than through
                                ' registered properties. DoInsertUpdate later refreshes the
                                ' last-modified time from the database.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update each run inside a TransactionScope and share DoInsertUpdate; the merge
        ''' procedure receives the id either way.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of TaxCode, Integer))
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The delete is logged before the stored procedure runs.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command As SqlCommand = manager.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[deleteTaxCode]"

                    command.Parameters.AddWithValue("@TaxCodeId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves through [cm].[mergeTaxCode] for both new and existing records. Id and
        ''' LastModifiedOn go in as InputOutput parameters, so after the call the procedure's values
        ''' come back and replace the local ones.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being saved as inactive is checked. The check runs
                ' before any command is built.
                If Not IsNew AndAlso Not Active Then
                    'we are about to set as inactive, check for children first 
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(TaxCode), Me.Id, True)
                End If

                Using command As SqlCommand = manager.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[mergeTaxCode]"

                    With command
                        Dim idParam As SqlParameter = .Parameters.AddWithValue("@TaxCodeId", ReadProperty(_IdProperty))
                        idParam.Direction = ParameterDirection.InputOutput

                        Dim lastModified As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                        lastModified.Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@Code", ReadProperty(_CodeProperty))
                        .Parameters.AddWithValue("@Description", ReadProperty(_DescriptionProperty))
                        ' Math.Round with four places uses banker's rounding by default. So
                        ' 0.123456 is sent as 0.1235, while a midpoint such as 0.12345 becomes
                        ' 0.1234.
                        .Parameters.AddWithValue("@TaxRate", Math.Round(ReadProperty(_RateProperty), 4))
                        .Parameters.AddWithValue("@BaseTaxCode", ReadProperty(_BaseTaxCodeProperty))
                        .Parameters.AddWithValue("@Threshold", ReadProperty(_ThresholdProperty))
                        .Parameters.AddWithValue("@CalculationOrder", ReadProperty(_CalculationOrderProperty))
                        .Parameters.AddWithValue("@IsActive", ReadProperty(_ActiveProperty))

                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                        ' The saving user comes from the platform principal, not from any property
                        ' of this object.
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)

                        .ExecuteNonQuery()

                        ' The returned id replaces the one from GetNextId. DirectCast needs the
                        ' procedure to hand back a non-null date in LastModifiedOn.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                        _LastModifiedDateTime = DirectCast(lastModified.Value, Date)

                        ' For a new object the creation time is set to the returned last-modified
                        ' time, so both audit stamps start out equal.
                        If Me.IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                    End With
                End Using
            End Using

        End Sub

#End Region

#Region "ILockableObject"

        ''' <summary>
        ''' Lock descriptions show the Code. Both members are private, so they can be reached only
        ''' through ILockableObject.
        ''' </summary>
        Private ReadOnly Property LockableDescription() As String Implements ILockableObject.Description
            Get
                Return Me.Code
            End Get
        End Property

        Private ReadOnly Property LockableId() As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
