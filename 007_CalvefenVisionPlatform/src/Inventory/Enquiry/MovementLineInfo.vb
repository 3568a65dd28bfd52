' Holds one read-only stock movement row for an inventory enquiry, filled from the current row of
' a data reader. A caller passes the positioned reader to GetObject, which goes through the CSLA
' data portal to Child_Fetch and then Fetch, where each column is copied into a registered
' property with LoadProperty. Every property has only a getter, so the values can't change after
' loading. The IEnquiryDetail members let the row be handled like other enquiry details: most
' return fixed zeros or Nothing, while TransactionId is looked up from the audit number each time
' it is read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry
	<Serializable()> _
    Public Class MovementLineInfo
        Inherits CalvefenReadOnlyBase(Of MovementLineInfo)
        Implements IEnquiryDetail

#Region " Business Properties And Methods "


#Region " Properties And Methods "

		''' <summary>
		''' Registered as Protected Shared so the overriding Id below can read it; it is filled from
		''' the TransactionId column, not from the IEnquiryDetail.TransactionId member further down.
		''' </summary>
		Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionTypeId)

        Public ReadOnly Property TransactionTypeId() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeDescription)

        Public ReadOnly Property TransactionTypeDescription() As String
            Get
                Return GetProperty(_TransactionTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Reference column, while the Reference property below comes from the
        ''' ExternalReference column, so these two property names don't match their column names.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _AuditNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNumber)

        Public ReadOnly Property AuditNumber() As String
            Get
                Return GetProperty(_AuditNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)

        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)

        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)

        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)

        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity, Value and StockValue are decimals copied straight from the columns of the same
        ''' names, with no sign change or rounding applied here.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _ValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Value)

        Public ReadOnly Property Value() As Decimal
            Get
                Return GetProperty(_ValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StockValue)

        Public ReadOnly Property StockValue() As Decimal
            Get
                Return GetProperty(_StockValueProperty)
            End Get
        End Property


#End Region


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Non-public so instances come only through GetObject and the data portal, which can call
        ''' a non-public constructor.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the list fetch loop, creates rows. The
        ''' reader must already be on a row; this call reads that row but doesn't advance the
        ''' reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As MovementLineInfo

            Return DataPortal.FetchChild(Of MovementLineInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal calls this for FetchChild; it only forwards to Fetch so the column
        ''' mapping lives in one place.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Fetch(edr)

      End Sub

        ''' <summary>
        ''' LoadProperty is used instead of a setter so no authorization or rule checks run while
        ''' the read-only object is filled. Several column names differ from the property names: for
        ''' example, TransactionType feeds TransactionTypeDescription and AuditNo feeds AuditNumber.
        ''' </summary>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' GetEnum turns the stored TransactionTypeId into the TransactionType enumeration,
                ' which TransactionTypeId and the TransactionType interface member both expose.
                LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionTypeDescriptionProperty, .GetString("TransactionType"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_AuditNumberProperty, .GetString("AuditNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ValueProperty, .GetDecimal("Value"))
                LoadProperty(_StockValueProperty, .GetDecimal("StockValue"))

            End With

        End Sub

#End Region

#Region " Implementation of IEnquiryDetail "

        ''' <summary>
        ''' This class supplies no alternate transaction, line, object or source order values, so
        ''' those interface members return fixed values: 0, Nothing or ObjectType.None.
        ''' </summary>
        Public ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Exposes AuditNumber under the interface's member name.
        ''' </summary>
        Public ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNumber
            End Get
        End Property

        Public ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' This is not the Id loaded from the reader. Each read calls
        ''' CommonCommands.GetIdFromAuditNo with the transaction type and audit number, and the
        ''' result isn't stored, so repeated reads repeat the lookup.
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return CommonCommands.GetIdFromAuditNo(TransactionTypeId, AuditNumber, True, String.Empty)

            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionTypeId to the interface's nullable type, so here it
        ''' always has a value.
        ''' </summary>
        Public ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionTypeId
            End Get
        End Property

        ''' <summary>
        ''' A Private member can still implement an interface member in VB; this one and
        ''' SourceOrderLineId are reachable only through an IEnquiryDetail reference.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class

End Namespace
