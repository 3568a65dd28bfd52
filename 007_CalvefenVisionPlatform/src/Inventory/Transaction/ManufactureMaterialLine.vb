Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking

Namespace Inventory.Transaction

    ''' <summary>
    ''' One material (component, labour or overhead) of a transaction line that builds an assembly:
    ''' a manufacture issue or return, or a sales, service or job document that manufactures on
    ''' demand. It keeps its place in the assembly tree. Materials of returns come back into stock;
    ''' all others leave stock at their location.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ManufactureMaterialLine
        Inherits CalvefenGeneralBusinessBase(Of ManufactureMaterialLine)
        Implements ICloneAsNew, IICTransactionLine, ITrackingTransactionLine

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer
            Get
                ' 1-based position in the material list; a detached line sorts last.
                Return If(Me.Parent Is Nothing, Integer.MaxValue, CType(Me.Parent, System.Collections.IList).IndexOf(Me) + 1)
            End Get
        End Property

        Private Shared ReadOnly _ParentTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.ParentType)
        ''' <summary>
        ''' The manufacture document type this material belongs to (issue or return).
        ''' </summary>
        Public ReadOnly Property ParentType() As TransactionType
            Get
                Return GetProperty(_ParentTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ManufactureTransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ManufactureTransactionLineId)
        Public Property ManufactureTransactionLineId() As Integer
            Get
                Return GetProperty(_ManufactureTransactionLineIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ManufactureTransactionLineIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The owning transaction line's id, under the name the sales, service and job lists use.
        ''' </summary>
        Public Property TransactionLineId() As Integer
            Get
                Return ManufactureTransactionLineId
            End Get
            Set(value As Integer)
                ManufactureTransactionLineId = value
            End Set
        End Property

        ''' <summary>
        ''' Line number of the transaction line this material belongs to; 0 when not found.
        ''' </summary>
        Public ReadOnly Property ManufactureTransactionLineNo() As Integer
            Get
                Dim root = RootTransaction
                If root Is Nothing Then Return 0
                Dim lines = root.Lines.ToList
                Return lines.FindIndex(Function(obj) CType(obj, IHasId).Id = ManufactureTransactionLineId) + 1
            End Get
        End Property

        Private Shared ReadOnly _TreeLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TreeLevel)
        Public ReadOnly Property TreeLevel() As Integer
            Get
                Return GetProperty(_TreeLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _AssemblyComponentIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssemblyComponentId)
        Public Property AssemblyComponentId() As String
            Get
                Return GetProperty(_AssemblyComponentIdProperty)
            End Get
            Set(value As String)
                SetProperty(_AssemblyComponentIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AssemblyParentComponentIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssemblyParentComponentId)
        Public Property AssemblyParentComponentId() As String
            Get
                Return GetProperty(_AssemblyParentComponentIdProperty)
            End Get
            Set(value As String)
                SetProperty(_AssemblyParentComponentIdProperty, value)
            End Set
        End Property

        Public ReadOnly Property NodeKey() As NodeKey
            Get
                Return New NodeKey(ManufactureTransactionLineId, AssemblyComponentId)
            End Get
        End Property

        Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of ComponentItemType) = RegisterProperty(Of ComponentItemType)(Function(c) c.ItemType)
        Public ReadOnly Property ItemType() As ComponentItemType
            Get
                Return GetProperty(_ItemTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        <Validation.Required(ErrorMessage:="A product must be entered")>
        Public Property Product() As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        <Validation.Required(ErrorMessage:="A location must be entered")>
        Public Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        <Validation.Required(ErrorMessage:="A valid unit of measure must be entered")>
        Public Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return GetProperty(_UnitOfMeasureFactorProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Quantity in base units: quantity times the unit of measure factor, to 4 places.
        ''' </summary>
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        ''' <summary>
        ''' Cost per base unit.
        ''' </summary>
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Base quantity times the unit cost, to 2 places.
        ''' </summary>
        Public ReadOnly Property Cost() As Decimal
            Get
                Return Decimal.Round(BaseQuantity * UnitCost, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Product)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property IsAssembly() As Boolean
            Get
                Return Product <> 0 AndAlso ProductDetails.IsAssembly
            End Get
        End Property

        Public ReadOnly Property AssemblyId() As Integer
            Get
                Return If(IsAssembly, ProductDetails.AssemblyDetails.Id, 0)
            End Get
        End Property

        ''' <summary>
        ''' Materials of returns and credits come back into stock; all others go out.
        ''' </summary>
        Public ReadOnly Property StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return ParentType = TransactionType.ManufactureReturn OrElse
                       ParentType = TransactionType.SalesReturn OrElse
                       ParentType = TransactionType.SalesCredit
            End Get
        End Property

        ''' <summary>
        ''' The document owning the material list, whichever list holds this material.
        ''' </summary>
        Private ReadOnly Property RootTransaction() As Core.Transaction.ITransaction
            Get
                Dim inventoryList = TryCast(Me.Parent, ManufactureMaterialLineList)
                If inventoryList IsNot Nothing Then Return inventoryList.RootParent
                Return TryCast(Me.Parent, Common.Transaction.ManufactureMaterialLineList)?.RootParent
            End Get
        End Property

        ''' <summary>
        ''' The material's own stock movement at its cost, tagged with its component item type.
        ''' </summary>
        Public ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                Dim result As New List(Of IPostICTransactionLine)
                Dim root = RootTransaction
                If root Is Nothing OrElse BaseQuantity = 0 Then Return result
                Dim posting As ICPosting
                If StockIn Then
                    posting = ICPosting.NewObject(Product, Location, Cost, 0, Cost, 0, BaseQuantity, 0, ProductDetails.Description,
                                                  root.TransactionNumber, root.TransactionReference, TransactionDate, ParentType, ManufactureTransactionLineId, Id)
                Else
                    posting = ICPosting.NewObject(Product, Location, 0, Cost, 0, Cost, 0, BaseQuantity, ProductDetails.Description,
                                                  root.TransactionNumber, root.TransactionReference, TransactionDate, ParentType, ManufactureTransactionLineId, Id)
                End If
                result.Add(ICComponentPosting.NewObject(posting, ItemType))
                Return result
            End Get
        End Property

        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            ' A new unit of measure brings its own conversion factor.
            If propertyName = _UnitOfMeasureProperty.Name Then
                LoadProperty(_UnitOfMeasureFactorProperty, If(UnitOfMeasure = 0, 0D, DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure).NumberOfUnits))
            End If
        End Sub

#End Region

#Region " Methods "

        Friend Sub MarkAsDirty()
            MarkDirty(True)
        End Sub

        Friend Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Saved as a separate material with a fresh temporary id.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
        End Sub

        ''' <summary>
        ''' Sets the unit cost from the costing engine for this material's location and direction.
        ''' </summary>
        Friend Sub UpdateUnitCost()
            If Product = 0 OrElse BaseQuantity = 0 Then Exit Sub
            LoadProperty(_UnitCostProperty, If(StockIn,
                                               ProductDetails.GetUnitCost(Location, BaseQuantity, 0, Nothing, Nothing),
                                               ProductDetails.GetUnitCost(Location, 0, BaseQuantity, Nothing, Nothing)))
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            DisableIEditableObject = True
        End Sub

        Friend Shared Function NewObject(parentType As TransactionType) As ManufactureMaterialLine
            Return DataPortal.CreateChild(Of ManufactureMaterialLine)(parentType)
        End Function

        Friend Shared Function NewObject(node As ManufactureMaterialNode, parentType As TransactionType) As ManufactureMaterialLine
            Dim line As ManufactureMaterialLine = DataPortal.CreateChild(Of ManufactureMaterialLine)(parentType)
            With line
                .LoadProperty(_ManufactureTransactionLineIdProperty, node.LineId)
                .LoadProperty(_TreeLevelProperty, node.TreeLevel)
                .LoadProperty(_AssemblyComponentIdProperty, node.AssemblyComponentId)
                .LoadProperty(_AssemblyParentComponentIdProperty, node.AssemblyParentComponentId)
                .LoadProperty(_ItemTypeProperty, node.ItemType)
                .LoadProperty(_ProductProperty, node.Product)
                .LoadProperty(_LocationProperty, node.Location)
                .LoadProperty(_UnitOfMeasureProperty, node.UnitOfMeasure)
                .LoadProperty(_UnitOfMeasureFactorProperty, node.UnitOfMeasureFactor)
                .LoadProperty(_QuantityProperty, node.Quantity)
                .UpdateUnitCost()
            End With
            Return line
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, parentType As TransactionType) As ManufactureMaterialLine
            Return DataPortal.FetchChild(Of ManufactureMaterialLine)(edr, parentType)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create(parentType As TransactionType)
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ParentTypeProperty, parentType)
            LoadProperty(_AssemblyComponentIdProperty, String.Empty)
            LoadProperty(_AssemblyParentComponentIdProperty, String.Empty)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Material rows and procedures are named after the owning document type, e.g.
        ''' [dr].[mergeSalesDeliveryMaterial] with @SalesDeliveryMaterialId.
        ''' </summary>
        Private ReadOnly Property TableName() As String
            Get
                Return [Enum].GetName(GetType(TransactionType), ParentType)
            End Get
        End Property

        Private ReadOnly Property Schema() As String
            Get
                Select Case ParentType
                    Case TransactionType.ManufactureIssue, TransactionType.ManufactureReturn
                        Return "ic"
                    Case TransactionType.ServiceAction
                        Return "sv"
                    Case TransactionType.JobCost
                        Return "jc"
                    Case Else
                        Return "dr"
                End Select
            End Get
        End Property

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, parentType As TransactionType)
            LoadProperty(_ParentTypeProperty, parentType)
            With edr
                LoadProperty(_IdProperty, .GetInteger(TableName & "MaterialId"))
                LoadProperty(_ManufactureTransactionLineIdProperty, .GetInteger(TableName & "LineId"))
                LoadProperty(_TreeLevelProperty, .GetInteger("TreeLevel"))
                LoadProperty(_ItemTypeProperty, .GetEnum(Of ComponentItemType)("ComponentItemTypeId"))
                LoadProperty(_AssemblyComponentIdProperty, .GetString("AssemblyComponentId"))
                LoadProperty(_AssemblyParentComponentIdProperty, .GetString("AssemblyParentComponentId"))
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitCostProperty, .GetDecimal("UnitCost"))
            End With
            UpdateTrackingDetails(Me)
        End Sub

        Private Sub Child_Insert(parent As Core.Transaction.ITransaction, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As Core.Transaction.ITransaction, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As Core.Transaction.ITransaction, isPosted As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("[{0}].[delete{1}Material]", Schema, TableName)
                    cmd.Parameters.AddWithValue(String.Format("@{0}MaterialId", TableName), Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(parent As Core.Transaction.ITransaction, isPosted As Boolean)
            ' Posting values the material at the cost of the stock it moves.
            If isPosted Then UpdateUnitCost()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("[{0}].[merge{1}Material]", Schema, TableName)
                    Dim idParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue(String.Format("@{0}MaterialId", TableName), Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue(String.Format("@{0}Id", TableName), CType(parent, IHasId).Id)
                        .AddWithValue(String.Format("@{0}LineId", TableName), ManufactureTransactionLineId)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@TreeLevel", TreeLevel)
                        .AddWithValue("@ComponentItemTypeId", ItemType)
                        .AddWithValue("@AssemblyComponentId", If(AssemblyComponentId, String.Empty))
                        .AddWithValue("@AssemblyParentComponentId", If(AssemblyParentComponentId, String.Empty))
                        .AddWithValue("@ProductId", Product)
                        .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@Quantity", Quantity)
                        .AddWithValue("@BaseQuantity", BaseQuantity)
                        .AddWithValue("@UnitCost", UnitCost)
                        .AddWithValue("@Cost", Cost)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                    End With
                    cmd.ExecuteNonQuery()
                    LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                End Using
            End Using
            ' Tracking details are written with the material, which they take as parent.
            FieldManager.UpdateChildren(Me, isPosted)
        End Sub

#End Region

#Region " ITrackingTransactionLine "

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(Function(c) c.Tracking)
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Private ReadOnly Property TrackedQuantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return BaseQuantity
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return ParentType
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent() As Core.Transaction.ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootTransaction
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return ParentType
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return ManufactureTransactionLineId
            End Get
        End Property

        Private ReadOnly Property RuleState1() As Validation.ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState()
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return UnitCost
            End Get
        End Property

        Private ReadOnly Property TransactionDate() As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Dim root = RootTransaction
                Return If(root Is Nothing, Date.MinValue, CDate(CallByName(root, "TransactionDate", CallType.Get)))
            End Get
        End Property

        Private ReadOnly Property TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                Return If(RootTransaction Is Nothing, String.Empty, RootTransaction.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return If(TryCast(RootTransaction, Common.Transaction.IMaterials)?.Customer, 0)
            End Get
        End Property

        Private ReadOnly Property SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        Private ReadOnly Property IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is reloaded only while fetching or before any rule state is set.
            If RuleState = Validation.ValidationRuleState.OnFetch OrElse RuleState = Validation.ValidationRuleState.Undefined Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            ' Points the tracking back at this material whenever it is replaced.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
            UpdateUnitCost()
        End Sub

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim result As ManufactureMaterialLine = Clone()
            result.CloneAsNew()
            Return result
        End Function

        Private Property Notes As String Implements ITransactionLine.Notes

        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkAsDirty()
        End Sub

#End Region

    End Class

End Namespace
