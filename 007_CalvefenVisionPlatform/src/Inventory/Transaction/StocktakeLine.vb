Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

    ''' <summary>
    ''' One product counted at one location on a stocktake. The stock moved is the counted quantity
    ''' less the quantity on hand: a positive difference is stock in, a negative one stock out.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StocktakeLine
        Inherits CalvefenGeneralBusinessBase(Of StocktakeLine)
        Implements IStocktakeLine, IProductDetail, ICloneAsNew

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer Implements IStocktakeLine.LineNo
            Get
                ' 1-based position in the parent list; a detached line sorts last.
                Return If(Me.Parent Is Nothing, Integer.MaxValue, CType(Me.Parent, System.Collections.IList).IndexOf(Me) + 1)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Product)
        Public ReadOnly Property Product() As Integer Implements IStocktakeLine.Product
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Location)
        Public ReadOnly Property Location() As Integer Implements IStocktakeLine.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Quantity)
        Public Property Quantity() As Decimal Implements IStocktakeLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _QuantityOnHandProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.QuantityOnHand)
        Public ReadOnly Property QuantityOnHand() As Decimal Implements IStocktakeLine.QuantityOnHand
            Get
                Return GetProperty(_QuantityOnHandProperty)
            End Get
        End Property

        Private Shared ReadOnly _ValueOnHandProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.ValueOnHand)
        Public ReadOnly Property ValueOnHand() As Decimal Implements IStocktakeLine.ValueOnHand
            Get
                Return GetProperty(_ValueOnHandProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.UnitCost)
        Public Property UnitCost() As Decimal Implements IStocktakeLine.UnitCost
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_UnitCostProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OriginalUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.OriginalUnitCost)
        Public ReadOnly Property OriginalUnitCost() As Decimal Implements IStocktakeLine.OriginalUnitCost
            Get
                Return GetProperty(_OriginalUnitCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.Include)
        ''' <summary>
        ''' Whether the line has been counted (stored as IsCounted).
        ''' </summary>
        Public Property Include() As Boolean Implements IStocktakeLine.Include
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Notes)
        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Bin)
        Public ReadOnly Property Bin() As String Implements IStocktakeLine.Bin
            Get
                Return GetProperty(_BinProperty)
            End Get
        End Property

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(Function(x) x.Tracking)
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Counted quantity less quantity on hand.
        ''' </summary>
        Public ReadOnly Property QuantityMoved() As Decimal
            Get
                Return Quantity - QuantityOnHand
            End Get
        End Property

        Public ReadOnly Property TotalCost() As Decimal Implements IStocktakeLine.TotalCost
            Get
                Return Decimal.Round(Quantity * UnitCost, 2, MidpointRounding.AwayFromZero)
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

        Public ReadOnly Property Group() As Integer Implements IStocktakeLine.Group
            Get
                Return ProductDetails.Group.Id
            End Get
        End Property

        Public ReadOnly Property SortCode() As Integer Implements IStocktakeLine.SortCode
            Get
                Return ProductDetails.SortCode.Id
            End Get
        End Property

        Public ReadOnly Property LastCost() As Decimal Implements IStocktakeLine.LastCost
            Get
                Return ProductDetails.LastCost
            End Get
        End Property

        Public ReadOnly Property CostingMethod() As InventoryCostingMethod Implements IStocktakeLine.CostingMethod
            Get
                Return ProductDetails.CostingMethod
            End Get
        End Property

        Public ReadOnly Property ProductCode() As String Implements IStocktakeLine.ProductCode
            Get
                Return ProductDetails.Code
            End Get
        End Property

        Public ReadOnly Property ProductDescription() As String Implements IStocktakeLine.ProductDescription
            Get
                Return ProductDetails.Description
            End Get
        End Property

        Public ReadOnly Property ProductSortCodeAndDescription() As String Implements IStocktakeLine.ProductSortCodeAndDescription
            Get
                Return String.Format("{0} - {1}", ProductDetails.SortCode.Code, ProductDetails.SortCode.Description)
            End Get
        End Property

        Public ReadOnly Property ProductGroupCodeAndDescription() As String Implements IStocktakeLine.ProductGroupCodeAndDescription
            Get
                Return String.Format("{0} - {1}", ProductDetails.Group.Code, ProductDetails.Group.Description)
            End Get
        End Property

        Public ReadOnly Property CostingMethodDescription() As String Implements IStocktakeLine.CostingMethodDescription
            Get
                Return CostingMethod.ToString.ToFriendlyName
            End Get
        End Property

        Private ReadOnly Property RootParent() As IStockTransaction
            Get
                Return TryCast(Me.Parent, StocktakeLineList)?.RootParent
            End Get
        End Property

        Public ReadOnly Property InventoryPosting() As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                ' Stocktake postings are made by the stocktake procedures, not by the line.
                Return New List(Of IPostICTransactionLine)
            End Get
        End Property

#End Region

#Region " ITrackingTransactionLine "

        Private ReadOnly Property TrackedQuantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return Math.Abs(QuantityMoved)
            End Get
        End Property

        Private ReadOnly Property StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return QuantityMoved > 0
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.Stocktake
            End Get
        End Property

        Private ReadOnly Property TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return TransactionType.Stocktake
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property RuleState1() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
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
                Return If(RootParent Is Nothing, Date.MinValue, RootParent.TransactionDate)
            End Get
        End Property

        Private ReadOnly Property TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                Return If(RootParent Is Nothing, String.Empty, RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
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
                Return Include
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

        Public Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is reloaded only while fetching or before any rule state is set.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.Undefined Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            ' Points the tracking back at this line whenever it is replaced.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If
        End Sub

#End Region

#Region " ITransactionLine "

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
            ' Nothing to do per line: the stocktake posts its lines through its own merge.
        End Sub

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim result As StocktakeLine = Clone()
            result.LoadProperty(_IdProperty, GetNextId)
            result.MarkNew()
            Return result
        End Function

        Private Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkDirty(True)
        End Sub

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
            If Tracking IsNot Nothing Then
                Tracking.SerialNumbers.Clear()
                Tracking.LotNumbers.Clear()
            End If
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' A new line built from a row of [ic].[createStocktakeList].
        ''' </summary>
        Friend Shared Function NewObject(ByVal edr As ExtendedSafeDataReader) As StocktakeLine
            Return DataPortal.CreateChild(Of StocktakeLine)(edr)
        End Function

        ''' <summary>
        ''' A saved line read from [ic].[getStocktake].
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StocktakeLine
            Return DataPortal.FetchChild(Of StocktakeLine)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub LoadFields(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_QuantityOnHandProperty, .GetDecimal("QuantityOnHand"))
                LoadProperty(_ValueOnHandProperty, .GetDecimal("ValueOnHand"))
                LoadProperty(_UnitCostProperty, .GetDecimal("UnitCost"))
                LoadProperty(_OriginalUnitCostProperty, .GetDecimal("OriginalUnitCost"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_IncludeProperty, .GetBoolean("IsCounted"))
                If .HasField("BinNumber") Then LoadProperty(_BinProperty, .GetString("BinNumber"))
            End With
        End Sub

        Private Overloads Sub Child_Create(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, GetNextId)
            LoadFields(edr)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("StocktakeLineId"))
            LoadFields(edr)
            UpdateTrackingDetails(Me)
        End Sub

        Private Sub Child_Insert(ByVal parent As Stocktake, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As Stocktake, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As Stocktake, ByVal isPosted As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStocktakeLine]"
                    cmd.Parameters.AddWithValue("@StocktakeLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal parent As Stocktake, ByVal isPosted As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeStocktakeLine]"
                    Dim idParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@StocktakeLineId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@StocktakeId", parent.Id)
                        .AddWithValue("@ProductId", Product)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@Quantity", Quantity)
                        .AddWithValue("@QuantityOnHand", QuantityOnHand)
                        .AddWithValue("@ValueOnHand", ValueOnHand)
                        .AddWithValue("@UnitCost", UnitCost)
                        .AddWithValue("@OriginalUnitCost", OriginalUnitCost)
                        .AddWithValue("@Notes", If(Notes, String.Empty))
                        .AddWithValue("@IsCounted", Include)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@LastModifiedOn", Now)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                    End With
                    cmd.ExecuteNonQuery()
                    LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                End Using
            End Using
            ' Tracking details are written with the line, which they take as parent.
            FieldManager.UpdateChildren(Me, isPosted)
        End Sub

#End Region

    End Class

End Namespace
