' Represents one outstanding purchase order as a read-only row, filled from the current data
' reader record. GetObject hands the reader to DataPortal.FetchChild, which runs Child_Fetch to
' load the five order columns. OutstandingOrderInfoList calls GetObject once per row after
' advancing the reader. TransactionType is fixed rather than read from the data, so these rows can
' share controls with other transaction kinds.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

	<Serializable()> _
	Public Class OutstandingOrderInfo
		Inherits CalvefenReadOnlyBase(Of OutstandingOrderInfo)


#Region " Business Methods "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As OutstandingOrderInfo) c.Id)

		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As OutstandingOrderInfo) c.OrderNumber)
		Public ReadOnly Property OrderNumber() As String
			Get
				Return GetProperty(_OrderNumberProperty)
			End Get
		End Property

		Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As OutstandingOrderInfo) c.Reference)
		Public ReadOnly Property Reference() As String
			Get
				Return GetProperty(_ReferenceProperty)
			End Get
		End Property

		Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As OutstandingOrderInfo) c.TransactionDate)
		Public ReadOnly Property TransactionDate() As DateTime
			Get
				Return GetProperty(_TransactionDateProperty)
			End Get
		End Property

		Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As OutstandingOrderInfo) c.Total)
		Public ReadOnly Property Total() As Decimal
			Get
				Return (GetProperty(_TotalProperty))
			End Get
		End Property

		''' <summary>
		''' Transaction Type Property is always return PurchaseOrder. 
		''' (This property Used in Control Which Can be used on Order and Contract Transactions).
		''' </summary>
		Public ReadOnly Property TransactionType() As Enumerations.TransactionType
			Get
				' Fixed to PurchaseOrder for every instance; no column is read for it.
				Return (Enumerations.TransactionType.PurchaseOrder)
			End Get
		End Property

#End Region

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods
		End Sub

		''' <summary>
		''' The reader must already be positioned on a row. FetchChild creates the object and passes
		''' the reader to Child_Fetch.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader) As OutstandingOrderInfo
			Return (DataPortal.FetchChild(Of OutstandingOrderInfo)(dr))
		End Function

#End Region

#Region " Data Access "

		Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
			' Load data
			With edr
				' Id and OrderNumber come from the PurchaseOrderId and PurchaseOrderNumber
				' columns. The result set must carry every column name read in this block.
				LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
				LoadProperty(_OrderNumberProperty, .GetString("PurchaseOrderNumber"))
				LoadProperty(_ReferenceProperty, .GetString("Reference"))
				LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
				LoadProperty(_TotalProperty, .GetDecimal("Total"))

			End With
		End Sub

#End Region

	End Class

End Namespace
