' Editable business object for one inventory structure, which is a code with descriptions that
' belongs to a structure type. DataPortal_Create gives new instances an id and the active flag,
' DataPortal_Fetch loads one row by id, and inserts and updates both go through DoInsertUpdate.
' That method calls a merge procedure and reads the id and timestamp back. Validation ties Code to
' the chosen type: the type must exist and be active, and the code must fit the type's mask and be
' unique within it. CanWriteProperty holds other fields until a new object's type is valid, and it
' locks the type once stock records use the structure.
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory
<Serializable()>
Public NotInheritable Class [Structure]
    Inherits CalvefenBusinessBase(Of [Structure])
    Implements ILockableObject

#Region "Fields"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As [Structure]) c.Id)
    Public Overrides ReadOnly Property Id As Integer Implements ILockableObject.Id
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Holds the structure type id as an integer; StructureTypeDetails supplies the matching detail
    ''' object.
    ''' </summary>
    Private Shared ReadOnly _StructureTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As [Structure]) c.StructureType)
    <Required>
    Public Property StructureType As Integer
        Get
            Return GetProperty(_StructureTypeProperty)
        End Get
        Set(value As Integer)
            SetProperty(_StructureTypeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As [Structure]) c.Code)
    ''' <summary>
    ''' Besides these limits, Code is checked against the type's mask and for duplicates by rules
    ''' added in AddBusinessRules.
    ''' </summary>
    <Required, StringLength(10)>
    Public Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As [Structure]) c.Description)
    <Required, StringLength(20)>
    Public Property Description As String Implements ILockableObject.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As [Structure]) c.ExtendedDescription)
    <StringLength(40)>
    Public Property ExtendedDescription As String
        Get
            Return GetProperty(_ExtendedDescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_ExtendedDescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c As [Structure]) c.Active)
    Public Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StructureTypeDetailsProperty As PropertyInfo(Of StructureTypeDetailInfo) = RegisterProperty(Function(c As [Structure]) c.StructureTypeDetails)
    Public ReadOnly Property StructureTypeDetails As StructureTypeDetailInfo
        Get
            ' The cache is refreshed when it is empty or its Id no longer equals StructureType.
            ' For example, with type 3 cached and StructureType set to 5, the next read fetches
            ' type 5.
            If Not FieldManager.FieldExists(_StructureTypeDetailsProperty) OrElse ReadProperty(_StructureTypeDetailsProperty).Id <> Me.StructureType Then
                LoadProperty(_StructureTypeDetailsProperty, StructureTypeDetailInfo.GetObject(Me.StructureType))
            End If
            Return GetProperty(_StructureTypeDetailsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Reading the mask may trigger a detail fetch through StructureTypeDetails.
    ''' </summary>
    Public ReadOnly Property Mask As String
        Get
            Return StructureTypeDetails.Mask
        End Get
    End Property

#End Region

#Region "Overrides"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' On a new object, every property except StructureType is unwritable while StructureType
        ' has a broken rule, so a valid type has to be chosen before the mask-dependent fields.
        If Me.IsNew AndAlso Not propertyName.Equals(_StructureTypeProperty.Name) Then
            Dim BrokenRules As List(Of Csla.Validation.BrokenRule) = Me.GetAllBrokenRules
            If BrokenRules.Any(Function(obj) obj.Property.Equals(_StructureTypeProperty.Name)) Then
                Return False
            End If
        End If

        ' A Static local in an instance method is kept per object. Once a reference is found, it
        ' stays True and the lookup is not repeated; while it is False, each check queries again.
        Static InUse As Boolean = False

        ' An existing structure's type can change only while no ProductStructuredStockStructure
        ' row references its id. This result is returned directly, without the base check.
        If Not Me.IsNew AndAlso propertyName.Equals(_StructureTypeProperty.Name) Then
            If Not InUse Then
                InUse = ScalarCommand.RecordExists(String.Format("SELECT TOP 1 NULL FROM {0} WHERE {1} = @Id", "[ic].[ProductStructuredStockStructure]", "StructureId"), "@Id", Me.Id)
            End If
            Return Not InUse
        End If


        ' All other cases defer to the base authorization rules.
        Return MyBase.CanWriteProperty(propertyName)

    End Function
#End Region

#Region "Sorts"

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of [Structure])(AddressOf ValidStructureType, _StructureTypeProperty, Csla.Validation.RuleSeverity.Error)
        ValidationRules.AddRule(Of [Structure])(AddressOf ValidSegmentMask, _CodeProperty, Csla.Validation.RuleSeverity.Error)
        ValidationRules.AddRule(Of [Structure])(AddressOf CheckDuplicateCodes, _CodeProperty, Csla.Validation.RuleSeverity.Error)
        ' Making Code depend on StructureType reruns the mask and duplicate rules whenever the
        ' type changes.
        ValidationRules.AddDependentProperty(_StructureTypeProperty, _CodeProperty)
    End Sub
    ''' <summary>
    ''' Counts other structures with the same code and type. Excluding its own StructureId lets a
    ''' saved record keep its code, and the same code under a different type is allowed.
    ''' </summary>
    Private Shared Function CheckDuplicateCodes(target As [Structure], e As Csla.Validation.RuleArgs) As Boolean
        Dim Params As New Dictionary(Of String, Object) From {{"@StructureId", target.Id}, {"@StructureTypeId", target.StructureType}, {"@Code", target.Code}}
        Dim Count As Integer = ScalarCommand.Execute(Of Integer)("SELECT COUNT(StructureId) FROM [ic].[Structure] WHERE StructureId <> @StructureId AND Code = @Code AND StructureTypeId = @StructureTypeId", Params)
        If Count > 0 Then
            e.Description = "A structure for this structure type with this code already exists"
            Return False
        End If
        Return True
    End Function
    Private Shared Function ValidSegmentMask(ByVal target As [Structure], ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Tests Code against the regular expression of the currently selected type's mask; the
        ' message names the failing property.
        If Not Csla.Validation.CommonRules.RegExMatch(target, New Csla.Validation.CommonRules.RegExRuleArgs(e.PropertyName, target.StructureTypeDetails.MaskRegEx)) Then
            e.Description = String.Format("The {0} field does not meet the current mask", e.PropertyName)
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Existence is checked before Active, so a missing type reports "does not exist" rather than
    ''' an inactive-type error.
    ''' </summary>
    Private Shared Function ValidStructureType(ByVal target As [Structure], ByVal e As Csla.Validation.RuleArgs) As Boolean

        If Not target.StructureTypeDetails.IsValid Then
            e.Description = "Structure type does not exist"
            Return False
        End If

        If Not target.StructureTypeDetails.Active Then
            e.Description = "Structure type must be active"
            Return False
        End If

        Return True
    End Function


#End Region

#Region "Factory Methods"

    Private Sub New()
    End Sub

#End Region

#Region "Data Access"

    Protected Overrides Sub DataPortal_Create()

        ' The id comes from GetNextId, and new structures start as active, before the base create
        ' runs.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ActiveProperty, True)

        MyBase.DataPortal_Create()

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of [Structure], Integer))

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructureId",
                                                 "[ic].[Structure]",
                                                 "StructureId")
                    .Parameters.AddWithValue("@StructureId", criteria.Value)

                    Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                        ' A missing row raises DoesNotExistException instead of leaving an empty
                        ' object.
                        If Not dr.Read Then Throw New DoesNotExistException(GetType([Structure]))
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("StructureId"))
                            LoadProperty(_StructureTypeProperty, .GetInteger("StructureTypeId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                            ' Audit values go into the base class's backing fields rather than
                            ' registered properties.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End With
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate under a TransactionScope; the merge procedure takes
    ''' both cases.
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
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of [Structure], Integer))

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The delete is logged with the id from the criteria before the delete procedure runs.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[ic].[deleteStructure]"
                    .Parameters.AddWithValue("@StructureId", criteria.Value)
                    .ExecuteNonQuery()

                End With
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate()

        Using cpm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' Only an existing structure being saved as inactive goes through
            ' InactiveDeleteRule.CanMakeRecordInactive, before the merge command is built. New or
            ' active records skip the check.
            If Not Me.IsNew AndAlso Not Me.Active Then InactiveDeleteRule.CanMakeRecordInactive(GetType([Structure]), Me.Id, True)

            Using cmd As SqlClient.SqlCommand = cpm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[ic].[mergeStructure]"

                    ' The id and last-modified time are InputOutput parameters: local Now goes in
                    ' as the timestamp, and the values the procedure leaves in both are read back
                    ' after execution.
                    Dim retParameterId As SqlClient.SqlParameter = .Parameters.AddWithValue("@StructureId", Me.Id)
                    retParameterId.Direction = ParameterDirection.InputOutput

                    Dim retParameterLastModifiedOn As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                    retParameterLastModifiedOn.Direction = ParameterDirection.InputOutput

                    With .Parameters
                        .AddWithValue("@StructureTypeId", Me.StructureType)
                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@ExtendedDescription", Me.ExtendedDescription)
                        .AddWithValue("@IsActive", Me.Active)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With


                    .ExecuteNonQuery()

                    ' The id and modification time are replaced with the values the procedure
                    ' returned, and the modifier is the current user.
                    LoadProperty(_IdProperty, DirectCast(retParameterId.Value, Integer))
                    _LastModifiedDateTime = DirectCast(retParameterLastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName

                    ' IsNew is still True during the insert call, so creation audit values copy
                    ' the modification values just set.
                    If Me.IsNew Then
                        Me._CreationDateTime = Me._LastModifiedDateTime
                        Me._CreatedBy = Me._LastModifiedBy
                    End If

                    ' The log action follows IsNew: Create for an insert and Update otherwise.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update))

                End With
            End Using
        End Using


    End Sub

#End Region

End Class
End Namespace
