' Defines an editable business object for a product structure: a code, a description, an active
' flag and a level that is tied to a child list of segments. The segment list is loaded lazily by
' Id, and its size is kept equal to Level. On create or fetch, Level is set from the segment
' count. When Level is edited, a business rule adds or removes segments until the two match.
' Saving runs a merge stored procedure inside a transaction scope, reads back the Id and
' modification time, saves the segments and writes an application log entry. Once products
' reference the structure, its level can no longer be changed.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin

Namespace Inventory
<Serializable()>
Public NotInheritable Class ProductStructure
Inherits CalvefenBusinessBase(Of ProductStructure)
Implements ILockableObject

#Region "Readonly properties"
Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
''' <summary>
''' Level is never read from or written to the database; it is always taken from the number of
''' segments.
''' </summary>
Private Shared ReadOnly _LevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Level)
Private Shared ReadOnly _ProductStructureSegmentsProperty As PropertyInfo(Of ProductStructureSegmentList) = RegisterProperty(Of ProductStructureSegmentList)(Function(c) c.ProductStructureSegments)

#End Region

#Region "Overrides"
Public Overrides ReadOnly Property Id As Integer
    Get
        Return GetProperty(_IdProperty)
    End Get
End Property


<Required(), StringLength(25)>
Public Property Code() As String
    Get
        Return GetProperty(_CodeProperty)
    End Get
    Set(ByVal value As String)
        SetProperty(_CodeProperty, value)
    End Set
End Property

<Required(), StringLength(50)>
Public Property Description() As String
    Get
        Return GetProperty(_DescriptionProperty)
    End Get
    Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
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

Public Property Level() As Integer
    Get
        Return GetProperty(_LevelProperty)
    End Get
    Set(ByVal value As Integer)
        SetProperty(_LevelProperty, value)
    End Set
End Property

Public ReadOnly Property ProductStructureSegments As ProductStructureSegmentList
    Get
        ' The segments are fetched on first access using the current Id, so Id must already be
        ' loaded before this getter is first read.
        If (Not FieldManager.FieldExists(_ProductStructureSegmentsProperty)) Then

            LoadProperty(_ProductStructureSegmentsProperty, Inventory.ProductStructureSegmentList.GetList(Me.Id))
        End If
        Return GetProperty(_ProductStructureSegmentsProperty)
    End Get
End Property

Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

    ' The level is locked once structured products point at this structure, because adding or
    ' removing segments would no longer fit those products.
    If propertyName.Equals(_LevelProperty.Name) Then
        Return Not ProductStructureUsed()
    End If

    Return MyBase.CanWriteProperty(propertyName)
End Function


Friend Function ProductStructureUsed() As Boolean
    ' In Visual Basic, a Static local in an instance method is kept per object. Only a true result
    ' is cached. A false result queries the database again on each call, so a later reference is
    ' still detected.
    Static _used As Boolean = False
    ' A new object cannot be referenced yet, so it returns False without touching the database.
    If Me.IsNew OrElse _used Then Return _used

    _used = ScalarCommand.RecordExists(String.Format("SELECT TOP 1 {1} FROM {0} WHERE {1} = @ProductStructureId", "[ic].[StructuredProduct]", "ProductStructureId"), "@ProductStructureId", Me.Id)

    Return _used

End Function

Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
    MyBase.OnChildChanged(e)

    ' Any change to a child rechecks the rules of every segment, since a segment's validity may
    ' depend on its siblings. It then reports the segment property as changed, which marks this
    ' parent dirty.
    If e.ChildObject IsNot Nothing AndAlso ProductStructureSegments IsNot Nothing Then
        ProductStructureSegments.ToList().ForEach(Sub(obj) obj.CheckRules())
        PropertyHasChanged(_ProductStructureSegmentsProperty.Name)
    End If
End Sub

Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()

    ' ValidLevel has the lower priority number, so the range is checked before HandleLevel resizes
    ' the segment list.
    ValidationRules.AddRule(AddressOf ValidLevel, _LevelProperty, 0)
    ValidationRules.AddRule(AddressOf HandleLevel, _LevelProperty, 5)

    ' Code must be unique among rows of the product structure table.
    ValidationRules.AddRule(Of Object, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[ic].[ProductStructure]", "Code", "ProductStructureId", Nothing), 5)
End Sub

Private Shared Function ValidLevel(target As ProductStructure, e As RuleArgs) As Boolean
    If target.Level < 1 Then
        e.Description = "Product structure level must be greater than zero"
        Return False
    End If

    ' Levels from 6 to 20 are allowed only with the licensed feature. Level 21 fails here without
    ' that license, and fails at the next check with it.
    If target.Level > 5 AndAlso Not Vision.Platform.Licensing.LicenseRights.FeatureRights.HasHighLevelStructures Then
        e.Description = "Product structure levele cannot be greater than 5 unless high level structures feature is licensed."
        Return False
    End If

    If target.Level > 20 Then
        e.Description = "Product structures cannot be greater than 20"
        Return False
    End If

    Return True
End Function


''' <summary>
''' Recursively adds or removes the last segment, one at a time, until the count equals Level. For
''' example, Level 3 with 1 segment adds two segments, and Level 1 with 3 segments removes two. A
''' level of zero or less leaves the list unchanged. The function always returns True, so it never
''' reports an error itself.
''' </summary>
Private Shared Function HandleLevel(target As ProductStructure, e As RuleArgs) As Boolean

    If target.Level > 0 Then
        If target.Level < target.ProductStructureSegments.Count Then
            target.ProductStructureSegments.Remove(target.ProductStructureSegments.Last)
            HandleLevel(target, e)
        ElseIf target.Level > target.ProductStructureSegments.Count Then
            target.ProductStructureSegments.AddNew()
            HandleLevel(target, e)
        End If
    End If

    Return True
End Function


#End Region

    Private Sub New()
        ' require use of factory methods
    End Sub

#Region "DataPortal"

    Protected Overrides Sub DataPortal_Create()

        ' The Id comes from GetNextId before the segment list is first touched, so the lazy getter
        ' loads segments for that Id.
        LoadProperty(_IdProperty, GetNextId())

        ' A new structure starts with one segment, so Level becomes 1.
        ProductStructureSegments.AddNew()
        'sync product structure level and child collection 
        LoadProperty(_LevelProperty, ProductStructureSegments.Count)
        LoadProperty(Inventory.ProductStructure._ActiveProperty, True)

        MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductStructure, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductStructureId", "[ic].[ProductStructure]", "ProductStructureId")
                cmd.Parameters.AddWithValue("@ProductStructureId", criteria.Value)

                Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' A missing row raises DoesNotExistException instead of returning an empty
                    ' object.
                    If Not reader.Read Then
                        Throw New Core.Exception.DoesNotExistException(GetType(ProductStructure))
                    End If

                    With reader
                        LoadProperty(_IdProperty, .GetInteger("ProductStructureId"))

                        LoadProperty(_CodeProperty, .GetString("Code"))
                        LoadProperty(_DescriptionProperty, .GetString("Description"))

                        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                    End With
                End Using

                'sync product structure level and child collection 
                LoadProperty(_LevelProperty, ProductStructureSegments.Count)

            End Using
        End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        ' Every segment is marked dirty so that UpdateChildren writes all of them, not only the
        ' ones that were edited.
        ProductStructureSegments.ToList.ForEach(Sub(obj)
                                                    If Not obj.IsDirty Then obj.MarkAsDirty()
                                                End Sub)
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ProductStructure, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The log entry is written before the delete procedure runs, inside the same
            ' transaction.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[deleteProductStructure]"
                cmd.Parameters.AddWithValue("@ProductStructureId", criteria.Value)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate()

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' Deactivating an existing record first goes through InactiveDeleteRule. New records
            ' and active records skip this check.
            If (Not IsNew AndAlso Not Active) Then
                InactiveDeleteRule.CanMakeRecordInactive(GetType(ProductStructure), Me.Id, True)
            End If

            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeProductStructure]"

                ' information for creation of log
                Dim op As Enumerations.ApplicationLogAction

                ' Id and LastModifiedOn are InputOutput parameters. The procedure returns the
                ' stored Id, which a new record does not have yet, and the time it recorded.
                Dim pId = cmd.Parameters.AddWithValue("@ProductStructureId", Me.Id)
                pId.Direction = ParameterDirection.InputOutput

                Dim modifiedTime = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                modifiedTime.Direction = ParameterDirection.InputOutput

                With cmd.Parameters
                    .AddWithValue("@Code", Code)
                    .AddWithValue("@Description", Description)
                    .AddWithValue("@IsActive", Active)

                    .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                End With

                cmd.ExecuteNonQuery()

                ' The returned Id is loaded before UpdateChildren, so the segments are saved
                ' against the parent's stored Id.
                LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                _LastModifiedDateTime = DirectCast(modifiedTime.Value, Date)
                _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName

                ' IsNew is still True at this point for an insert, so the creation fields are
                ' copied from the modification values.
                If IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                ' for objects with child collections - the update the collection
                FieldManager.UpdateChildren(Me)

                ' The log action is chosen from IsNew after the children are saved. The same check
                ' that set the creation fields also picks Insert or Update here.
                op = If(IsNew, Enumerations.ApplicationLogAction.Insert, Enumerations.ApplicationLogAction.Update)

                ApplicationLog.WriteEntry(Id, Me.GetType, op)
            End Using
        End Using

    End Sub

#End Region


#Region "Interface Implementations"
    ''' <summary>
    ''' This private implementation exposes Description and Id to the locking contract without
    ''' adding public members.
    ''' </summary>
    Private ReadOnly Property ilockDescription() As String Implements ILockableObject.Description
        Get
            Return Me.Description()
        End Get
    End Property

    Private ReadOnly Property ilockId() As Integer Implements ILockableObject.Id
        Get
            Return Id
        End Get
    End Property
#End Region

End Class
End Namespace
