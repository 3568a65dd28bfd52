' Represents one line of a stock transfer as a CSLA child object that moves a product quantity
' from a source to a destination, where each end is a location, a job or a service request
' depending on TransferType. Stored values live in registered property fields. Quantities, unit
' costs, volumes and masses are computed on demand from the unit of measure factor and cached
' product details. AddBusinessRules puts a guard rule on every property that halts later rules
' once the root transaction is processed, and changing the product fills in the quantity, unit,
' source and destination. Location details, postings, UpdateCost and SetLandedCost are overridable
' defaults or throwing stubs that derived line types fill in. Setting Tracking marks a changing
' flag, and the changed handler then calls UpdateCost.
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Linq
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Service.Material
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.UnitManagement

Namespace Inventory.Transaction

    ''' <summary>
    ''' Serializable is required because Copy relies on CSLA's Clone, which deep-copies the object
    ''' graph by serialization.
    ''' </summary>
    <Serializable()>
    Public Class StockTransferLine
        Inherits CalvefenGeneralBusinessBase(Of StockTransferLine)
        Implements IStockTransferLine,
                   Calvefen.Vision.Platform.Core.Transaction.IICTransactionLine,
                   ITrackingTransactionLine, IProductDetail, ICloneAsNew


#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Zero is also the value that UpdateProductRelatedProperties treats as no source or
        ''' destination chosen.
        ''' </summary>
        Public Const ELSEWHERE_LOCATION As Integer = 0

        ''' <summary>
        ''' No public setter exists; Copy and CloneAsNew give a line a fresh value from GetNextId.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Notes)
        Public Property Notes() As String Implements IStockTransferLine.Notes
            Get
                Return MyBase.GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The id's meaning depends on TransferType. Zero means unset, and a LocationToLocation
        ''' line whose destination equals its source is reset to zero during product defaulting.
        ''' </summary>
        Protected Shared ReadOnly _DestinationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Destination)
        Public Property Destination() As Integer Implements IStockTransferLine.Destination
            Get
                Return MyBase.GetProperty(_DestinationProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_DestinationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the display code of the destination
        ''' </summary>
        ''' <value>A string containing a combination of code and description</value>
        ''' <returns>A string containing a combination of code and description</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DestinationCode() As String
            Get
                ' The ends that are locations read DestinationLocationDetails. JobToLocation and
                ' ServiceToLocation instead read the job or service request through an interface
                ' cast on this instance, and fall back to an empty string when the cast fails or
                ' returns no details. Text is formatted as "code (description)", for example "MAIN
                ' (Main store)".
                Select Case TransferType
                    Case TransferType.LocationToLocation, TransferType.LocationToJob, TransferType.LocationToService
                        ' DestinationLocationDetails returns Nothing in this class, so without an
                        ' override this branch always yields an empty string.
                        Dim _location As LocationDetailInfo = DestinationLocationDetails
                        Return If(_location Is Nothing, String.Empty, String.Format("{0} ({1})", _location.Code, _location.Description))
                    Case TransferType.JobToLocation
                        Dim _job As IJobDetail = TryCast(Me, IJobDetail)
                        Dim info As JobDetailInfo = If(_job Is Nothing, Nothing, _job.JobDetails)
                        Return If(info Is Nothing, String.Empty, String.Format("{0} ({1})", info.Code, info.Description))
                    Case TransferType.ServiceToLocation
                        Dim _serviceRequest As IServiceRequestDetail = TryCast(Me, IServiceRequestDetail)
                        Dim info As ServiceRequestDetailInfo = If(_serviceRequest Is Nothing, Nothing, _serviceRequest.ServiceRequestDetails)
                        Return If(info Is Nothing, String.Empty, String.Format("{0} ({1})", info.ServiceRequestNumber, info.Description))
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        Protected Shared ReadOnly _SourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Source)
        Public Property Source() As Integer Implements IStockTransferLine.Source
            Get
                Return MyBase.GetProperty(_SourceProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_SourceProperty, value)
            End Set
        End Property

        Public ReadOnly Property SourceCode() As String
            Get
                ' Every type except LocationToService reads LocationDetails, which is Nothing
                ' unless overridden. LocationToService shows the service request number and
                ' description when this instance implements IServiceRequestDetail.
                Select Case TransferType
                    Case TransferType.LocationToLocation, TransferType.LocationToJob, TransferType.JobToLocation, TransferType.ServiceToLocation
                        Dim _location As LocationDetailInfo = LocationDetails
                        Return If(_location Is Nothing, String.Empty, String.Format("{0} ({1})", _location.Code, _location.Description))
                    Case TransferType.LocationToService
                        Dim _serviceRequest As IServiceRequestDetail = TryCast(Me, IServiceRequestDetail)
                        Dim info As ServiceRequestDetailInfo = If(_serviceRequest Is Nothing, Nothing, _serviceRequest.ServiceRequestDetails)
                        Return If(info Is Nothing, String.Empty, String.Format("{0} ({1})", info.ServiceRequestNumber, info.Description))
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' No member of this class assigns the field, so the value is whatever has been loaded into
        ''' it.
        ''' </summary>
        Protected Shared ReadOnly _DestinationStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.DestinationStockValue)
        ''' <summary>
        ''' Gets the value of the original destination stock
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DestinationStockValue() As Decimal Implements IStockTransferLine.DestinationStockValue
            Get
                Return MyBase.GetProperty(_DestinationStockValueProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Quantity)
        Public Property Quantity() As Decimal Implements IStockTransferLine.Quantity
            Get
                Return MyBase.GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to 4 decimals, away from zero, to match BaseQuantity's precision. For
                ' example, 2.34565 is stored as 2.3457.
                MyBase.SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Cost)
        Public Property Cost() As Decimal Implements IStockTransferLine.Cost
            Get
                Return MyBase.GetProperty(_CostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to the currency's decimal count, read on every set. With 2 decimals,
                ' 10.005 becomes 10.01. CanWriteProperty refuses this write unless the product
                ' uses average costing or the product is unknown.
                MyBase.SetProperty(_CostProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Feeds TrackedUnitCost together with LandedUnitCost.
        ''' </summary>
        Public ReadOnly Property UnitCost() As Decimal Implements IStockTransferLine.UnitCost
            Get
                If BaseQuantity = 0 Then Return 0
                ' Cost per base unit. For example, a cost of 120.00 on 2 units of factor 12 (24
                ' base units) gives 5.0000. A zero base quantity returns 0 instead of dividing.
                Return Decimal.Round((Cost / BaseQuantity), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property OriginalCost() As Decimal Implements IStockTransferLine.OriginalCost
            Get
                ' Derived rather than stored. For example, 24 base units at an original unit cost
                ' of 5.1234 give 122.9616, which rounds to 122.96 with 2 currency decimals.
                Return Decimal.Round(BaseQuantity * OriginalUnitCost, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' No setter exists; Child_Create is the only place here that loads it, copying it from the
        ''' source line.
        ''' </summary>
        Protected Shared ReadOnly _OriginalUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.OriginalUnitCost)
        Public ReadOnly Property OriginalUnitCost() As Decimal Implements IStockTransferLine.OriginalUnitCost
            Get
                Return MyBase.GetProperty(_OriginalUnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' A change runs IsValidProduct and then UpdateProductRelatedProperties, and rechecks
        ''' Quantity as a dependent property. A dirty product also makes DeleteOldTrackingDetails
        ''' remove the stored tracking.
        ''' </summary>
        Protected Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Product)
        Public Property Product() As Integer Implements IStockTransferLine.Product
            Get
                Return MyBase.GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_ProductProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Flags the transfer type
        ''' </summary>
        ''' <remarks>Defaults to location to location. It currently consider location to location as the standard way to stock transfer. Since the ability to return stock has been introduced into SPS,
        ''' returned stock is consider stock transfer from job/service to location.</remarks>
        Protected Shared ReadOnly _TransferTypeProperty As PropertyInfo(Of TransferType) = RegisterProperty(Of TransferType)(Function(x) x.TransferType, TransferType.LocationToLocation)
        ''' <summary>
        ''' Decides which end SourceCode and DestinationCode describe, which multipliers the volume
        ''' and mass totals use, and which ends product defaulting fills in.
        ''' </summary>
        Public Property TransferType() As TransferType Implements IStockTransferLine.TransferType
            Get
                Return MyBase.GetProperty(_TransferTypeProperty)
            End Get
            Set(ByVal value As TransferType)
                MyBase.SetProperty(_TransferTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The line number of the line
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LineNo() As Integer Implements IStockTransferLine.LineNo
            Get
                ' A line that is not attached to a list has no position and reports 0.
                If Me.Parent Is Nothing Then
                    Return 0
                End If

                ' Gives the 1-based position in the parent list, so the third item reports 3. If
                ' IndexOf returns -1, the result is 0.
                Return CType(Me.Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>
        ''' CanWriteProperty always denies writes to this property, and likewise to Stage and
        ''' CostCategory. Values must therefore arrive through LoadProperty, as in
        ''' SetDefaultCostCategory.
        ''' </summary>
        Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.CostCentre)
        Public Property CostCentre() As Integer Implements IStockTransferLine.CostCentre
            Get
                Return MyBase.GetProperty(_CostCentreProperty)
            End Get
            Set(ByVal Value As Integer)
                MyBase.SetProperty(_CostCentreProperty, Value)
            End Set
        End Property

        Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Stage)
        Public Property Stage() As Integer Implements IStockTransferLine.Stage
            Get
                Return MyBase.GetProperty(_StageProperty)
            End Get
            Set(ByVal Value As Integer)
                MyBase.SetProperty(_StageProperty, Value)
            End Set
        End Property

        Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.CostCategory)
        Public Property CostCategory() As Integer Implements IStockTransferLine.CostCategory
            Get
                Return MyBase.GetProperty(_CostCategoryProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_CostCategoryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of ProductDetailInfo) = RegisterProperty(Of ProductDetailInfo)(Function(x) x.ProductDetails)

        ''' <summary>
        ''' Every read asks DetailInfoCache for the current Product id instead of reading the
        ''' registered field, so the result follows Product as soon as it changes.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Product)
            End Get
        End Property

        ''' <summary>
        ''' This class returns a new empty list on each call, so it contributes no inventory
        ''' postings unless overridden.
        ''' </summary>
        Public Overridable ReadOnly Property InventoryPosting() As IEnumerable(Of Core.Transaction.IPostICTransactionLine) Implements Core.Transaction.IICTransactionLine.InventoryPosting
            Get
                Return New List(Of Core.Transaction.IPostICTransactionLine)
            End Get
        End Property

        ''' <summary>
        ''' Gets a reference to the tracking details
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(Function(x) x.Tracking)
        ''' <summary>
        ''' CanWriteProperty always denies this setter. UpdateTrackingDetails assigns it inside
        ''' BypassPropertyChecks, and PropertyHasChanged then links the tracking object back to this
        ''' line.
        ''' </summary>
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking, IStockTransferLine.Tracking
            Get
                Return MyBase.GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                MyBase.SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return Core.Enumerations.TransactionType.StockTransfer
            End Get
        End Property

        ''' <summary>
        ''' Returns the root parent to the object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property RootParent() As IStockTransaction
            Get
                ' The parent must be an IStockTransferLineList, otherwise the cast throws. A
                ' detached line returns Nothing, so callers must allow for a missing root.
                If Me.Parent IsNot Nothing Then
                    Return CType(Me.Parent, IStockTransferLineList).RootParent
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Flags the landed cost for the line (nessary to ensure originalcost and originalunit cost operates correctly)
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _LandedCost As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.LandedCost)
        ''' <summary>
        ''' Returns the landed cost of the line (or the cost of stock
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LandedCost() As Decimal
            Get
                ' No member here writes _LandedCost, so it stays zero unless loaded. SetLandedCost
                ' is the overridable entry point and throws in this class.
                Return MyBase.GetProperty(_LandedCost)
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of the unit cost of stock issue
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LandedUnitCost() As Decimal
            Get
                ' Uses the same base-unit division and 4-decimal rounding as UnitCost. For
                ' example, a landed cost of 12.00 over 24 base units gives 0.5000, and zero base
                ' units give 0.
                If BaseQuantity = 0 Then Return 0
                Return Decimal.Round((LandedCost / BaseQuantity), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' IsValidUoM requires this id to be one of the current product's units.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.UnitOfMeasure)
        Public Property UnitOfMeasure() As Integer Implements IStockTransferLine.UnitOfMeasure
            Get
                Return MyBase.GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(ByVal value As Integer)
                MyBase.SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.UnitOfMeasureFactor)
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal Implements IStockTransferLine.UnitOfMeasureFactor
            Get
                ' The factor comes from the product's own unit list, so ProductDetails must be
                ' non-null whenever this is read.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDetailsProperty As PropertyInfo(Of UnitOfMeasureDetailInfo) = RegisterProperty(Of UnitOfMeasureDetailInfo)(Function(x) x.UnitOfMeasureDetails)

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                ' Looked up in the shared cache by id on each read, like ProductDetails.
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDetailsProperty As PropertyInfo(Of CostCentreDetailInfo) = RegisterProperty(Of CostCentreDetailInfo)(Function(x) x.CostCentreDetails)

        Public ReadOnly Property CostCentreDetails() As CostCentreDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCentreDetailInfo)(CostCentre)
            End Get
        End Property

        Private Shared ReadOnly _StageDetailsProperty As PropertyInfo(Of StageDetailInfo) = RegisterProperty(Of StageDetailInfo)(Function(x) x.StageDetails)
        Public ReadOnly Property StageDetails() As StageDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StageDetailInfo)(Stage)
            End Get
        End Property

        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Charge)
        Public Property Charge() As Decimal Implements IStockTransferLine.Charge
            Get
                Return MyBase.GetProperty(_ChargeProperty)
            End Get
            Set(ByVal Value As Decimal)
                ' Rounds to currency decimals. CanWriteProperty always denies writes to Charge, so
                ' only loading code can change it.
                MyBase.SetProperty(_ChargeProperty, Decimal.Round(Value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property BaseQuantity() As Decimal Implements IStockTransferLine.BaseQuantity
            Get
                ' Converts to base units. For example, 2 boxes with a factor of 12 give 24.0000.
                ' UnitCost, LandedUnitCost, OriginalCost, the volume and mass totals and the
                ' tracked quantity all build on this value.
                Return Decimal.Round((Quantity * UnitOfMeasureFactor), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns False when the parent is not an IStockTransferLineList, including when there is
        ''' no parent, because TypeOf on Nothing is False.
        ''' </summary>
        Protected ReadOnly Property ParentProcessed() As Boolean
            Get
                'If the parent is not the tradedetailslist, then it is ok ?
                If TypeOf Me.Parent Is IStockTransferLineList = False Then
                    Return False
                End If

                'Check to see if the parent is being or has already been processed
                Return CType(CType(Me.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed
            End Get
        End Property

        ''' <summary>
        ''' Flags the current status of the system landing costs handling
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overridable ReadOnly Property ApplyLandingCost() As Boolean
            Get
                ' This class never applies landing costs; overrides decide otherwise.
                Return False
            End Get
        End Property

        Public ReadOnly Property TotalVolumeOut As Volume
            Get
                ' A product without a volume yields zero in the root transaction's default volume
                ' unit, which requires the line to be attached to an IStockTransferLineList.
                If ProductDetails.Volume Is Nothing Then
                    Return New Volume With {.Value = 0, .Measure = CType(Me.Parent, IStockTransferLineList).RootParent.Defaults.IC.VolumeUnit}
                Else
                    ' Multiplies base units by unit volume and the outgoing multiplier. For
                    ' example, 24 units at 0.5 each give 12 for LocationToLocation and 0 for
                    ' JobToLocation.
                    Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value * MultiplierOut, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public ReadOnly Property TotalWeightOut As Mass
            Get
                ' Mirrors the volume case: no product mass gives zero in the root's default mass
                ' unit, so an attached parent is required.
                If ProductDetails.Mass Is Nothing Then
                    Return New Mass With {.Value = 0, .Measure = CType(Me.Parent, IStockTransferLineList).RootParent.Defaults.IC.MassUnit}
                Else
                    Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value * MultiplierOut, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Private ReadOnly Property MultiplierOut As Integer
            Get
                ' Stock leaves a location for the three location-sourced types. Returns from a job
                ' or service count nothing outgoing. Any other value falls through, and the
                ' property returns Integer's default of 0.
                Select Case TransferType
                    Case TransferType.LocationToLocation, TransferType.LocationToJob, TransferType.LocationToService : Return 1
                    Case TransferType.JobToLocation, TransferType.ServiceToLocation : Return 0
                End Select
            End Get
        End Property

        Public ReadOnly Property TotalVolumeIn As Volume
            Get
                If ProductDetails.Volume Is Nothing Then
                    Return New Volume With {.Value = 0, .Measure = CType(Me.Parent, IStockTransferLineList).RootParent.Defaults.IC.VolumeUnit}
                Else
                    ' Same formula as TotalVolumeOut, but uses MultiplierIn, so stock sent to a
                    ' job or service adds nothing incoming.
                    Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value * MultiplierIn, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public ReadOnly Property TotalWeightIn As Mass
            Get
                If ProductDetails.Mass Is Nothing Then
                    Return New Mass With {.Value = 0, .Measure = CType(Me.Parent, IStockTransferLineList).RootParent.Defaults.IC.MassUnit}
                Else
                    ' Same formula as TotalWeightOut, but uses MultiplierIn.
                    Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value * MultiplierIn, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Private ReadOnly Property MultiplierIn As Integer
            Get
                ' Only LocationToJob and LocationToService bring nothing into a location. Every
                ' other type counts 1, so LocationToLocation appears in both the in and out
                ' totals.
                Select Case TransferType
                    Case TransferType.LocationToJob, TransferType.LocationToService : Return 0
                    Case Else : Return 1
                End Select
            End Get
        End Property

#End Region

#Region " Copy "

        ''' <summary>
        ''' Copies the current line to a new trade line
        ''' </summary>
        ''' <returns>A copy of the trade line information as a new trade line</returns>
        ''' <remarks></remarks>
        Public Function Copy() As Core.Transaction.ITransactionLine Implements Core.Transaction.ITransactionLine.Copy
            ' Clone yields a deep copy that still carries this line's Id and state. The Id and new
            ' state must be replaced before the copy is used.
            Dim result As StockTransferLine = Clone()
            'Update the new identifier
            result.LoadProperty(_IdProperty, GetNextId)
            ' Marking the copy new makes it save as an insert instead of updating the original's
            ' row. The rules then run in the OnFetch state, which skips product defaulting in
            ' UpdateProductRelatedProperties.
            result.MarkNew()
            result.CheckRules(ValidationRuleState.OnFetch)
            Return result
        End Function

        ''' <summary>
        ''' Passing True to MarkDirty suppresses the change notification that CSLA would otherwise
        ''' raise.
        ''' </summary>
        Private Sub MarkAsDirty() Implements Core.Transaction.ITransactionLine.MarkAsDirty
            MarkDirty(True)
        End Sub

#End Region

#Region " Tracking Details "

        ''' <summary>
        ''' The base handling runs first. When Tracking was the property that changed, the new
        ''' tracking object's TrackingTransactionLine is pointed at this line. A null value is
        ''' skipped.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_TrackingProperty.Name) Then
                If Tracking IsNot Nothing Then
                    Tracking.TrackingTransactionLine = Me
                End If
            End If
        End Sub


#End Region

#Region " Stock Setup "

        ''' <summary>
        ''' DoProcess, OnBeforeInsertUpdate and OnAfterInsertUpdate are empty here, so they have an
        ''' effect only when a derived line overrides them.
        ''' </summary>
        Public Overridable Sub DoProcess() Implements Core.Transaction.ITransactionLine.DoProcess
        End Sub

        Protected Overridable Sub OnBeforeInsertUpdate(ByVal isPosted As Boolean)
        End Sub

        Protected Overridable Sub OnAfterInsertUpdate(ByVal isPosted As Boolean)
        End Sub

        ''' <summary>
        ''' Runs only when Product, Source or Destination is dirty; the TypeOf test always holds
        ''' because this class implements ITrackingTransactionLine. The stored procedure is given
        ''' the transaction type, the line id and the current Product and Source values.
        ''' </summary>
        Protected Sub DeleteOldTrackingDetails(ByVal transactionLineId As Integer)
            'If open transaction and the line is tracking and the product has changed therefore the tracking is no longer valid
            'delete the old tracking records and add new tracking records based on the product selected
            If TypeOf Me Is ITrackingTransactionLine AndAlso
                (FieldManager.IsFieldDirty(_ProductProperty) OrElse
                FieldManager.IsFieldDirty(_SourceProperty) OrElse
                FieldManager.IsFieldDirty(_DestinationProperty)) Then

                'delete the transaction line tracking info
                Core.Data.ScalarCommand.ExecuteNonQuery(
                        "[ic].[deleteTransactionLineTrackingDetails]",
                        New Dictionary(Of String, Object) From {{"@TransactionTypeId", TransactionType},
                                                                {"@TransactionLineId", transactionLineId},
                                                                {"@ProductId", Product},
                                                                {"@LocationId", Source}},
                        False)
            End If
        End Sub

        ''' <summary>
        ''' Private interface entry point that forwards to the protected method, so callers working
        ''' through IStockTransferLine reach the same logic.
        ''' </summary>
        Private Sub DeleteOldTrackingDetails1(transactionLineId As Integer) Implements IStockTransferLine.DeleteOldTrackingDetails
            Me.DeleteOldTrackingDetails(transactionLineId)
        End Sub


        ''' <summary>
        ''' Runs every rule in the OnFetch state. UpdateProductRelatedProperties returns early
        ''' whenever RuleState is not Undefined.
        ''' </summary>
        Public Sub ValidateNewLine() Implements IStockTransferLine.ValidateNewLine
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' The three posting methods are empty here, so a base line adds no general ledger, job or
        ''' service postings to the output lists.
        ''' </summary>
        Friend Overridable Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of Core.Transaction.IPostGLTransactionLine))
        End Sub

        Friend Overridable Sub AddJobLedgerPostings(ByVal output As List(Of Core.Transaction.IPostJCTransactionLine))
        End Sub

        Friend Overridable Sub AddServiceLedgerPostings(ByVal output As List(Of Core.Transaction.IPostSVTransactionLine))
        End Sub

#End Region

#Region " Cost Category Handling "

        ''' <summary>
        ''' Chooses the active Materials category with the lowest Code; codes MAT02 and MAT01 give
        ''' MAT01. When none exists, it loads 0. LoadProperty is needed because CanWriteProperty
        ''' denies public writes to CostCategory. CheckRules then validates the value that was
        ''' loaded.
        ''' </summary>
        Protected Sub SetDefaultCostCategory()
            Dim costCategoryInfo As CostCategoryLookupInfoList = CostCategoryLookupInfoList.GetList()

            Dim value As CostCategoryLookupInfo = (From o In costCategoryInfo
                                                   Order By o.Code
                                                   Where o.BaseCategoryType = BaseCostCategory.Materials AndAlso o.Active
                                                   Select o).FirstOrDefault()

            If value IsNot Nothing Then
                LoadProperty(_CostCategoryProperty, value.Id)
            Else
                LoadProperty(_CostCategoryProperty, 0)
            End If

            CheckRules(_CostCategoryProperty)
        End Sub

#End Region

#Region " Update Costs "


        ''' <summary>
        ''' CostCentre, Stage, CostCategory, Charge and Tracking are always denied. Cost is denied
        ''' only when product details exist and the costing method is not Average, so an unknown
        ''' product still lets Cost be written. Every other property goes to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_CostCentreProperty.Name) _
                OrElse propertyName.Equals(_StageProperty.Name) _
                OrElse propertyName.Equals(_CostCategoryProperty.Name) Then Return False

            If propertyName.Equals(_ChargeProperty.Name) Then Return False

            'Only override the updating of cost if the costing method is average
            If propertyName.Equals(_CostProperty.Name) AndAlso Not ProductDetails Is Nothing AndAlso Not ProductDetails.CostingMethod = InventoryCostingMethod.Average Then Return False

            'Preven the setting of tracking property when unauthorised
            If propertyName.Equals(_TrackingProperty.Name) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Pairs with OnPropertyChanging: a Tracking change recalculates cost only if the changing
        ''' flag was set first. The flag is cleared afterwards, so UpdateCost runs once per change.
        ''' Because the base UpdateCost throws, a derived line must override it before Tracking can
        ''' change through this path.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            If propertyName.Equals(_TrackingProperty.Name) Then
                If TrackingIsChanging Then
                    UpdateCost()
                End If
                TrackingIsChanging = False
            End If
            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Sets the flag before the base raises the changing event. UpdateProductRelatedProperties
        ''' also reads this flag and skips product defaulting while a tracking change is under way.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanging(propertyName As String)
            If propertyName.Equals(_TrackingProperty.Name) Then
                TrackingIsChanging = True
            End If
            MyBase.OnPropertyChanging(propertyName)
        End Sub

        Protected Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        ''' <summary>
        ''' Throws in this class, so any path that calls it requires a derived line to override it.
        ''' </summary>
        Protected Overridable Sub UpdateCost(Optional ByVal propertyName As String = "")
            Throw New NotImplementedException("Class must implement the update costs method")
        End Sub

        Friend Overridable Sub SetLandedCost(value As Decimal)
            Throw New NotImplementedException("Class must implement the set landed cost method")
        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Adds the processed-transaction guard to every registered property at priority -5, so
            ' it runs ahead of the rules added below and can stop them.
            For Each prp In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(AddressOf PreventValidationRulesWhenProcessed, prp, -5)
            Next

            ' Product validity is checked at priority 0, before the defaulting rule at priority 1,
            ' so the defaults are filled from a product that has already been validated.
            ValidationRules.AddRule(AddressOf IsValidProduct, _ProductProperty, 0)
            ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _ProductProperty, 1)
            ValidationRules.AddRule(AddressOf IsValidUoM, _UnitOfMeasureProperty)

            ' Changing Product also reruns Quantity's rules, because defaulting can set Quantity
            ' to 1.
            ValidationRules.AddDependentProperty(_ProductProperty, _QuantityProperty)
        End Sub

        ''' <summary>
        ''' If the transaction has already been processed, then the amount should not be modified!
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As StockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A line without a root gets Nothing here, so its rules run normally.
            Dim _processable As Core.Transaction.IProcessable = CType(target.RootParent, Core.Transaction.IProcessable)
            If _processable IsNot Nothing Then
                Dim _isProcessed As Boolean? = _processable.IsProcessed
                ' Rules stop when IsProcessed has no value, or when it is True and the root does
                ' not allow writes after processing. Processed True with AllowWriteAfterProcess
                ' False gives True AndAlso True, so processing stops. Processed False
                ' short-circuits to False, so the rules run. The guard returns True so that it is
                ' never itself a broken rule.
                If Not _isProcessed.HasValue OrElse _
                    (_isProcessed.GetValueOrDefault AndAlso Not target.RootParent?.AllowWriteAfterProcess).GetValueOrDefault(False) Then
                    e.StopProcessing = True
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads the named property by late binding and checks it with RequiredAttribute. The
        ''' attribute's message is set as the description before the result is known.
        ''' </summary>
        Protected Shared Function IsRequired(target As IStockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            Dim _rule As New RequiredAttribute
            e.Description = _rule.ErrorMessage
            Return _rule.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        ''' <summary>
        ''' The common cost-category check runs first. The cached category must then have the
        ''' Materials base category, and a failure names the rejected enum value in the message.
        ''' </summary>
        Public Shared Function ValidCostCategory(target As IStockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            If Not CommonRules.ValidCostCategory(target, e) Then Return False

            Dim costCategoryDetails As CostCategoryDetailInfo = DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(target.CostCategory)
            e.Description = String.Format("The {0} base category is not allowed on this line", System.Enum.GetName(GetType(BaseCostCategory), costCategoryDetails.BaseCategory))

            Return costCategoryDetails.BaseCategory = BaseCostCategory.Materials
        End Function

        Public Shared Function UpdateProductRelatedProperties(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Skips all work outside the Undefined rule state and while Tracking is changing, and
            ' always returns True, so this rule fills in values but never breaks.
            If target.RuleState <> ValidationRuleState.Undefined OrElse target.TrackingIsChanging Then Return True

            If target.FieldManager.IsFieldDirty(_ProductProperty) Then
                ' A new product on a line with zero quantity starts at 1 unit.
                If target.Quantity = 0 Then
                    target.Quantity = 1
                End If

                ' Prefers the product's base unit, then the last unit in its list, and sets 0 when
                ' the product has none.
                Dim _unitOfMeasure As ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.Base)
                _unitOfMeasure = If(_unitOfMeasure Is Nothing, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(), _unitOfMeasure)
                target.UnitOfMeasure = If(_unitOfMeasure Is Nothing, 0, _unitOfMeasure.Id)

                Dim firstLocation As ProductLocationDetailInfo = Nothing
                ' For transfers that leave a location, the source is filled only when neither
                ' source nor destination is set. It becomes the product location with the lowest
                ' code, and that choice is remembered in firstLocation.
                If target.TransferType = TransferType.LocationToLocation OrElse target.TransferType = TransferType.LocationToJob OrElse target.TransferType = TransferType.LocationToService Then
                    If target.Source = 0 AndAlso target.Destination = 0 Then
                        firstLocation = target.ProductDetails.ProductLocations.OrderBy(Function(obj) obj.Code).FirstOrDefault()
                        target.Source = If(firstLocation Is Nothing, 0, firstLocation.Id)
                    End If
                    target.CheckRules(_SourceProperty)
                End If
                If target.TransferType = TransferType.LocationToLocation OrElse target.TransferType = TransferType.JobToLocation OrElse target.TransferType = TransferType.ServiceToLocation Then
                    If target.Destination = 0 Then
                        ' The destination is the first product location whose code sorts after the
                        ' source chosen above. If the source was not chosen in this call,
                        ' firstLocation is Nothing, so any non-empty code qualifies. With codes
                        ' A01, B02 and C03 and nothing set, source becomes A01 and destination
                        ' becomes B02.
                        firstLocation = target.ProductDetails.ProductLocations.OrderBy(Function(obj) obj.Code).FirstOrDefault(Function(o) String.Compare(o.Code, If(target.Source > 0 AndAlso firstLocation IsNot Nothing, firstLocation.Code, String.Empty)) > 0)
                        target.Destination = If(firstLocation Is Nothing, 0, firstLocation.Id)
                    End If
                    target.CheckRules(_DestinationProperty)
                End If

                ' A location-to-location line cannot keep the same location at both ends, so a
                ' destination equal to the source is cleared to 0 for the user to pick.
                If target.TransferType = TransferType.LocationToLocation AndAlso target.Source = target.Destination Then target.Destination = 0
            End If

            Return True
        End Function

        ''' <summary>
        ''' Skips the check once the root is processed. Otherwise it applies only to
        ''' IJobTransferLine instances, whose job must be valid and active.
        ''' </summary>
        Protected Shared Function IsValidJob(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            'If the parent has already been processed, ignore changes
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed Then
                Return True
            End If

            If TypeOf target Is IJobTransferLine Then
                e.Description = "A valid job must be selected"
                Return CType(target, IJobTransferLine).JobDetails.IsValid AndAlso CType(target, IJobTransferLine).JobDetails.Active
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fails when the job is flagged to stop costs. A hold reason that is not blank after
        ''' trimming is appended on a new line of the message.
        ''' </summary>
        Protected Shared Function StopCostsValidated(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            'If the parent has already been processed, ignore changes
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed Then
                Return True
            End If

            If TypeOf target Is IJobTransferLine AndAlso CType(target, IJobTransferLine).JobDetails.StopCosts Then

                If CType(target, IJobTransferLine).JobDetails.HoldReason.Trim() <> String.Empty Then
                    e.Description = String.Format("Job is flagged to stop costs! {0} Reason: {1}", Environment.NewLine, CType(target, IJobTransferLine).JobDetails.HoldReason)
                Else
                    e.Description = "Job is flagged to stop costs!"
                End If

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Follows IsValidJob's pattern for IServiceTransferLine: the service request must be valid
        ''' and active unless the root is processed.
        ''' </summary>
        Protected Shared Function IsValidServiceRequest(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean

            'If the parent has already been processed, ignore changes
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed Then
                Return True
            End If

            If TypeOf target Is IServiceTransferLine Then
                e.Description = "A valid service request must be selected"
                Return CType(target, IServiceTransferLine).ServiceRequestDetails.IsValid AndAlso CType(target, IServiceTransferLine).ServiceRequestDetails.Active
            End If

            Return True
        End Function

        ''' <summary>
        ''' After the common product check, the product must also be a diminishing stock item.
        ''' </summary>
        Private Shared Function IsValidProduct(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            'If the parent has already been processed, ignore changes
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed Then
                Return True
            End If

            If Not CommonRules.ValidProduct(target, e) Then Return False
            If Not target.ProductDetails.IsDiminishingStock Then e.Description = "The product must be a diminishing stock item" : Return False
            Return True
        End Function

        ''' <summary>
        ''' After the common unit check, the unit id must be one of the product's own units, so a
        ''' unit valid for another product still fails.
        ''' </summary>
        Private Shared Function IsValidUoM(target As StockTransferLine, e As Csla.Validation.RuleArgs) As Boolean
            'If the parent has already been processed, ignore changes
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, Core.Transaction.IProcessable).IsProcessed Then
                Return True
            End If

            If Not CommonRules.ValidUnitOfMeasure(target, e) Then Return False

            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return False
            End If

            Return True
        End Function


#End Region

#Region " Tracking "

        ''' <summary>
        ''' Tracking is refreshed only while the line is being fetched or has no rule state.
        ''' BypassPropertyChecks lets the assignment pass the CanWriteProperty denial on Tracking.
        ''' </summary>
        Public Sub UpdateTrackingDetails(ByVal target As Core.Transaction.ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.Undefined Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(CType(target, ITrackingTransactionLine))
                End Using
            End If
        End Sub

        Protected ReadOnly Property IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                ' Tracking on stock in is required, using StockIn, which is True here. Allowed
                ' tracking on stock in includes the line directly. Otherwise the result depends on
                ' DestinationLocationDetails.IsValid, which needs an override that returns a
                ' non-null object.
                If ProductDetails.IsTrackingRequired(StockIn) Then
                    If ProductDetails.AllowTrackingOnStockIn Then
                        Return True
                    Else
                        Return Not DestinationLocationDetails.IsValid
                    End If
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#End Region

#Region " Mirroring Methods "

        'Methods which the inheritting classes have to implement
#Region " Common Methods "

        ''' <summary>
        ''' LocationDetails, SourceLocationDetails and DestinationLocationDetails return Nothing
        ''' here, so SourceCode, DestinationCode and IncludedInStockTransfer depend on overrides for
        ''' real values.
        ''' </summary>
        Public Overridable ReadOnly Property LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Stock Transfer Properties "

        Public Overridable ReadOnly Property SourceLocationDetails() As LocationDetailInfo
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable ReadOnly Property StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return True
            End Get
        End Property

#End Region

#End Region

#Region " Implements "

#Region " ITrackingTransactionLine "

        ''' <summary>
        ''' Tracking counts base units, so 2 boxes with a factor of 12 report 24.
        ''' </summary>
        Private ReadOnly Property TrackedQuantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return BaseQuantity
            End Get
        End Property

        Public ReadOnly Property TransactionParent As Core.Transaction.ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        ''' <summary>
        ''' Not used as we have GUID tracking at the line level
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType() As Core.Enumerations.TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return Core.Enumerations.TransactionType.Journal
            End Get
        End Property

        Private ReadOnly Property RuleState1() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState()
            End Get
        End Property

        ''' <summary>
        ''' Only used to support customer tracking
        ''' </summary>
        ''' <value>Returns a value of zero (or not used here)</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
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

        ''' <summary>
        ''' Only used to support job tracking
        ''' </summary>
        ''' <value>The nulled jobid or 0 if invalid</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                ' Returns 0 only when the line is not an IJobTransferLine. For a job line,
                ' JobDetails must be non-null, because the null-conditional guards only the cast.
                Return If(TryCast(Me, IJobTransferLine)?.JobDetails.Id, 0)
            End Get
        End Property

        ''' <summary>
        ''' Only used to support service tracking
        ''' </summary>
        ''' <value>The nulled serviceitemid or 0 if invalid</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                ' Returns 0 when the line is not an IServiceTransferLine. Otherwise
                ' ServiceRequestDetails and its ServiceItem must both be non-null.
                Return If(TryCast(Me, IServiceTransferLine)?.ServiceRequestDetails.ServiceItem.Id, 0)
            End Get
        End Property

        ''' <summary>
        ''' Only used to support service tracking
        ''' </summary>
        ''' <value>The nulled servicerequestid or 0 if invalid</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return If(TryCast(Me, IServiceTransferLine)?.ServiceRequestDetails.Id, 0)
            End Get
        End Property

        ''' <summary>
        ''' Returns the transaction date, otherwise returns the minimum date
        ''' </summary>
        ''' <returns></returns>
        Private ReadOnly Property TransactionDate() As DateTime Implements ITrackingTransactionLine.TransactionDate
            Get
                If RootParent IsNot Nothing Then
                    Return RootParent.TransactionDate
                End If

                Return Date.MinValue
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Adds the two per-base-unit costs; 5.0000 plus 0.5000 gives 5.5000.
                Return UnitCost + LandedUnitCost
            End Get
        End Property

        Private ReadOnly Property TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                If RootParent IsNot Nothing Then
                    Return RootParent.TransactionNumber
                End If
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Delegates to the product, so the answer changes whenever Product changes.
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        Private ReadOnly Property IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Turns this instance into an unsaved line with a fresh Id. It then finds the first public
        ''' property of type TransactionLineTracking by reflection, which is Tracking, and clears
        ''' its serial and lot numbers so the clone does not claim the original's tracked items.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId)

            If TypeOf Me Is ITrackingTransactionLine Then
                Dim pi = Me.GetType.GetProperties.First(Function(obj) obj.PropertyType Is GetType(TransactionLineTracking))
                If pi IsNot Nothing AndAlso pi.GetValue(Me, Nothing) IsNot Nothing Then
                    CType(pi.GetValue(Me, Nothing), TransactionLineTracking).SerialNumbers.Clear()
                    CType(pi.GetValue(Me, Nothing), TransactionLineTracking).LotNumbers.Clear()
                End If
            End If
        End Sub
#End Region

#Region " Constructor & Initialisation Methods "

        Protected Sub New()
            ' Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and EndEdit
            ' calls do not take edit snapshots of the line.
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Copies product, quantity, cost, notes, original unit cost and unit from another line
        ''' with LoadProperty. This skips setter rounding, rules and write checks, so the values
        ''' arrive unchanged. Source, destination and TransferType keep their defaults, so
        ''' TransferType is LocationToLocation.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As IStockTransferLine)
            'Load the information from the source
            LoadProperty(_ProductProperty, source.Product)
            LoadProperty(_QuantityProperty, source.Quantity)
            LoadProperty(_CostProperty, source.Cost)
            LoadProperty(_NotesProperty, source.Notes)
            LoadProperty(_OriginalUnitCostProperty, source.OriginalUnitCost)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)

            'Load the cost at the standard cost
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Data Access "
#End Region

    End Class

End Namespace
