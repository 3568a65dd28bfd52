' Represents one quantity-based charge break (quantity, charge, variance) of a service model meter
' as an editable CSLA child, and provides a read-only counterpart loaded from the same kind of
' row. The editable break rounds its values to four decimals and takes its sort order from its
' position in the owning list. It becomes read-only when the root meter uses meter charge breaks,
' has Service usage or is Periodic. While the root uses charge breaks, rules check that quantities
' are unique and ascending. Saving and deleting run stored procedures through the child insert,
' update and delete hooks, and these throw when the owning list is marked as coming from the
' meter.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Service
<Serializable()>
Public NotInheritable Class ServiceModelMeterChargeBreak
    Inherits CalvefenGeneralBusinessBase(Of ServiceModelMeterChargeBreak)
    Implements ICloneAsNew

#Region " Business Methods "

    ''' <summary>
    ''' Id is only ever set through LoadProperty, so it changes only on create, fetch, save and
    ''' clone, never through a public setter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Private Shared ReadOnly _VarianceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)

#Region "Properties"
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    <PositiveRange()>
    Public Property Quantity As Decimal
        Get
            Return GetProperty(_QuantityProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Stores the value rounded to four places, midpoint away from zero: 1.23455 becomes
            ' 1.2346 and -1.23455 becomes -1.2346, so the rules and the database see the rounded
            ' value.
            SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property
    <PositiveRange()>
    Public Property Charge As Decimal
        Get
            Return GetProperty(_ChargeProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property
    <PositiveRange()>
    Public Property Variance As Decimal
        Get
            Return GetProperty(_VarianceProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_VarianceProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            'Return the values in line number
            If Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is ServiceModelMeterChargeBreakList Then
                Return CType(Me.Parent, ServiceModelMeterChargeBreakList).IndexOf(Me) + 1
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Reaches the meter through the owning list. When the break is not in such a list this is
    ''' Nothing, which makes both quantity rules pass and leaves write access to the base class.
    ''' </summary>
    Private ReadOnly Property RootParent() As ServiceModelMeter
        Get
            If TypeOf Parent Is ServiceModelMeterChargeBreakList Then Return CType(Parent, ServiceModelMeterChargeBreakList).RootParent
            Return Nothing
        End Get
    End Property
#End Region

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' Applies to every property name: once the root meter has UseMeterChargeBreaks set,
        ' Service usage or the Periodic type, nothing on the break can be written.
        If RootParent IsNot Nothing AndAlso (RootParent.UseMeterChargeBreaks OrElse RootParent.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service OrElse RootParent.MeterDetails.MeterType = Enumerations.Service.MeterType.Periodic) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The uniqueness rule is given the lower priority number, so it runs before the ordering
        ' rule, and both are tied to Quantity.
        ValidationRules.AddRule(Of ServiceModelMeterChargeBreak)(AddressOf ValidateQuantityUnique, _QuantityProperty, 1)
        ValidationRules.AddRule(Of ServiceModelMeterChargeBreak)(AddressOf ValidateQuantityInOrder, _QuantityProperty, 2)
    End Sub

    ''' <summary>
    ''' Only applies while the root uses charge breaks and its usage is not Service. It compares
    ''' exact rounded decimals against every other break, so with quantities 10, 20, 20 both 20
    ''' lines fail.
    ''' </summary>
    Private Shared Function ValidateQuantityUnique(ByVal target As ServiceModelMeterChargeBreak, ByVal e As RuleArgs) As Boolean
        If target.RootParent Is Nothing Then Return True

        If target.RootParent.UseMeterChargeBreaks AndAlso target.RootParent.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service Then
            e.Description = "Quantity break must be unique"
            Return Not target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity = target.Quantity AndAlso obj IsNot target)
        Else
            Return True
        End If
    End Function

    Private Shared Function ValidateQuantityInOrder(ByVal target As ServiceModelMeterChargeBreak, ByVal e As RuleArgs) As Boolean
        If target.RootParent Is Nothing Then Return True

        If target.RootParent.UseMeterChargeBreaks AndAlso target.RootParent.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service Then
            If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity > target.Quantity AndAlso obj.SortOrder < target.SortOrder AndAlso obj IsNot target) Then
                e.Description = "Quantity break must be greater than the previous line"
                Return False
            End If
            If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity < target.Quantity AndAlso obj.SortOrder > target.SortOrder AndAlso obj IsNot target) Then
                e.Description = "Quantity break must be less than the next line"
                Return False
            End If
        End If

        ' Runs even when usage is Service, unlike the checks above, and only when RuleState
        ' reports OnUpdate. It re-checks Quantity on each sibling so their ordering and uniqueness
        ' results follow this change. ToList takes a snapshot before iterating, and the result of
        ' the sweep never affects this rule's return value.
        If target.RootParent.UseMeterChargeBreaks AndAlso target.RuleState() = ValidationRuleState.OnUpdate Then
            target.RootParent.ChargeBreaks.ToList().ForEach(Sub(obj)
                                                                If obj IsNot target Then obj.CheckRules(ValidationRuleState.OnUpdate, _QuantityProperty)
                                                            End Sub)
        End If


        Return True
    End Function

    ''' <summary>
    ''' Private so that instances come only from NewObject and GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' FromMeter is passed on to Child_Fetch, where it picks which id column is read.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal FromMeter As Boolean) As ServiceModelMeterChargeBreak
        Return DataPortal.FetchChild(Of ServiceModelMeterChargeBreak)(dr, FromMeter)
    End Function

    Friend Shared Function NewObject() As ServiceModelMeterChargeBreak
        Return DataPortal.CreateChild(Of ServiceModelMeterChargeBreak)()
    End Function

    Protected Overrides Sub Child_Create()

        ' The id is loaded before the base create runs. It is sent to the merge procedure on save,
        ' and the value the procedure returns replaces it.
        LoadProperty(_IdProperty, GetNextId)

        MyBase.Child_Create()

    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal FromMeter As Boolean)

        With edr

            ' Only the id column differs between the two sources; the other three columns are read
            ' the same way. LoadProperty skips the setters, so fetched values are not rounded
            ' again and no rules run.
            If FromMeter Then
                LoadProperty(_IdProperty, .GetInteger("MeterChargeBreakId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_VarianceProperty, .GetDecimal("Variance"))

            Else
                LoadProperty(_IdProperty, .GetInteger("ServiceModelMeterChargeBreakId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_VarianceProperty, .GetDecimal("Variance"))

            End If

        End With

    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure, so the stored procedure decides between adding
    ''' and changing the row.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As ServiceModelMeter)
        DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As ServiceModelMeter)
        DoInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As ServiceModelMeter)

        ' The check uses Me.Parent rather than the parent argument, and it throws before any
        ' connection is opened.
        If TypeOf Me.Parent Is ServiceModelMeterChargeBreakList AndAlso CType(Me.Parent, ServiceModelMeterChargeBreakList).IsFromMeter Then Throw New InvalidOperationException("Cannot delete a charge break record when it is from the meter")

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[deleteServiceModelMeterChargeBreak]"

                With cm

                    .Parameters.AddWithValue("@ServiceModelMeterChargeBreakId", Id)

                    .ExecuteNonQuery()

                End With
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As ServiceModelMeter)

        If TypeOf Me.Parent Is ServiceModelMeterChargeBreakList AndAlso CType(Me.Parent, ServiceModelMeterChargeBreakList).IsFromMeter Then Throw New InvalidOperationException("Cannot create or update a charge break record when it is from the meter")

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[mergeServiceModelMeterChargeBreak]"

                ' InputOutput lets the procedure hand back the row id, which is loaded back into
                ' Id after the call, so a new break gets its database id here.
                Dim IdPar As New SqlParameter("@ServiceModelMeterChargeBreakId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}

                With cm

                    .Parameters.Add(IdPar)
                    ' Uses the parent meter's Id as the owning key, so the meter must already hold
                    ' its saved id when the children are saved.
                    .Parameters.AddWithValue("@ServiceModelMeterId", parent.Id)
                    .Parameters.AddWithValue("@SortOrder", SortOrder)
                    .Parameters.AddWithValue("@Quantity", Quantity)
                    .Parameters.AddWithValue("@Charge", Charge)
                    .Parameters.AddWithValue("@Variance", Variance)

                    .ExecuteNonQuery()

                    LoadProperty(_IdProperty, Convert.ToInt32(IdPar.Value))
                End With
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Marks the copy as new and gives it a fresh id, so its next save goes through Child_Insert
    ''' rather than Child_Update.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        Me.MarkNew()
        LoadProperty(_IdProperty, GetNextId)
    End Sub

#End Region

End Class

''' <summary>
''' Read-only snapshot of a stored break that also carries the owning meter id. Its SortOrder is the
''' stored column, not a position in a list.
''' </summary>
<Serializable()>
Public NotInheritable Class ServiceModelMeterChargeBreakDetailInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelMeterChargeBreakDetailInfo)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _ServiceModelMeterIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceModelMeterId)
    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Private Shared ReadOnly _VarianceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)
    Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private ReadOnly Property ServiceModelMeterId As Integer
        Get
            Return GetProperty(_ServiceModelMeterIdProperty)
        End Get
    End Property
    Public ReadOnly Property Quantity As Decimal
        Get
            Return GetProperty(_QuantityProperty)
        End Get
    End Property
    Public ReadOnly Property Charge As Decimal
        Get
            Return GetProperty(_ChargeProperty)
        End Get
    End Property
    Public ReadOnly Property Variance As Decimal
        Get
            Return GetProperty(_VarianceProperty)
        End Get
    End Property
    Public ReadOnly Property SortOrder As Integer
        Get
            Return GetProperty(_SortOrderProperty)
        End Get
    End Property

#End Region

    Private Sub New()
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelMeterChargeBreakDetailInfo
        Return DataPortal.FetchChild(Of ServiceModelMeterChargeBreakDetailInfo)(dr)
    End Function

    ''' <summary>
    ''' Always reads ServiceModelMeterChargeBreakId; unlike the editable break, it has no
    ''' meter-sourced column variant, and every value is taken from the reader as stored.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("ServiceModelMeterChargeBreakId"))
        LoadProperty(_ServiceModelMeterIdProperty, edr.GetInteger("ServiceModelMeterId"))
        LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
        LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
        LoadProperty(_VarianceProperty, edr.GetDecimal("Variance"))
        LoadProperty(_SortOrderProperty, edr.GetInteger("SortOrder"))
    End Sub

End Class
End Namespace
