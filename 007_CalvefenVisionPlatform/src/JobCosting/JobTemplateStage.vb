' Editable child that holds one stage attached to a job template, with the stage reference and a
' blocked flag. Instances come only from the shared factories, which go through the CSLA data
' portal to the Child_ methods. The owning JobTemplate later runs Child_Insert, Child_Update or
' Child_DeleteSelf and passes itself, so its Id is saved with the row. Two rules guard StageId.
' ValidStage checks the referenced stage, and UniqueStage checks siblings in the containing
' JobTemplateStageList, so duplicates are caught only while the item sits in that list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class JobTemplateStage

        Inherits CalvefenGeneralBusinessBase(Of JobTemplateStage)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Callers can only read Id. Child_Create, Child_Fetch or the output parameter after a save
        ''' set it.
        ''' </summary>
        Private Shared ReadOnly _
         _IdProperty As PropertyInfo(Of Integer) = _
         RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Maintains metadata about Id.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _
         _StageIdProperty As PropertyInfo(Of Integer) = _
         RegisterProperty(Of Integer)(Function(c) c.StageId)
        ''' <summary>
        ''' Maintains metadata about StageId.
        ''' </summary>
        Public Property StageId() As Integer
            Get
                Return GetProperty(_StageIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StageIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _
           _BlockedProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.Blocked)

        Public Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BlockedProperty, value)
            End Set
        End Property

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Both rules are attached to StageId, so setting StageId through SetProperty reruns
            ' them.
            ValidationRules.AddRule(Of JobTemplateStage)(AddressOf ValidStage, _StageIdProperty)
            ValidationRules.AddRule(Of JobTemplateStage)(AddressOf UniqueStage, _StageIdProperty)
        End Sub

        ''' <summary>
        ''' Looks up the stage by StageId and checks three conditions in order, stopping at the
        ''' first failure. A non-positive Id is reported as a missing stage, and then IsValid and
        ''' Active must both be true.
        ''' </summary>
        Private Shared Function ValidStage(target As JobTemplateStage, e As Csla.Validation.RuleArgs) As Boolean

            Dim stage = StageDetailInfo.GetObject(target.StageId)

            If stage.Id <= 0 Then

                e.Description = "a stage is required"
                Return False

            ElseIf stage.IsValid = False Then

                e.Description = "Stage does not exist"
                Return False

            ElseIf stage.Active = False Then

                e.Description = "Stage must be active"
                Return False

            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Fails when another item in the parent list has the same StageId but a different Id.
        ''' Comparing Id keeps the item from matching itself. For example, items with Id 1 and Id 2
        ''' that both have StageId 5 each find the other, so both fail. With no parent list the rule
        ''' passes.
        ''' </summary>
        Private Shared Function UniqueStage(target As JobTemplateStage, e As Csla.Validation.RuleArgs) As Boolean

            Dim parent = TryCast(target.Parent, JobTemplateStageList)
            If parent IsNot Nothing Then

                If (From p In parent
                    Where p.StageId.Equals(target.StageId) AndAlso
                          Not p.Id.Equals(target.Id)).FirstOrDefault Is Nothing = False Then

                    e.Description = "Duplicate stages are not allowed"
                    Return False

                End If

            End If

            Return True

        End Function


#End Region ' Business Properties and Methods 

#Region " Shared Factory Methods "
        Private Sub New()

            ' Turns off IEditableObject handling, so data binding does not begin, cancel or apply
            ' edit levels on this child by itself.
            DisableIEditableObject = True

        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobTemplateStage

            Return DataPortal.FetchChild(Of JobTemplateStage)(dr)

        End Function

        Friend Shared Function NewObject() As JobTemplateStage

            Return DataPortal.CreateChild(Of JobTemplateStage)()

        End Function

#End Region ' Shared Factory Methods 

#Region " Data Access Methods "
        Protected Overrides Sub Child_Create()

            ' Gives the new item an Id before the base create logic runs, because UniqueStage uses
            ' each item's Id to leave the item itself out of the duplicate search.
            LoadProperty(_IdProperty, GetNextId())
            MyBase.Child_Create()

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' The row's JobTemplateStageId column becomes Id. The caller must already have the
                ' reader on a row.
                LoadProperty(_IdProperty, .GetInteger("JobTemplateStageId"))
                LoadProperty(_StageIdProperty, .GetInteger("StageId"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))

            End With
        End Sub
        ''' <summary>
        ''' Inserts a new <see cref="JobTemplateStage" /> object in the database.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As JobTemplate)
            ' Insert and update both go through DoInsertUpdate to the same merge procedure.
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Updates in the database all changes made to the <see cref="JobTemplateStage" /> object.
        ''' </summary>
        Private Sub Child_Update(parent As JobTemplate)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Self deletes the <see cref="JobTemplateStage" /> object from database.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As JobTemplate)
            ' Deletes by this item's Id alone. The parent argument is not used here.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobTemplateStage]"
                    With cmd
                        .Parameters.AddWithValue("@JobTemplateStageId", Me.Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(parent As JobTemplate)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobTemplateStage]"

                    ' InputOutput lets the procedure return the stored row's Id. That Id is loaded
                    ' back into Id after execution and replaces the value assigned on create.
                    Dim arg As SqlClient.SqlParameter = New SqlClient.SqlParameter("@JobTemplateStageId", SqlDbType.Int)
                    arg.Direction = ParameterDirection.InputOutput
                    arg.Value = Me.Id


                    ' BypassPropertyChecks lets the property reads below skip per-property
                    ' authorization checks while the values are sent out.
                    Using BypassPropertyChecks


                        With cmd
                            .Parameters.Add(arg)
                            ' JobTemplateId comes from the owning template, so the parent must
                            ' have its Id before its children are saved.
                            .Parameters.AddWithValue("@JobTemplateId", parent.Id)
                            .Parameters.AddWithValue("@StageId", Me.StageId)
                            .Parameters.AddWithValue("@Blocked", Me.Blocked)

                            .ExecuteNonQuery()
                            LoadProperty(_IdProperty, Convert.ToInt32(arg.Value))

                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region ' Data Access Methods 

    End Class

End Namespace
