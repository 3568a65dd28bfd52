' Holds one contract override rate for a product, a product group or a sort code, as a CSLA child
' object inside a ContractProductChargeRateList whose root is a Contract. Account stores the id of
' whichever target ProductType selects, and three private fields remember the last id for each
' type so that switching type brings it back. ChargeType decides whether PriceScale or ChargeRate
' is editable, and a rule zeroes the other one. Objects come from NewObject or GetObject, are
' saved through a merge stored procedure that returns the id, and are removed through a delete
' procedure.
Imports Csla
Imports RuleArgs = Csla.Validation.RuleArgs
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Common
''' <summary>
''' Represents a charge rate that will override the default charge rate when purchase orders are generated
''' </summary>
<Serializable>
Public NotInheritable Class ContractProductChargeRate : Inherits CalvefenGeneralBusinessBase(Of ContractProductChargeRate) : Implements ICloneAsNew

    ' NB we need to maintain Id here instead of ItemId as we don't want it cloned
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' CloneAsNew replaces this value with one from GetNextId, and DoInsertUpdate overwrites it
    ''' with the id the merge procedure returns.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' These fields hold the last Account per ProductType. ValidAccount copies Account into the
    ''' field for the current type, and UpdateProductTypeRelatedDetails copies it back when the type
    ''' changes. For example, a Product with Account 42 that switches to Group gets Account =
    ''' _groupId, which is 0 if never set, and switching back restores 42. Child_Fetch does not set
    ''' these fields.
    ''' </summary>
    Private _productId As Integer = 0
    Private _sortCodeId As Integer = 0
    Private _groupId As Integer = 0

    <Required>
    Public Property Account() As Integer
        Get
            Return GetProperty(_AccountProperty)
        End Get
        Set(ByVal Value As Integer)
            SetProperty(_AccountProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)

    ''' <summary>
    ''' CanWriteProperty allows this only when ChargeType is PriceScale; otherwise
    ''' UpdateChargeTypeRelatedDetails keeps it at 0.
    ''' </summary>
    Public Property PriceScale() As Integer
        Get
            Return GetProperty(_PriceScaleProperty)
        End Get
        Set(ByVal Value As Integer)
            SetProperty(_PriceScaleProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScale)

    ''' <summary>
    ''' When ChargeType is Discount, ValidChargeRate reads this as a percentage in the range -1000
    ''' to 100; for other types it must not be negative.
    ''' </summary>
    Public Property ChargeRate() As Decimal
        Get
            Return GetProperty(_ChargeRateProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_ChargeRateProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)

    <Required()> _
    Public Property ChargeType() As ContractChargeType
        Get
            Return GetProperty(_ChargeTypeProperty)
        End Get
        Set(ByVal Value As ContractChargeType)
            SetProperty(_ChargeTypeProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly _ChargeTypeProperty As PropertyInfo(Of ContractChargeType) = RegisterProperty(Of ContractChargeType)(Function(c) c.ChargeType)

    <Required>
    Public Property ProductType() As ContractProductType
        Get
            Return GetProperty(_ProductTypeProperty)
        End Get
        Set(ByVal Value As ContractProductType)
            SetProperty(_ProductTypeProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly _ProductTypeProperty As PropertyInfo(Of ContractProductType) = RegisterProperty(Of ContractProductType)(Function(c) c.ProductType)

    Public ReadOnly Property LineNumber() As Integer
        Get
            ' Gives a 1-based position, so the third item (IndexOf 2) reports 3. An object outside
            ' a ContractProductChargeRateList reports 0.
            Dim lCharges = TryCast(Parent, ContractProductChargeRateList)
            If lCharges Is Nothing Then Return 0
            Return lCharges.IndexOf(Me) + 1
        End Get
    End Property

    Private ReadOnly Property RootParent() As Contract
        Get
            ' Returns Nothing when Parent is not a ContractProductChargeRateList.
            Return (TryCast(Parent, ContractProductChargeRateList)?.RootParent)
        End Get
    End Property

    ''' <summary>
    ''' MarkNew makes the next save go through Child_Insert, and the fresh id from GetNextId keeps
    ''' the copy from carrying the source row's Id into the merge.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        SetProperty(_IdProperty, GetNextId())
    End Sub

#Region " Validation & Business Rules "

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' PriceScale and ChargeRate are never editable at the same time. The current ChargeType
        ' chooses between them, and every other property defers to the base class.
        If propertyName.Equals(_PriceScaleProperty.Name) Then Return Me.ChargeType = ContractChargeType.PriceScale
        If propertyName.Equals(_ChargeRateProperty.Name) Then Return Me.ChargeType <> ContractChargeType.PriceScale
        Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' Account carries two rules. The licensing check runs first, and then ValidAccount checks
        ' the id against the current ProductType.
        ValidationRules.AddRule(AddressOf CommonRules.InventoryMaintenanceIsLicensed, _AccountProperty)
        ValidationRules.AddRule(Of ContractProductChargeRate)(AddressOf ValidAccount, _AccountProperty)
        ValidationRules.AddRule(Of ContractProductChargeRate)(AddressOf ValidChargeRate, _ChargeRateProperty)
        ValidationRules.AddRule(Of ContractProductChargeRate)(AddressOf ValidPriceScale, _PriceScaleProperty)

        ' These two rules never fail. They exist to keep Account, PriceScale and ChargeRate
        ' consistent when the type properties change.
        ValidationRules.AddRule(Of ContractProductChargeRate)(AddressOf UpdateProductTypeRelatedDetails, _ProductTypeProperty)
        ValidationRules.AddRule(Of ContractProductChargeRate)(AddressOf UpdateChargeTypeRelatedDetails, _ChargeTypeProperty)

        ' Changing ProductType re-runs the Account rules so the id is checked against the new
        ' type. Changing ChargeType re-runs the ChargeRate and PriceScale rules so their bounds
        ' and required checks follow the new type.
        ValidationRules.AddDependentProperty(_ProductTypeProperty, _AccountProperty)
        ValidationRules.AddDependentProperty(_ChargeTypeProperty, _ChargeRateProperty)
        ValidationRules.AddDependentProperty(_ChargeTypeProperty, _PriceScaleProperty)

    End Sub

    Private Shared Function ValidAccount(target As ContractProductChargeRate, e As RuleArgs) As Boolean

        ' First records Account in the field for the current type, then delegates to the matching
        ' CommonRules check. Any other ProductType passes.
        Select Case target.ProductType
            Case ContractProductType.Group
                target._groupId = target.Account
                Return CommonRules.ValidProductGroup(target, e)
            Case ContractProductType.SortCode
                target._sortCodeId = target.Account
                Return CommonRules.ValidProductSortCode(target, e)
            Case ContractProductType.Product
                target._productId = target.Account
                Return CommonRules.ValidProduct(target, e)
            Case Else
                Return True
        End Select

    End Function

    Private Shared Function ValidChargeRate(target As ContractProductChargeRate, e As RuleArgs) As Boolean

        ' For example, a Discount of 150 fails with the percentage message, while a Fixed-style
        ' charge of -5 (any non-Discount type) fails with the "negative" message.
        If target.ChargeType = ContractChargeType.Discount Then
            If Not target.ChargeRate.Between(-1000D, 100D) Then
                e.Description = "Discount must be between -1,000% and 100%"
                Return False
            End If
        ElseIf target.ChargeType <> ContractChargeType.Discount AndAlso Not target.ChargeRate.Between(0D, Decimal.MaxValue) Then
            e.Description = $"Charge entered cannot be {If(target.ChargeRate < 0D, "negative", $"greater than {Decimal.MaxValue}")}"
            Return False
        End If
        Return True

    End Function

    Private Shared Function ValidPriceScale(target As ContractProductChargeRate, e As RuleArgs) As Boolean

        ' 0 means no scale was chosen, because UpdateChargeTypeRelatedDetails loads 0 whenever the
        ' type moves away from PriceScale.
        If target.ChargeType <> ContractChargeType.PriceScale Then Return True
        If target.PriceScale = 0 Then
            e.Description = "A value is required"
            Return False
        End If
        Return CommonRules.ValidPriceScale(target, e)

    End Function

    Private Shared Function UpdateProductTypeRelatedDetails(target As ContractProductChargeRate, e As RuleArgs) As Boolean

        ' Assigning Account goes through SetProperty, so the Account rules run again for the
        ' restored id.
        Select Case target.ProductType
            Case ContractProductType.Group
                target.Account = target._groupId
            Case ContractProductType.SortCode
                target.Account = target._sortCodeId
            Case ContractProductType.Product
                target.Account = target._productId
        End Select
        Return True

    End Function

    Private Shared Function UpdateChargeTypeRelatedDetails(target As ContractProductChargeRate, e As RuleArgs) As Boolean

        ' Uses LoadProperty, which bypasses CanWriteProperty; by this point the inactive value is
        ' no longer writable through SetProperty.
        If target.ChargeType <> ContractChargeType.PriceScale Then
            target.LoadProperty(_PriceScaleProperty, 0)
        Else
            target.LoadProperty(_ChargeRateProperty, 0)
        End If
        Return True

    End Function

#End Region

#Region " Construction "

    ''' <summary>
    ''' The constructor is private, so instances come only from NewObject or GetObject through the
    ''' data portal.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractProductChargeRate
        Return DataPortal.FetchChild(Of ContractProductChargeRate)(dr)
    End Function

    Friend Shared Function NewObject() As ContractProductChargeRate
        Return DataPortal.CreateChild(Of ContractProductChargeRate)()
    End Function

    Protected Overrides Sub Child_Create()
        ' New rows start with an id from GetNextId, ProductType Product and ChargeType Discount.
        ' ValidChargeRate therefore applies the percentage range to them from the start.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ProductTypeProperty, ContractProductType.Product)
        LoadProperty(_ChargeTypeProperty, ContractChargeType.Discount)
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("ContractProductChargeRateId"))
            LoadProperty(_ProductTypeProperty, .GetEnum(Of ContractProductType)("ContractProductTypeId"))
            ' ProductType must be loaded before this point, because it chooses which column
            ' supplies Account.
            Select Case ProductType
                Case ContractProductType.Group
                    LoadProperty(_AccountProperty, .GetInteger("ProductGroupId"))
                Case ContractProductType.SortCode
                    LoadProperty(_AccountProperty, .GetInteger("ProductSortCodeId"))
                Case ContractProductType.Product
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
            End Select
            LoadProperty(_ChargeTypeProperty, .GetEnum(Of ContractChargeType)("ContractChargeTypeId"))
            LoadProperty(_PriceScaleProperty, .GetInteger("PriceScaleId"))
            LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))
        End With

    End Sub

#End Region
 
#Region " Data Access "

    ''' <summary>
    ''' Insert and update share one merge procedure. The sent Id tells it which row is meant.
    ''' </summary>
    Private Overloads Sub Child_Insert(parent As Contract)
        DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(parent As Contract)
        DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(parent As Contract)

        ' Deletes by Id alone; the parent Contract is not used here.
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deleteContractProductChargeRate]"
                With cmd
                    .Parameters.AddWithValue("@ContractProductChargeRateId", Id)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(parent As Contract)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[mergeContractProductChargeRate]"
                ' The Id is sent in and read back after execution, which is how a new row learns
                ' its database id.
                Dim returnId = New SqlClient.SqlParameter("@ContractProductChargeRateId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}
                With cmd
                    .Parameters.Add(returnId)
                    .Parameters.AddWithValue("@ContractId", parent.Id)
                    .Parameters.AddWithValue("@ContractProductTypeId", ProductType)
                    ' Only the id column that matches ProductType is sent, mirroring the column
                    ' choice in Child_Fetch.
                    Select Case ProductType
                        Case ContractProductType.Group
                            .Parameters.AddWithValue("@ProductGroupId", Account)
                        Case ContractProductType.SortCode
                            .Parameters.AddWithValue("@ProductSortCodeId", Account)
                        Case ContractProductType.Product
                            .Parameters.AddWithValue("@ProductId", Account)
                    End Select
                    .Parameters.AddWithValue("@ContractChargeTypeId", ChargeType)
                    ' PriceScaleId is sent only for PriceScale charges. ChargeRate is always sent,
                    ' and for PriceScale charges it is 0 because UpdateChargeTypeRelatedDetails
                    ' has zeroed it.
                    If ChargeType = ContractChargeType.PriceScale Then
                        .Parameters.AddWithValue("@PriceScaleId", PriceScale)
                    End If
                    .Parameters.AddWithValue("@ChargeRate", ChargeRate)
                    .ExecuteNonQuery()
                    ' LoadProperty stores the returned id without running rules or going through
                    ' CanWriteProperty.
                    LoadProperty(_IdProperty, Convert.ToInt32(returnId.Value))
                End With
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
