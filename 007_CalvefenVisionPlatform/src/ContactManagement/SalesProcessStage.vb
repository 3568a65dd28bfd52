' A CSLA child business object for one stage of a sales process, created or loaded by its parent
' SalesProcessStageList and saved through stored procedures under the parent's id. Its validation
' rules look at sibling stages in that parent list. A sort order of zero is replaced by the next
' number for the stage's type, and a clashing sort order pushes later same-type stages up by one.
' Duplicate sort orders within a type, and duplicate sales stages anywhere in the list, are
' reported as broken rules. After each insert or update, the id returned by the merge procedure
' replaces the local one.
Imports System.Data.SqlClient
Imports System.Transactions
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security

Namespace ContactManagement
  <Serializable()> Public Class SalesProcessStage
    Inherits CalvefenGeneralBusinessBase(Of SalesProcessStage)

#Region " Business Methods "

    ''' <summary>
    ''' Id has no setter and is written only by LoadProperty in Child_Create, Child_Fetch and
    ''' DoInsertUpdate.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Returns the unique identifier of the object (Primary Key)
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    <Required()>
    Public Property SalesStage() As Integer
      Get
        Return GetProperty(_SalesStageProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SalesStageProperty, value)
      End Set
    End Property
    Friend Shared _SalesStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesStage)

    <Required()>
    Public Property StageType() As StageType
      Get
        Return GetProperty(_StageTypeProperty)
      End Get
      Set(ByVal value As StageType)
        SetProperty(_StageTypeProperty, value)
      End Set
    End Property
    Friend Shared _StageTypeProperty As PropertyInfo(Of StageType) = RegisterProperty(Of StageType)(Function(c) c.StageType)

    <Required()>
    Public Property SortOrder() As Integer
      Get
        Return GetProperty(_SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SortOrderProperty, value)
      End Set
    End Property
    Friend Shared _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)

    <Required()>
    Public Property Processable() As Boolean
      Get
        Return GetProperty(_ProcessableProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ProcessableProperty, value)
      End Set
    End Property
    Friend Shared _ProcessableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Processable)

    <Range(0.0, 100.0)>
    Public Property Probability() As Decimal
      Get
        Return GetProperty(_ProbabilityProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ProbabilityProperty, value)
      End Set
    End Property
    Friend Shared _ProbabilityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Probability)

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()
      ' Both rules watch SortOrder and run in the order added. Renumbering makes room first, so
      ' uniqueness is judged after any clash has been resolved.
      ValidationRules.AddRule(Of SalesProcessStage)(AddressOf RenumberSortOrder, SalesProcessStage._SortOrderProperty)
      ValidationRules.AddRule(Of SalesProcessStage)(AddressOf UniqueSortOrder, SalesProcessStage._SortOrderProperty)
      ValidationRules.AddRule(Of SalesProcessStage)(AddressOf UniqueSalesStage, SalesProcessStage._SalesStageProperty)
    End Sub

    ''' <summary>
    ''' Always returns True, so it never breaks a rule; it only adjusts numbers, and does nothing
    ''' when the stage is not in a SalesProcessStageList. For a zero sort order, the target itself
    ''' is part of the same-type set. So with same-type siblings at 1, 2 and 3 it becomes 4, and
    ''' with no siblings of its type it becomes 0 + 1 = 1.
    ''' </summary>
    Private Shared Function RenumberSortOrder(target As SalesProcessStage, e As Csla.Validation.RuleArgs) As Boolean

      Dim parent As SalesProcessStageList = TryCast(target.Parent, SalesProcessStageList)

      If (Not parent Is Nothing) Then

        If target.SortOrder = 0 Then
          target.SortOrder = parent.Where(Function(obj) obj.StageType = target.StageType).Max(Function(obj) obj.SortOrder) + 1
        Else

          ' The clash count takes stages of every type, including the target, so it exceeds one as
          ' soon as another stage shares the value.
          If parent.Where(Function(obj) obj.SortOrder = target.SortOrder).Count > 1 Then
            ' Shifts every other same-type stage at or above the new value. For example, with
            ' stages at 1, 2 and 3 and the target set to 2, the old 2 becomes 3 and the old 3
            ' becomes 4.
            For Each stage In parent.Where(Function(obj) obj.StageType = target.StageType AndAlso obj.Id <> target.Id AndAlso obj.SortOrder >= target.SortOrder)
              ' Bypassing property checks keeps each sibling's own SortOrder rules from running on
              ' this change. MarkDirty(True) flags the sibling for saving without raising change
              ' events.
              Using (stage.BypassPropertyChecks)
                stage.SortOrder += 1
                stage.MarkDirty(True)
              End Using
            Next
          End If
        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Stages are told apart by Id rather than by reference, so an unsaved stage needs an id
    ''' different from its siblings' ids. GetNextId in Child_Create provides that id.
    ''' </summary>
    Private Shared Function UniqueSortOrder(target As SalesProcessStage, e As Csla.Validation.RuleArgs) As Boolean

      Dim parent As SalesProcessStageList = TryCast(target.Parent, SalesProcessStageList)

      If (Not parent Is Nothing) Then

        If (parent.FirstOrDefault(Function(p) p.StageType = target.StageType AndAlso p.SortOrder.Equals(target.SortOrder) AndAlso Not p.Id.Equals(target.Id))) IsNot Nothing Then
          e.Description = "Duplicate sort order is not allowed"
          Return False
        End If

      End If

      Return True

    End Function

    ''' <summary>
    ''' Unlike sort order, a sales stage must be unique across the whole list, whatever its stage
    ''' type.
    ''' </summary>
    Private Shared Function UniqueSalesStage(target As SalesProcessStage, e As Csla.Validation.RuleArgs) As Boolean

      Dim parent As SalesProcessStageList = TryCast(target.Parent, SalesProcessStageList)

      If (Not parent Is Nothing) Then

        If (parent.FirstOrDefault(Function(p) p.SalesStage.Equals(target.SalesStage) AndAlso Not p.Id.Equals(target.Id))) IsNot Nothing Then
          e.Description = "A sales stage can be used only once per sales process"
          Return False
        End If

      End If

      Return True

    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      MyBase.New()
      ' Turns off CSLA's IEditableObject handling, so data binding does not drive
      ' BeginEdit/CancelEdit on this child.
      DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Expects a reader already positioned on a row; FetchChild runs Child_Fetch with it and marks
    ''' the result as an existing child.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SalesProcessStage
      Return DataPortal.FetchChild(Of SalesProcessStage)(edr)
    End Function

    Friend Shared Function GetObject() As SalesProcessStage
      ' CreateChild runs Child_Create and marks the result as a new child.
      Return DataPortal.CreateChild(Of SalesProcessStage)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' LoadProperty sets values without running rules. SortOrder is left at 0, the value that
    ''' RenumberSortOrder treats as unassigned.
    ''' </summary>
    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_StageTypeProperty, StageType.Lead)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      LoadProperty(_IdProperty, edr.GetInteger("SalesProcessStageId"))
      LoadProperty(_SalesStageProperty, edr.GetInteger("SalesStageId"))
      ' StageTypeId is stored as an integer and converted back to the StageType enum;
      ' DoInsertUpdate writes it with Convert.ToInt32.
      LoadProperty(_StageTypeProperty, edr.GetEnum(Of StageType)("StageTypeId"))
      LoadProperty(_SortOrderProperty, edr.GetInteger("SortOrder"))
      LoadProperty(_ProcessableProperty, edr.GetBoolean("Processable"))
      LoadProperty(_ProbabilityProperty, edr.GetDecimal("Probability"))
    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure, which receives the current id either way.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_Update(ByVal parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal ParentId As Integer)
      ' The stage row is deleted by its own id.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[deleteSalesProcessStage]"
          cmd.Parameters.AddWithValue("@SalesProcessStageId", ReadProperty(_IdProperty))
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal ParentId As Integer)
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[mergeSalesProcessStage]"

          ' InputOutput sends the current id, which may be a locally generated one, and reads back
          ' the id the procedure leaves in the parameter.
          Dim returnValue As New SqlParameter("@SalesProcessStageId", SqlDbType.Int)
          returnValue.Direction = ParameterDirection.InputOutput
          returnValue.Value = Id
          cmd.Parameters.Add(returnValue)

          cmd.Parameters.AddWithValue("@SalesProcessId", ParentId)
          cmd.Parameters.AddWithValue("@SalesStageId", SalesStage)
          cmd.Parameters.AddWithValue("@StageTypeId", Convert.ToInt32(StageType))
          cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
          cmd.Parameters.AddWithValue("@Processable", Processable)
          cmd.Parameters.AddWithValue("@Probability", Probability)

          cmd.ExecuteNonQuery()
          ' Replacing Id here makes a newly inserted stage carry its database id in later saves
          ' and uniqueness checks.
          LoadProperty(_IdProperty, Convert.ToInt32(returnValue.Value))

        End Using
      End Using
    End Sub

#End Region

  End Class
End Namespace
