' Defines an editable bulletin that belongs to a service model, with a code, description, active
' flag, optional activation date and remarks. Instances live as children of a
' ServiceModelBulletinList, and the uniqueness rule relies on that list to compare codes between
' siblings. Saving goes through the parent ServiceModel: inserts and updates share one merge
' stored procedure that returns the stored id, and deletes call a separate procedure. CloneAsNew
' resets a copy into a new, active bulletin with a fresh id so that it saves as another record.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Validation

Namespace Service
<Serializable>
Partial Public NotInheritable Class ServiceModelBulletin
    Inherits CalvefenGeneralBusinessBase(Of ServiceModelBulletin)
    Implements ICloneAsNew

#Region " Business Methods "
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Id has no public setter; it is set only inside this class, from GetNextId for new objects or
    ''' from the database after a fetch or save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    <Required, StringLength(25)>
    Public Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    <Required, StringLength(50)>
    Public Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public Property ActivationDate As Date?
        Get
            Return GetProperty(_ActivationDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_ActivationDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ActivationDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ActivationDate)

    Public Property Remarks As String
        Get
            Return GetProperty(_RemarksProperty)
        End Get
        Set(value As String)
            SetProperty(_RemarksProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)

    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
    End Sub
#End Region

#Region " Validation Rules "
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Runs the duplicate-code check whenever Code changes, with 5 passed as the rule priority.
        ValidationRules.AddRule(Of ServiceModelBulletin)(AddressOf CheckUniqueBulletin, _CodeProperty, 5)

    End Sub

    ''' <summary>
    ''' Scans every sibling in the parent list, and a match on Code with a different Id fails the
    ''' rule. The object also meets itself in the list, which passes because the Ids are equal. A
    ''' bulletin with no parent always passes. Codes are compared with =, so case sensitivity
    ''' follows the project's Option Compare setting.
    ''' </summary>
    Private Shared Function CheckUniqueBulletin(ByVal target As ServiceModelBulletin, ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.Parent Is Nothing Then Return True

        ' CType throws if the parent is any other kind of object, so bulletins must be parented
        ' only by a ServiceModelBulletinList.
        Dim parentList = CType(target.Parent, ServiceModelBulletinList)
        For Each detail In parentList
            If target.Code = detail.Code Then
                If target.Id <> detail.Id Then
                    e.Description = "A record with this value already exists"
                    Return False
                End If
            End If
        Next
        Return True
    End Function
#End Region

#Region " Factory Methods "
    Private Sub New()
        ' Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and CancelEdit
        ' calls do not snapshot or roll back this object.
        DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceModelBulletin
        Return DataPortal.FetchChild(Of ServiceModelBulletin)(edr)
    End Function
#End Region

#Region " Data Access Methods "
    Protected Overrides Sub Child_Create()
        ' New bulletins start active with an id from GetNextId, and DoInsertUpdate later replaces
        ' that id with the one returned by the database.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
        MyBase.Child_Create()
    End Sub

    Protected Sub Child_Fetch(edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("ServiceModelBulletinId"))
        LoadProperty(_CodeProperty, edr.GetString("Code"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))
        ' The activation date stays Nothing when the column is NULL.
        LoadProperty(_ActivationDateProperty, edr.GetNullableDateTime("ActivationDate"))
        LoadProperty(_RemarksProperty, edr.GetString("Remarks"))
    End Sub

    Protected Sub Child_Insert(parent As ServiceModel)
        DoInsertUpdate(parent)
    End Sub

    Protected Sub Child_Update(parent As ServiceModel)
        DoInsertUpdate(parent)
    End Sub

    Protected Sub Child_DeleteSelf(parent As ServiceModel)
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = CompanyManager.Connection.CreateCommand
                With command
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[sv].[deleteServiceModelBulletin]"
                    .Parameters.AddWithValue("@ServiceModelBulletinId", Me.Id)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Insert and update both call the merge procedure. The id goes in and comes back through an
    ''' InputOutput parameter, and the returned value is loaded into Id afterwards, so a newly
    ''' inserted row's database id replaces the temporary one.
    ''' </summary>
    Private Sub DoInsertUpdate(parent as ServiceModel)
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = CompanyManager.Connection.CreateCommand
                With command
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[sv].[mergeServiceModelBulletin]"
                    .Parameters.AddWithValue("@ServiceModelBulletinId", Me.Id).Direction = ParameterDirection.InputOutput
                    .Parameters.AddWithValue("@ServiceModelId", parent.Id)
                    .Parameters.AddWithValue("@Code", Me.Code)
                    .Parameters.AddWithValue("@Description", Me.Description)
                    .Parameters.AddWithValue("@IsActive", Me.Active)
                    ' A missing activation date is sent as DBNull, so the column is stored as
                    ' NULL. IIf evaluates both branches, which has no effect here because neither
                    ' branch has side effects.
                    .Parameters.AddWithValue("@ActivationDate", IIf(Me.ActivationDate.HasValue, Me.ActivationDate.GetValueOrDefault(), DBNull.Value))
                    .Parameters.AddWithValue("@Remarks", Me.Remarks)

                    .ExecuteNonQuery()
                    LoadProperty(_IdProperty, CInt(.Parameters("@ServiceModelBulletinId").Value))
                End With
            End Using
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' MarkNew makes the next save insert rather than update. The fresh id, active flag and cleared
    ''' activation date go through SetProperty, so the changes are tracked and the rules run again.
    ''' </summary>
    Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        SetProperty(_IdProperty, GetNextId())
        SetProperty(_ActiveProperty, True)
        SetProperty(Of Date?)(_ActivationDateProperty, Nothing)
    End Sub
End Class
End Namespace
