' Defines a transaction line whose stock can be tracked, combining ITransactionLine and
' IProductDetail. It supplies what tracking reads: quantity, stock direction, source and
' destination locations, the parent transaction and type, the source document and line, parties,
' date, number and tracked unit cost. It also has flags for when tracking is written, updated or
' changing, and whether the line is part of a stocktake or a stock transfer.
Imports Calvefen.Vision.Platform.Inventory
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Transaction

	Public Interface ITrackingTransactionLine
        Inherits ITransactionLine, IProductDetail

#Region " Properties "

        ReadOnly Property TransactionLineId() As Integer
        ReadOnly Property LocationDetails() As LocationDetailInfo
        ReadOnly Property DestinationLocationDetails() As LocationDetailInfo

		''' <summary>
		''' Settable, so the tracking instance attached to a line can be replaced. The other data
		''' members here are read-only.
		''' </summary>
		Property Tracking() As TransactionLineTracking

		ReadOnly Property Quantity() As Decimal

		ReadOnly Property TransactionType() As TransactionType
        ReadOnly Property TransactionParent() As ITransaction
        ''' <summary>
        ''' A Boolean for stock direction. It is read together with Quantity, which has no sign
        ''' convention stated by this contract.
        ''' </summary>
        ReadOnly Property StockIn() As Boolean

		ReadOnly Property SourceDocumentType() As TransactionType

		ReadOnly Property SourceDocumentLineId() As Integer

        ReadOnly Property RuleState As ValidationRuleState

        ReadOnly Property TrackedUnitCost() As Decimal

        ReadOnly Property TransactionDate() As Date
        ReadOnly Property TransactionNumber() As String

        ReadOnly Property CustomerId() As Integer
        ReadOnly Property SupplierId() As Integer
        ReadOnly Property JobId() As Integer
        ReadOnly Property ServiceRequestId() As Integer
        ReadOnly Property ServiceItemId() As Integer


        ReadOnly Property WriteTrackingOnProcess() As Boolean

        ReadOnly Property UpdateTracking() As Boolean
        ''' <summary>
        ''' This is the only settable flag among the tracking flags. WriteTrackingOnProcess,
        ''' UpdateTracking, IncludedInStocktake and IncludedInStockTransfer are read-only.
        ''' </summary>
        Property TrackingIsChanging() As Boolean

        ReadOnly Property IncludedInStocktake() As Boolean
        ReadOnly Property IncludedInStockTransfer() As Boolean

        ''' <summary>
        ''' The Description attribute is metadata only. Nothing in this contract stops ChildLineId
        ''' from being read on other lines.
        ''' </summary>
        <Description("Intended for use only with tracked components only")>
        ReadOnly Property ChildLineId() As Integer


#End Region

#Region " Methods "

        ''' <summary>
        ''' Takes another tracking line as its target, mirroring the same method on
        ''' ITrackingAssemblyComponent.
        ''' </summary>
        Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine)

#End Region

    End Interface

End Namespace
