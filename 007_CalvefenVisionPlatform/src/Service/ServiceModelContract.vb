' Represents one contract attached to a service model as a CSLA child object, holding a contract
' Id and a month count. Instances are created or fetched through the data portal child methods.
' They are saved through Child_Insert, Child_Update or Child_DeleteSelf, each of which receives
' the owning service model's Id. Validation looks up cached contract details and reports an
' invalid, inactive, expired or not-yet-started contract at different severities.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core.BusinessRule.Severity

Namespace Service

  <Serializable()> Public NotInheritable Class ServiceModelContract
    Inherits CalvefenGeneralBusinessBase(Of ServiceModelContract)
    Implements ICloneAsNew

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceModelContract) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceModelContract) c.Contract)
    <Required()>
    Public Property Contract() As Integer
      Get
        Return GetProperty(_ContractProperty)
      End Get
      Set(value As Integer)
        SetProperty(_ContractProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _MonthsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceModelContract) c.Months)
    ''' <summary>
    ''' Months must lie between 0 and 100000; new children start at 0.
    ''' </summary>
    <Range(0, 100000)>
    Public Property Months() As Integer
      Get
        Return GetProperty(_MonthsProperty)
      End Get
      Set(value As Integer)
        SetProperty(_MonthsProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ContractDetailsProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c As ServiceModelContract) c.ContractDetails)
    ''' <summary>
    ''' The details are held in a private field and reloaded from DetailInfoCache whenever the held
    ''' details' Id no longer equals Contract. For example, after Contract changes from 7 to 9, the
    ''' stored Id 7 differs from 9, so the next access fetches details for 9.
    ''' </summary>
    Private ReadOnly Property ContractDetails As ContractDetailInfo
      Get
        If Not Me.FieldManager.FieldExists(_ContractDetailsProperty) OrElse _
           ReadProperty(_ContractDetailsProperty).Id <> Contract Then
          LoadProperty(_ContractDetailsProperty, DetailInfoCache.GetCache.GetObject(Of ContractDetailInfo)(Contract))
        End If
        Return GetProperty(_ContractDetailsProperty)
      End Get
    End Property

#End Region

#Region " Implement ICloneAsNew "

    ''' <summary>
    ''' Marks the child new with a fresh Id while keeping Contract and Months, so the next save
    ''' inserts a copy. LoadProperty sets the Id without change notification.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      MarkNew()
      LoadProperty(_IdProperty, GetNextId())
    End Sub

#End Region

#Region " Other Overrides "

    ''' <summary>
    ''' Defers entirely to the base class and adds no rule of its own.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' The rule is attached to the Contract property.
      ValidationRules.AddRule(Of ServiceModelContract)(AddressOf ValidContract, _ContractProperty, 0)
    End Sub

    ''' <summary>
    ''' The checks stop at the first failure: invalid details give an error at default severity,
    ''' inactive gives a warning, and date problems give information. Dates are compared with the
    ''' system date from UserDefaultManager, and a missing start or end date skips that check. For
    ''' example, an end date earlier than the system date returns False with the "greater than"
    ''' message.
    ''' </summary>
    Private Shared Function ValidContract(target As ServiceModelContract, e As Csla.Validation.RuleArgs) As Boolean
      If Not target.ContractDetails.IsValid Then
        e.Description = "Contract is invalid."
        Return False
      ElseIf Not target.ContractDetails.Active Then
        e.Severity = Csla.Validation.RuleSeverity.Warning
        e.Description = "Contract is inactive."
        Return False
      Else
        If target.ContractDetails.EndDate.HasValue Then
          If UserDefaultManager.GetManager.CM.SystemDate > target.ContractDetails.EndDate.Value Then
            e.Severity = Csla.Validation.RuleSeverity.Information
            e.Description = "The current system date is greater than the contract end date."
            Return False
          End If
        End If

        If target.ContractDetails.StartDate.HasValue Then
          If UserDefaultManager.GetManager.CM.SystemDate < target.ContractDetails.StartDate.Value Then
            e.Severity = Csla.Validation.RuleSeverity.Information
            e.Description = "The current system date is less than the contract start date."
            Return False
          End If
        End If

        Return True
      End If
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ServiceModelContract
      Return DataPortal.FetchChild(Of ServiceModelContract)(dr)
    End Function

    Friend Shared Function GetObject() As ServiceModelContract
      Return DataPortal.CreateChild(Of ServiceModelContract)()
    End Function

    Private Sub Child_Create()
      ' The Id from GetNextId stays provisional until the merge procedure returns the stored one.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_MonthsProperty, 0)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ServiceModelContractId"))
        LoadProperty(_MonthsProperty, .GetInteger("Months"))
        LoadProperty(_ContractProperty, .GetInteger("ContractId"))

        ' Rules are checked right after loading so the broken-rule state reflects the stored
        ' contract at once.
        CheckRules()
      End With
    End Sub

    Private Sub Child_Insert(parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Only the child's own Id is sent; ParentId is not used.
    ''' </summary>
    Private Sub Child_DeleteSelf(ParentId As Integer)
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[deleteServiceModelContract]"
          cmd.Parameters.AddWithValue("@ServiceModelContractId", ReadProperty(_IdProperty))
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(ParentId As Integer)
      Using ConnectionMGR = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ConnectionMGR.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[mergeServiceModelContract]"

          ' The existing or provisional Id goes in, and the stored Id comes back and is converted
          ' with Convert.ToInt32 after execution.
          Dim IdParam As New SqlClient.SqlParameter("@ServiceModelContractId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}

          ' BypassPropertyChecks lets the property reads below skip the usual per-property
          ' authorization checks while saving.
          Using BypassPropertyChecks()
            With cmd
              .Parameters.Add(IdParam)
              .Parameters.AddWithValue("@ServiceModelId", ParentId)
              .Parameters.AddWithValue("@Months", Months)
              .Parameters.AddWithValue("@ContractId", Contract)

              .ExecuteNonQuery()
              LoadProperty(_IdProperty, Convert.ToInt32(IdParam.Value))
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class


End Namespace
