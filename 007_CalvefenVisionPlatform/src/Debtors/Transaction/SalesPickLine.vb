Imports Csla
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    ''' <summary>
    ''' One order line on a pick slip: how much is to be picked, how much was picked, and whether
    ''' it is picked and packed. Only picked lines can be packed.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SalesPickLine
        Inherits CalvefenGeneralBusinessBase(Of SalesPickLine)
        Implements ITransactionLine

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Private Shared ReadOnly _QuantityToPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityToPick)
        Private Shared ReadOnly _QuantityPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityPick)
        Private Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityDelivered)
        Private Shared ReadOnly _QuantityAllocatedByPickProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityAllocatedByPick)
        Private Shared ReadOnly _PickedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Picked)
        Private Shared ReadOnly _PackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Packed)
        Private Shared ReadOnly _ShortageReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ShortageReason)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _BaseQuantityManufactureProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseQuantityManufacture)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The line's position on the slip, from 1.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get
                Dim list = TryCast(Parent, SalesPickLineList)
                Return If(list Is Nothing, 0, list.IndexOf(Me) + 1)
            End Get
        End Property

        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        Public Property QuantityToPick As Decimal
            Get
                Return GetProperty(_QuantityToPickProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityToPickProperty, value)
            End Set
        End Property

        Public Property QuantityPick As Decimal
            Get
                Return GetProperty(_QuantityPickProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityPickProperty, value)
            End Set
        End Property

        Public ReadOnly Property QuantityDelivered As Decimal
            Get
                Return GetProperty(_QuantityDeliveredProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityAllocatedByPick As Decimal?
            Get
                Return GetProperty(_QuantityAllocatedByPickProperty)
            End Get
        End Property

        Public Property Picked As Boolean
            Get
                Return GetProperty(_PickedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PickedProperty, value)
            End Set
        End Property

        Public Property Packed As Boolean
            Get
                Return GetProperty(_PackedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PackedProperty, value)
            End Set
        End Property

        Public Property ShortageReason As String
            Get
                Return GetProperty(_ShortageReasonProperty)
            End Get
            Set(value As String)
                SetProperty(_ShortageReasonProperty, value)
            End Set
        End Property

        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Public ReadOnly Property BaseQuantityManufacture As Decimal
            Get
                Return GetProperty(_BaseQuantityManufactureProperty)
            End Get
        End Property

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' A packed line is closed: nothing but Packed itself can change. Packed can only be set on
        ''' a picked line.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _PackedProperty.Name Then
                If Not Picked Then Return False
            ElseIf Packed Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
        End Sub

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Return Nothing
        End Function

        Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkDirty(True)
        End Sub

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of SalesPickLine)(AddressOf QuantityPickInRange, _QuantityPickProperty)
            ValidationRules.AddRule(Of SalesPickLine)(AddressOf PackedOnlyWhenPicked, _PackedProperty)
            ValidationRules.AddDependentProperty(_QuantityToPickProperty, _QuantityPickProperty)
            ValidationRules.AddDependentProperty(_PickedProperty, _PackedProperty)
        End Sub

        ''' <summary>
        ''' The picked quantity lies between zero and the quantity to pick.
        ''' </summary>
        Private Shared Function QuantityPickInRange(target As SalesPickLine, e As RuleArgs) As Boolean
            If target.QuantityPick < 0D Then
                e.Description = "Quantity pick cannot be negative."
                Return False
            End If
            If target.QuantityPick > target.QuantityToPick Then
                e.Description = "Quantity pick cannot be greater than the quantity to pick."
                Return False
            End If
            Return True
        End Function

        Private Shared Function PackedOnlyWhenPicked(target As SalesPickLine, e As RuleArgs) As Boolean
            If target.Packed AndAlso Not target.Picked Then
                e.Description = "Only a picked line can be packed."
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new line from a row of generated pick lines.
        ''' </summary>
        Friend Shared Function NewObject(edr As ExtendedSafeDataReader) As SalesPickLine
            Return DataPortal.CreateChild(Of SalesPickLine)(edr)
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SalesPickLine
            Return DataPortal.FetchChild(Of SalesPickLine)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, GetNextId())
            LoadFields(edr)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("SalesPickLineId"))
            LoadFields(edr)
            LoadProperty(_PickedProperty, edr.GetBoolean("Picked"))
            LoadProperty(_PackedProperty, edr.GetBoolean("Packed"))
            LoadProperty(_ShortageReasonProperty, edr.GetString("ShortageReason"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
        End Sub

        Private Sub LoadFields(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_QuantityToPickProperty, .GetDecimal("QuantityToPick"))
                LoadProperty(_QuantityPickProperty, .GetDecimal("QuantityPick"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityAllocatedByPickProperty, .GetNullableDecimal("QuantityAllocatedByPick"))
                LoadProperty(_BaseQuantityManufactureProperty, .GetDecimal("BaseQuantityManufacture"))
            End With
        End Sub

        Private Sub Child_Insert(parent As SalesPick, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As SalesPick, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub DoInsertUpdate(parent As SalesPick, isPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesPickLine]"
                    With cmd.Parameters
                        Dim paramId = .AddWithValue("@SalesPickLineId", Id)
                        paramId.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@SalesPickId", parent.Id)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@SourceOrderId", SourceOrderId)
                        .AddWithValue("@SourceOrderLineId", SourceOrderLineId)
                        .AddWithValue("@QuantityToPick", QuantityToPick)
                        .AddWithValue("@QuantityPick", QuantityPick)
                        .AddWithValue("@Picked", Picked)
                        .AddWithValue("@ShortageReason", If(ShortageReason, CObj(DBNull.Value)))
                        .AddWithValue("@Packed", Packed)
                        .AddWithValue("@Notes", If(Notes, CObj(DBNull.Value)))
                        .AddWithValue("@QuantityAllocatedByPick", If(QuantityAllocatedByPick.HasValue, CObj(QuantityAllocatedByPick.Value), DBNull.Value))
                        .AddWithValue("@BaseQuantityManufacture", BaseQuantityManufacture)
                        cmd.ExecuteNonQuery()
                        If IsNew Then
                            parent.Materials.UpdateLineId(Id, CInt(paramId.Value))
                            LoadProperty(_IdProperty, CInt(paramId.Value))
                        End If
                    End With
                End Using
            End Using
        End Sub

        Private Sub Child_DeleteSelf(parent As SalesPick, isPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesPickLine]"
                    cmd.Parameters.AddWithValue("@SalesPickLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
