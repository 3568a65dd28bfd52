' Holds one editable stage entry of a job, kept as a child in a JobStageList and saved with its
' parent Job. New entries get a local id from GetNextId. Insert and update both call the merge
' procedure, which writes the stored id back through an input-output parameter, while delete calls
' its own procedure. Validation on StageId checks that the stage exists and is active, and that no
' other entry in the same list uses that stage.
Imports Csla

Namespace JobCosting
<Serializable()> _
Public NotInheritable Class JobStage
    Inherits Core.CalvefenGeneralBusinessBase(Of JobStage)
    Implements Core.ICloneAsNew

#Region " Properties "

    ''' <summary>
    ''' For a new entry this holds the local id from GetNextId until the merge procedure returns the
    ''' stored id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StageIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageId)
    Public Property StageId() As Integer
        Get
            Return GetProperty(_StageIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_StageIdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
    Public Property Blocked() As Boolean
        Get
            Return GetProperty(_BlockedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_BlockedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Marks the copy new so its next save goes to Child_Insert. It also gives the copy a fresh id,
    ''' because UniqueStage skips entries with the same Id and would otherwise treat the copy as the
    ''' original.
    ''' </summary>
    Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
        MarkNew()
        SetProperty(_IdProperty, GetNextId)
    End Sub

#End Region

#Region " Validation "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Both rules are attached to StageId, so they run when StageId is set.
        ValidationRules.AddRule(AddressOf ValidStage, _StageIdProperty)
        ValidationRules.AddRule(AddressOf UniqueStage, _StageIdProperty)

    End Sub

    Private Shared Function ValidStage(ByVal target As JobStage, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' The checks run in order: Id not above zero, then IsValid, then Active. The first that
        ' fails sets the message.
        Dim stage As StageDetailInfo = StageDetailInfo.GetObject(target.StageId)

        If stage.Id <= 0 Then
            e.Description = "a stage is required"
            Return False
        ElseIf Not stage.IsValid Then
            e.Description = "Stage does not exist"
            Return False
        ElseIf Not stage.Active Then
            e.Description = "Stage must be active"
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function UniqueStage(ByVal target As JobStage, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' An entry that is not inside a JobStageList has no siblings to compare, so the rule
        ' passes.
        Dim stageList As JobStageList = TryCast(target.Parent, JobStageList)
        If stageList IsNot Nothing Then

            ' Entries are matched on StageId, and the entry itself is excluded by Id. For example,
            ' two entries with StageId 5 and different Ids fail the rule.
            Dim match As JobStage = _
                    (From p As JobStage In stageList _
                     Where p.StageId.Equals(target.StageId) _
                     AndAlso Not p.Id.Equals(target.Id)).FirstOrDefault

            If match IsNot Nothing Then
                e.Description = "Duplicate stages are not allowed"
                Return False
            End If
        End If

        Return True
    End Function

#End Region

#Region " Creation "

    Private Sub New()
        Me.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' The reader is already positioned on a row by JobStageList.Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As JobStage
        Return DataPortal.FetchChild(Of JobStage)(dr)
    End Function

    Friend Shared Function NewObject() As JobStage
        Return DataPortal.CreateChild(Of JobStage)()
    End Function

    Protected Overrides Sub Child_Create()
        ' The id is set before the base creation logic runs.
        LoadProperty(_IdProperty, GetNextId)

        MyBase.Child_Create()
    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        With edr

            LoadProperty(_IdProperty, .GetInteger("JobStageId"))
            LoadProperty(_StageIdProperty, .GetInteger("StageId"))
            LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
        End With
    End Sub

    ''' <summary>
    ''' Insert and update share one path because the merge procedure handles both.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As Job)
        DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As Job)
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Deletes by the current Id, which is the stored id once the entry has been saved or fetched.
    ''' </summary>
    Private Overloads Sub Child_DeleteSelf(ByVal parent As Job)
        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[jc].[deleteJobStage]"

                    With .Parameters
                        .AddWithValue("@JobStageId", Id)
                    End With

                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Job)

        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[jc].[mergeJobStage]"

                    ' InputOutput sends the current id, which is local for a new entry, and
                    ' receives the id the procedure stores.
                    Dim pId As New SqlClient.SqlParameter("@JobStageId", SqlDbType.Int)
                    pId.Direction = ParameterDirection.InputOutput
                    pId.Value = Id

                    ' Lets the property reads below skip authorization and rule processing.
                    Using BypassPropertyChecks
                        .Parameters.Add(pId)

                        .Parameters.AddWithValue("@JobId", parent.Id)
                        .Parameters.AddWithValue("@StageId", StageId)
                        .Parameters.AddWithValue("@Blocked", Blocked)

                        .ExecuteNonQuery()

                        ' Replacing the local id with the returned one makes later updates and
                        ' deletes target the stored row.
                        LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))

                    End Using


                End With
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
