' Holds one commission target for a sales representative: a target amount and a commission
' percentage, kept as a CSLA editable child object. A new object comes from Child_Create and gets
' a provisional id from GetNextId and zero values. A stored row is loaded by Child_Fetch from a
' reader that the parent list positions. On save, insert and update both run DoInsertUpdate
' against one merge procedure, using the parent id handed down from
' SalesRepresentativeCommissionList. The id the procedure returns replaces the provisional one, so
' the next save sends the stored key. Delete sends only the commission id.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager


Namespace Debtors

  ''' <summary>
  ''' Constructed only through DataPortal.CreateChild or FetchChild, because the constructor is
  ''' private.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeCommission
    Inherits CalvefenGeneralBusinessBase(Of SalesRepresentativeCommission)

#Region " Business Methods "

#Region " Properties & Methods "

    ''' <summary>
    ''' Holds the GetNextId placeholder until the first save, then the key returned by the merge
    ''' procedure.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Only Child_Fetch loads this value, so a newly created commission keeps 0 here; saving uses
    ''' the parent id argument, not this property.
    ''' </summary>
    Private Shared ReadOnly _SalesRepresentativeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentativeId)
    Public ReadOnly Property SalesRepresentativeId() As Integer
      Get
        Return GetProperty(_SalesRepresentativeIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TargetAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TargetAmount)
    ''' <summary>
    ''' The Range attribute limits the target to between 0 and 1,000,000,000.
    ''' </summary>
    <Range(0, 1000000000)> _
    Public Property TargetAmount() As Decimal
      Get
        Return GetProperty(_TargetAmountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_TargetAmountProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _CommissionPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CommissionPercentage)
    ''' <summary>
    ''' The Range attribute limits the percentage to between 0 and 100.
    ''' </summary>
    <Range(0, 100)> _
    Public Property CommissionPercentage() As Decimal
      Get
        Return GetProperty(_CommissionPercentageProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_CommissionPercentageProperty, value)
      End Set
    End Property
#End Region

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Turning off DisableIEditableObject's behaviour stops data binding from starting or
    ''' cancelling edit levels on this child through IEditableObject.
    ''' </summary>
    Private Sub New()
      ' prevent direct creation
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    '''   Gets a child <see cref="SalesRepresentativeCommission" /> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="SalesRepresentativeCommission" />.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesRepresentativeCommission
      ' The caller owns the reader and has already moved it to the row, so Child_Fetch reads only
      ' the current record.
      Return DataPortal.FetchChild(Of SalesRepresentativeCommission)(dr)
    End Function

    Friend Shared Function GetObject() As SalesRepresentativeCommission
      ' Runs Child_Create, which gives the new object its provisional id.
      Return DataPortal.CreateChild(Of SalesRepresentativeCommission)()
    End Function

#End Region

#Region " Data Access - Child "

    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, GetNextId())
      ' Nothing loaded into a Decimal property becomes 0, so a new commission starts with a target
      ' of 0 and a percentage of 0.
      LoadProperty(_TargetAmountProperty, Nothing)
      LoadProperty(_CommissionPercentageProperty, Nothing)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' These column names must match the SELECT list built in
      ' SalesRepresentativeCommissionList.Child_Fetch.
      LoadProperty(_IdProperty, edr.GetInteger("SalesRepresentativeCommissionId"))
      LoadProperty(_SalesRepresentativeIdProperty, edr.GetInteger("SalesRepresentativeId"))
      LoadProperty(_TargetAmountProperty, edr.GetDecimal("TargetAmount"))
      LoadProperty(_CommissionPercentageProperty, edr.GetDecimal("CommissionPercentage"))
    End Sub

    ''' <summary>
    ''' Insert and update share one path; the merge procedure receives the current id in both cases.
    ''' </summary>
    Private Sub Child_Insert(ByVal parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(ByVal parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Deletion is keyed by the commission id alone.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
      Using ctx = GetCompanyManager(ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[deleteSalesRepresentativeCommission]"
          cmd.Parameters.AddWithValue("@SalesRepresentativeCommissionId", ReadProperty(_IdProperty))
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub
    Private Sub DoInsertUpdate(ByVal ParentId As Integer)
      Using ctx = GetCompanyManager(ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[mergeSalesRepresentativeCommission]"
          ' InputOutput sends the current id in and lets the procedure send a key back through the
          ' same parameter.
          Dim OutputId As New SqlParameter("@SalesRepresentativeCommissionId", SqlDbType.Int)
          OutputId.Direction = ParameterDirection.InputOutput
          OutputId.Value = Id
          ' BypassPropertyChecks lets the getters below read the values without authorization or
          ' rule checks.
          Using BypassPropertyChecks
            cmd.Parameters.Add(OutputId)
            ' The parent id argument is sent instead of the SalesRepresentativeId property, so a
            ' new commission is linked to the representative being saved.
            cmd.Parameters.AddWithValue("@SalesRepresentativeId", ParentId)
            cmd.Parameters.AddWithValue("@TargetAmount", TargetAmount)
            cmd.Parameters.AddWithValue("@CommissionPercentage", CommissionPercentage)
            cmd.ExecuteNonQuery()
            ' Storing the returned key here means a later save sends the database id instead of
            ' the provisional one.
            LoadProperty(_IdProperty, Convert.ToInt32(OutputId.Value))
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
