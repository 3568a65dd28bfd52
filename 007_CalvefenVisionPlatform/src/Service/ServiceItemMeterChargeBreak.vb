' Models one quantity break in a service item meter's charge schedule as an editable child object,
' and also as a read-only detail row. Editable breaks sit in a ServiceItemMeterChargeBreakList
' whose RootParent is a ServiceItemMeter. That meter's UseMeterChargeBreaks flag and its meter
' details decide whether a break can be edited and whether the quantity rules apply. The editable
' object stores no sort order of its own; it works it out from its list position and sends it to
' the merge procedure on save. When the owning list reports IsFromMeter, insert, update and delete
' all throw instead of touching the database.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

  <Serializable()> _
  Public NotInheritable Class ServiceItemMeterChargeBreak
    Inherits CalvefenGeneralBusinessBase(Of ServiceItemMeterChargeBreak)
    Implements ICloneAsNew

#Region " Attributes and Control Properties "

    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Quantity, Charge and Variance all round to four places, away from zero, before storing:
    ''' 1.23455 becomes 1.2346 and -1.23455 becomes -1.2346.
    ''' </summary>
    Private Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    <PositiveRange()>
    Public Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Private Shared ReadOnly _ChargeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    <PositiveRange()>
    Public Property Charge() As Decimal
      Get
        Return GetProperty(_ChargeProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Private Shared ReadOnly _VarianceProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)
    <PositiveRange()>
    Public Property Variance() As Decimal
      Get
        Return GetProperty(_VarianceProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_VarianceProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' This is the one-based position in the owning list, so the third item returns 3. It returns 0
    ''' when the break is not in a ServiceItemMeterChargeBreakList. Removing or moving items shifts
    ''' this value for the items after them.
    ''' </summary>
    Public ReadOnly Property SortOrder() As Integer
      Get
        If TypeOf Me.Parent Is ServiceItemMeterChargeBreakList Then
          Return DirectCast(Me.Parent, ServiceItemMeterChargeBreakList).IndexOf(Me) + 1
        End If
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Resolves the meter through the owning list and yields Nothing for a detached break, which
    ''' every rule and write check below tests first.
    ''' </summary>
    Private ReadOnly Property RootParent As ServiceItemMeter
      Get
        Return TryCast(Me.Parent, ServiceItemMeterChargeBreakList)?.RootParent
      End Get
    End Property

    ''' <summary>
    ''' Writes are refused when the break is detached, when the meter uses meter charge breaks, when
    ''' its usage is Service, or when it is a Periodic meter. Only in the remaining cases does the
    ''' base class decide.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If RootParent Is Nothing _
        OrElse RootParent.UseMeterChargeBreaks _
        OrElse RootParent.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service _
        OrElse RootParent.MeterDetails.MeterType = Enumerations.Service.MeterType.Periodic Then Return False
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Both rules hang off Quantity, with uniqueness registered at priority 1 and ordering at
      ' priority 2.
      ValidationRules.AddRule(Of ServiceItemMeterChargeBreak)(AddressOf ValidateQuantityUnique, _QuantityProperty, 1)
      ValidationRules.AddRule(Of ServiceItemMeterChargeBreak)(AddressOf ValidateQuantityInOrder, _QuantityProperty, 2)

    End Sub

    ''' <summary>
    ''' Passes without checking when the break is detached, when meter charge breaks are off, or
    ''' when usage is Service. Otherwise it fails if any other break in the meter's ChargeBreaks has
    ''' the same quantity. The IsNot test compares by reference, so the target never matches itself.
    ''' Example: quantities 10 and 10 both fail.
    ''' </summary>
    Private Shared Function ValidateQuantityUnique(ByVal target As ServiceItemMeterChargeBreak, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RootParent Is Nothing _
        OrElse Not target.RootParent.UseMeterChargeBreaks _
        OrElse target.RootParent.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service Then Return True

      e.Description = "Quantity break must be unique"

      Return Not target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity = target.Quantity _
                                                          AndAlso obj IsNot target)
    End Function

    ''' <summary>
    ''' Equal quantities pass this rule, because uniqueness is checked separately. Example: breaks
    ''' 10, 50, 30 in list order. The third break (30, sort 3) has an earlier break of 50, so it
    ''' fails as "greater than the previous line". The second break (50, sort 2) has a later break
    ''' of 30, so it fails as "less than the next line".
    ''' </summary>
    Private Shared Function ValidateQuantityInOrder(ByVal target As ServiceItemMeterChargeBreak, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RootParent Is Nothing Then Return True

      If target.RootParent.UseMeterChargeBreaks AndAlso target.RootParent.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service Then
        If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity > target.Quantity _
                                                        AndAlso obj.SortOrder < target.SortOrder _
                                                        AndAlso obj IsNot target) Then
          e.Description = "Quantity break must be greater than the previous line"
          Return False
        End If

        If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity < target.Quantity _
                                          AndAlso obj.SortOrder > target.SortOrder _
                                          AndAlso obj IsNot target) Then
          e.Description = "Quantity break must be less than the next line"
          Return False
        End If
      End If

      ' When a break is being deleted, every other break re-runs its Quantity rules as an update.
      ' This lets errors that depended on the removed break clear, or new ones appear. The loop
      ' runs over a ToList copy of the collection.
      If target.RootParent.UseMeterChargeBreaks AndAlso target.RuleState = ValidationRuleState.OnDelete Then
        target.RootParent.ChargeBreaks.ToList.ForEach(Sub(obj) If obj IsNot target Then obj.CheckRules(ValidationRuleState.OnUpdate, _QuantityProperty))
      End If

      Return True
    End Function

#End Region

#Region " Construction "

    ''' <summary>
    ''' The constructor is private, so instances come only from NewObject, GetObject or the data
    ''' portal.
    ''' </summary>
    Private Sub New()
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' FromMeter selects which column set the reader row is read with; see Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, FromMeter As Boolean) As ServiceItemMeterChargeBreak
      Return DataPortal.FetchChild(Of ServiceItemMeterChargeBreak)(dr, FromMeter)
    End Function

    Friend Shared Function NewObject() As ServiceItemMeterChargeBreak
      Return DataPortal.CreateChild(Of ServiceItemMeterChargeBreak)()
    End Function

    ''' <summary>
    ''' A new break gets an id from GetNextId before the base create runs. DoInsertUpdate later
    ''' overwrites it with the value the merge procedure returns.
    ''' </summary>
    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, Me.GetNextId)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal FromMeter As Boolean)
      With edr
        If FromMeter Then
          ' In this branch the meter's own break id fills Id. Such a row carries an id from a
          ' different source than ServiceItemMeterChargeBreakId, and the save and delete paths
          ' below throw when the owning list is flagged IsFromMeter.
          LoadProperty(_IdProperty, .GetInteger("MeterChargeBreakId"))         'Sneaky just reuse this !
          LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
          LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
          LoadProperty(_VarianceProperty, .GetDecimal("Variance"))
        Else
          LoadProperty(_IdProperty, .GetInteger("ServiceItemMeterChargeBreakId"))
          LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
          LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
          LoadProperty(_VarianceProperty, .GetDecimal("Variance"))
        End If
      End With
    End Sub

    ''' <summary>
    ''' Insert and update both go through the same merge procedure, so the database procedure
    ''' decides whether a row is created or changed.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As ServiceItemMeter)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As ServiceItemMeter)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As ServiceItemMeter)

      'throw error if trying to delete from meter
      If TryCast(Me.Parent, ServiceItemMeterChargeBreakList)?.IsFromMeter Then Throw New InvalidOperationException("Cannot delete a charge break record when it is from the meter")

      ' The row is deleted by its current Id only; the parent argument is not used in the command.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[deleteServiceItemMeterChargeBreak]"

          cmd.Parameters.AddWithValue("@ServiceItemMeterChargeBreakId", Me.Id)

          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' SortOrder is computed from list position at save time, so a reordered list saves its new
    ''' order. The id parameter is InputOutput: it sends the current, possibly provisional Id and
    ''' reads back the id the procedure sets.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal parent As ServiceItemMeter)

      'throw error if trying to update from meter
      If TryCast(Me.Parent, ServiceItemMeterChargeBreakList)?.IsFromMeter Then Throw New InvalidOperationException("Cannot create or update a charge break record when it is from the meter")

      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[mergeServiceItemMeterChargeBreak]"

          Dim ident As New SqlClient.SqlParameter("@ServiceItemMeterChargeBreakId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}
          cmd.Parameters.Add(ident)
          cmd.Parameters.AddWithValue("@ServiceItemMeterId", parent.Id)
          cmd.Parameters.AddWithValue("@SortOrder", Me.SortOrder)
          cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
          cmd.Parameters.AddWithValue("@Charge", Me.Charge)
          cmd.Parameters.AddWithValue("@Variance", Me.Variance)
          cmd.ExecuteNonQuery()

          ' The provisional or existing Id is replaced by whatever the merge procedure wrote to
          ' the output parameter.
          LoadProperty(_IdProperty, Convert.ToInt32(ident.Value))

        End Using
      End Using
    End Sub

#End Region

#Region " ICloneAsNew "

    ''' <summary>
    ''' Marks the copy as new and gives it a fresh id from GetNextId, so the copy no longer sends
    ''' the source row's Id to the merge procedure when saved.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

      Me.MarkNew()
      LoadProperty(_IdProperty, Me.GetNextId)

    End Sub

#End Region

  End Class

  ''' <summary>
  ''' A read-only view of a stored break. Unlike the editable class, SortOrder is read from the row
  ''' rather than derived from a list position. ServiceItemMeterId is loaded but exposed only
  ''' privately.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ServiceItemMeterChargeBreakDetailInfo
    Inherits CalvefenReadOnlyBase(Of ServiceItemMeterChargeBreakDetailInfo)

#Region " Attributes and Control Properties "

    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ServiceItemMeterIdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ServiceItemMeterId)
    Private ReadOnly Property ServiceItemMeterId() As Int32
      Get
        Return GetProperty(_ServiceItemMeterIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Public ReadOnly Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
    End Property

    Private Shared ReadOnly _ChargeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Public ReadOnly Property Charge() As Decimal
      Get
        Return GetProperty(_ChargeProperty)
      End Get
    End Property

    Private Shared ReadOnly _VarianceProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)
    Public ReadOnly Property Variance() As Decimal
      Get
        Return GetProperty(_VarianceProperty)
      End Get
    End Property

    Private Shared ReadOnly _SortOrderProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.SortOrder)
    Public ReadOnly Property SortOrder() As Int32
      Get
        Return GetProperty(_SortOrderProperty)
      End Get
    End Property

#End Region

#Region " Construction "

    Private Sub New()
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemMeterChargeBreakDetailInfo
      Return DataPortal.FetchChild(Of ServiceItemMeterChargeBreakDetailInfo)(dr)
    End Function

    ''' <summary>
    ''' Always reads the ServiceItemMeterChargeBreakId column set. There is no meter variant here,
    ''' unlike the editable class's fetch.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ServiceItemMeterChargeBreakId"))
        LoadProperty(_ServiceItemMeterIdProperty, .GetInteger("ServiceItemMeterId"))
        LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
        LoadProperty(_VarianceProperty, .GetDecimal("Variance"))
        LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
      End With
    End Sub

#End Region

  End Class

End Namespace
