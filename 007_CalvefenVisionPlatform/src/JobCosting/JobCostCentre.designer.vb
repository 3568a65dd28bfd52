Option Strict On
Option Explicit On

Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient

Namespace JobCosting

  <Serializable()> _
  Partial Public NotInheritable Class JobCostCentre
    Inherits CalvefenGeneralBusinessBase(Of JobCostCentre)
    Implements ICloneAsNew

#Region "Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CostCentreIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreId)
    <Vision.Platform.Validation.Required()>
    Public Property CostCentreId() As Integer
      Get
        Return GetProperty(_CostCentreIdProperty)
      End Get
      Set(value As Integer)
        SetProperty(_CostCentreIdProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
    Public Property Blocked() As Boolean
      Get
        Return GetProperty(_BlockedProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_BlockedProperty, value)
      End Set
    End Property

    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      MarkNew()
      LoadProperty(_IdProperty, GetNextId)
    End Sub

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidCostCentre, _CostCentreIdProperty)
      ValidationRules.AddRule(Of JobCostCentre)(AddressOf UniqueCostCentre, _CostCentreIdProperty)
    End Sub

    Private Shared Function UniqueCostCentre(target As JobCostCentre, e As RuleArgs) As Boolean
      Dim cc = TryCast(target.Parent, JobCostCentreList)
      If cc IsNot Nothing Then
        If cc.FirstOrDefault(Function(p) p.CostCentreId = target.CostCentreId AndAlso Not p.Id.Equals(target.Id)) IsNot Nothing Then
          e.Description = "Duplicate cost centres are not allowed"
          Return False
        End If
      End If
      Return True
    End Function

#End Region

#Region "Methods"

    Private Sub New()
      ' Require use of factory methods
      DisableIEditableObject = True
    End Sub

    Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobCostCentre
      Return DataPortal.FetchChild(Of JobCostCentre)(dr)
    End Function

    Friend Overloads Shared Function NewObject() As JobCostCentre

      Return DataPortal.CreateChild(Of JobCostCentre)()

    End Function

#End Region

#Region " Data Access "

    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, GetNextId)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("JobCostCentreId"))
        LoadProperty(_CostCentreIdProperty, .GetInteger("CostCentreId"))
        LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
      End With
    End Sub

    Private Sub Child_Insert(parent As Job)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(parent As Job)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(parent As Job)
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[jc].[deleteJobCostCentre]"
          With cmd
            .Parameters.AddWithValue("@JobCostCentreId", Me.Id)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(parent As Job)
      Dim cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
      Try
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[jc].[mergeJobCostCentre]"
          With cmd
            Dim paramId = New SqlParameter("@JobCostCentreId", SqlDbType.Int)
            With paramId
              .Direction = ParameterDirection.InputOutput
              .Value = Me.Id
            End With
            Using BypassPropertyChecks
              With cmd
                .Parameters.Add(paramId)

                .Parameters.AddWithValue("@JobId", parent.Id)
                .Parameters.AddWithValue("@CostCentreId", CostCentreId)
                .Parameters.AddWithValue("@Blocked", Blocked)

                .ExecuteNonQuery()

                LoadProperty(_IdProperty, CInt(paramId.Value))
              End With
            End Using
          End With
        End Using
      Finally
        If cn IsNot Nothing Then cn.Dispose()
      End Try
    End Sub

#End Region

  End Class

End Namespace
