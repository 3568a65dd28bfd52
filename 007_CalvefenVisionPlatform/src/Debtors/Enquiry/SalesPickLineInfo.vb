Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enumerations
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Enquiry
''' <summary>
''' A single picking line.
''' </summary>
<Serializable()> _
Public Class SalesPickLineInfo
    Inherits CalvefenReadOnlyBase(Of SalesPickLineInfo)
    Implements IEnquiryDetail


#Region " Properties "

    ''' <summary>
    ''' Loaded from SalesPickLineId, so this identifies the line itself; the pick header it belongs
    ''' to is SalesPickId.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            ' GetProperty returns the value that Child_Fetch stored through _IdProperty; nothing
            ' here reads the database again.
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' Protected, unlike the other property fields, which are Private, so a derived class can read
    ''' or load the line id through this PropertyInfo.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' This header id, not the line Id, is what the enquiry detail reports as the transaction, so
    ''' drill-down opens the whole pick.
    ''' </summary>
    Public ReadOnly Property SalesPickId As Integer
        Get
            ' Loaded from the SalesPickId column, so every line of the same pick carries the same
            ' value here.
            Return GetProperty(_SalesPickIdProperty)
        End Get
    End Property
    ''' <summary>
    ''' The lambda names SalesPickId, which ties this PropertyInfo to that property; each field
    ''' below follows the same pattern for its own property.
    ''' </summary>
    Private Shared _SalesPickIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesPickId)

    ''' <summary>
    ''' This is the pick's text number, loaded separately from the integer SalesPickId, so the two
    ''' can be shown or matched independently.
    ''' </summary>
    Public ReadOnly Property SalesPickNumber As String
        Get
            Return GetProperty(_SalesPickNumberProperty)
        End Get
    End Property
    Private Shared _SalesPickNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesPickNumber)

    ''' <summary>
    ''' Held apart from DeliveryDate further down; each date comes from its own column.
    ''' </summary>
    Public ReadOnly Property TransactionDate As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property
    Private Shared _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

    ''' <summary>
    ''' Reported as the IEnquiryDetail ObjectId, where it pairs with ObjectType.Product.
    ''' </summary>
    Public ReadOnly Property ProductId As Integer
        Get
            Return GetProperty(_ProductIdProperty)
        End Get
    End Property
    Private Shared _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)

    ''' <summary>
    ''' Code and description come from the same row as ProductId, so showing the product needs no
    ''' further load from this object.
    ''' </summary>
    Public ReadOnly Property ProductCode As String
        Get
            Return GetProperty(_ProductCodeProperty)
        End Get
    End Property
    Private Shared _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)

    Public ReadOnly Property ProductDescription As String
        Get
            Return GetProperty(_ProductDescriptionProperty)
        End Get
    End Property
    Private Shared _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)

    ''' <summary>
    ''' Both unit-of-measure values are plain text from the row; there is no unit id property,
    ''' unlike product and location.
    ''' </summary>
    Public ReadOnly Property UnitOfMeasureCode As String
        Get
            Return GetProperty(_UnitOfMeasureCodeProperty)
        End Get
    End Property
    Private Shared _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)

    Public ReadOnly Property UnitOfMeasureDescription As String
        Get
            Return GetProperty(_UnitOfMeasureDescriptionProperty)
        End Get
    End Property
    Private Shared _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)

    ''' <summary>
    ''' Location uses the same id, code and description trio as product, each loaded from its own
    ''' column.
    ''' </summary>
    Public ReadOnly Property LocationId As Integer
        Get
            Return GetProperty(_LocationIdProperty)
        End Get
    End Property
    Private Shared _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)

    Public ReadOnly Property LocationCode As String
        Get
            Return GetProperty(_LocationCodeProperty)
        End Get
    End Property
    Private Shared _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)

    Public ReadOnly Property LocationDescription As String
        Get
            Return GetProperty(_LocationDescriptionProperty)
        End Get
    End Property
    Private Shared _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)

    ''' <summary>
    ''' Decimal, so fractional quantities load without rounding; Ordered, NetDelivered and
    ''' QtyOutstanding are decimals for the same reason.
    ''' </summary>
    Public ReadOnly Property QtyToPick As Decimal
        Get
            Return GetProperty(_QtyToPickProperty)
        End Get
    End Property
    Private Shared _QtyToPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyToPick)

    Public ReadOnly Property DeliveryDate As Date
        Get
            Return GetProperty(_DeliveryDateProperty)
        End Get
    End Property
    Private Shared _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)

    Public ReadOnly Property QtyPick As Decimal
        Get
            Return GetProperty(_QtyPickProperty)
        End Get
    End Property
    Private Shared _QtyPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyPick)

    ''' <summary>
    ''' Picked and Packed are separate flags from separate columns; nothing in this class makes one
    ''' depend on the other.
    ''' </summary>
    Public ReadOnly Property Picked As Boolean
        Get
            Return GetProperty(_PickedProperty)
        End Get
    End Property
    Private Shared _PickedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Picked)

    Public ReadOnly Property ShortageReason As String
        Get
            Return GetProperty(_ShortageReasonProperty)
        End Get
    End Property
    Private Shared _ShortageReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ShortageReason)

    Public ReadOnly Property Packed As Boolean
        Get
            Return GetProperty(_PackedProperty)
        End Get
    End Property
    Private Shared _PackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Packed)

    ''' <summary>
    ''' The property drops the Quantity prefix that its column, QuantityOrdered, carries.
    ''' </summary>
    Public ReadOnly Property Ordered As Decimal
        Get
            Return GetProperty(_OrderedProperty)
        End Get
    End Property
    Private Shared _OrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Ordered)

    ''' <summary>
    ''' Only the difference is kept; there is no QuantityDelivered or QuantityReturned property, so
    ''' the two parts cannot be recovered from this object.
    ''' </summary>
    Public ReadOnly Property NetDelivered As Decimal
        Get
            Return GetProperty(_NetDeliveredProperty)
        End Get
    End Property
    Private Shared _NetDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NetDelivered)

    ''' <summary>
    ''' Read as supplied by the procedure, not computed here, so it need not equal Ordered minus
    ''' NetDelivered.
    ''' </summary>
    Public ReadOnly Property QtyOutstanding As Decimal
        Get
            Return GetProperty(_QtyOutstandingProperty)
        End Get
    End Property
    Private Shared _QtyOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyOutstanding)

    ''' <summary>
    ''' Also returned as IEnquiryDetail_LineNumber.
    ''' </summary>
    Public ReadOnly Property LineNo As Integer
        Get
            Return GetProperty(_LineNoProperty)
        End Get
    End Property
    Private Shared _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)

    Public ReadOnly Property Priority As Boolean
        Get
            Return GetProperty(_PriorityProperty)
        End Get
    End Property
    Private Shared _PriorityProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Priority)

    ''' <summary>
    ''' Text from the Notes column, loaded as is.
    ''' </summary>
    Public ReadOnly Property Notes As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property
    Private Shared _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Instances come only from GetObject through the data portal.
    ''' </summary>
    Protected Sub New()
        ' Prevent direct creation.
    End Sub

    ''' <summary>
    ''' Gets a SalesPickLine
    ''' </summary>
    ''' <param name="edr">Extended Data Reader</param>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SalesPickLineInfo
        ' The caller must have positioned the reader on a row already; Child_Fetch only reads
        ' columns and never advances it.
        Return DataPortal.FetchChild(Of SalesPickLineInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a SalesPickLine object from the DataReader.
    ''' </summary>
    ''' <param name="edr">Extended Data Reader</param>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

        ' Every column name below must match what the stored procedure returns; a renamed or
        ' missing column fails the whole fetch.
        LoadProperty(_IdProperty, edr.GetInteger("SalesPickLineId"))

        ' Read by column name, so the order of these LoadProperty calls does not matter to the
        ' result.
        LoadProperty(_SalesPickIdProperty, edr.GetInteger("SalesPickId"))
        ' SalesPickNumber and TransactionDate come from the pick header columns on the same row as
        ' the line's own values.
        LoadProperty(_SalesPickNumberProperty, edr.GetString("SalesPickNumber"))
        LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

        LoadProperty(_ProductIdProperty, edr.GetInteger("ProductId"))
        LoadProperty(_ProductCodeProperty, edr.GetString("ProductCode"))
        LoadProperty(_ProductDescriptionProperty, edr.GetString("ProductDescription"))
        LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
        LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
        LoadProperty(_LocationIdProperty, edr.GetInteger("LocationId"))
        LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
        LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
        ' QuantityToPick and QuantityPick are distinct columns, kept as QtyToPick and QtyPick.
        LoadProperty(_QtyToPickProperty, edr.GetDecimal("QuantityToPick"))
        ' Read between the two quantity columns; order is irrelevant because every read is by
        ' column name.
        LoadProperty(_DeliveryDateProperty, edr.GetDateTime("DeliveryDate"))
        LoadProperty(_QtyPickProperty, edr.GetDecimal("QuantityPick"))
        LoadProperty(_PickedProperty, edr.GetBoolean("Picked"))
        LoadProperty(_ShortageReasonProperty, edr.GetString("ShortageReason"))
        LoadProperty(_PackedProperty, edr.GetBoolean("Packed"))
        ' Property Ordered is filled from column QuantityOrdered; a rename on either side must be
        ' matched on the other.
        LoadProperty(_OrderedProperty, edr.GetDecimal("QuantityOrdered"))
        ' Net of returns: 10 delivered and 3 returned gives 7; returns larger than deliveries give
        ' a negative value.
        LoadProperty(_NetDeliveredProperty, edr.GetDecimal("QuantityDelivered") - edr.GetDecimal("QuantityReturned"))
        ' Taken straight from QuantityOutstanding, unlike NetDelivered just above, which is worked
        ' out here.
        LoadProperty(_QtyOutstandingProperty, edr.GetDecimal("QuantityOutstanding"))
        ' Kept as an Integer so it can be returned unchanged as IEnquiryDetail_LineNumber.
        LoadProperty(_LineNoProperty, edr.GetInteger("LineNo"))
        LoadProperty(_PriorityProperty, edr.GetBoolean("Priority"))
        LoadProperty(_NotesProperty, edr.GetString("Notes"))

    End Sub


#End Region

#Region " IEnquiryDetail "

    ''' <summary>
    ''' Points at the pick header rather than the line, so navigation opens the pick transaction.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
        Get
            ' Every line of one pick returns the same value here, so they all lead to the same
            ' transaction.
            Return SalesPickId
        End Get
    End Property

    ''' <summary>
    ''' The return type is nullable, but this getter returns SalesPick for every line, so consumers
    ''' always get a value.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
        Get
            ' Pairs with SalesPickId from the TransactionId getter; changing one without the other
            ' would send navigation to the wrong kind of record.
            Return TransactionType.SalesPick
        End Get
    End Property

    ''' <summary>
    ''' The line links to its product, not to the customer being enquired on.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
        Get
            ' Fixed for every line, whatever the row holds.
            Return ObjectType.Product
        End Get
    End Property

    ''' <summary>
    ''' Pairs with ObjectType.Product, so this must stay a product id.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
        Get
            ' Uses the loaded ProductId, so the pair reads Product plus that id.
            Return Me.ProductId
        End Get
    End Property

    ''' <summary>
    ''' Lets the enquiry locate this line within the pick.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
        Get
            ' LineNo comes from the LineNo column, so the position matches what the procedure
            ' returned.
            Return Me.LineNo
        End Get
    End Property

    ''' <summary>
    ''' The empty getter returns VB's default, Nothing, so this nullable alternate type has no
    ''' value.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
        Get

        End Get
    End Property

    ''' <summary>
    ''' The empty getter returns the Integer default, 0.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
        Get

        End Get
    End Property

    ''' <summary>
    ''' The empty getter returns Nothing for this String.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
        Get

        End Get
    End Property

    ''' <summary>
    ''' The empty getter returns 0 for the source order id.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
        Get

        End Get
    End Property

    ''' <summary>
    ''' The empty getter returns 0 for the source order line id.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
        Get

        End Get
    End Property

#End Region
End Class
End Namespace
