' Loads the sales order lines of one customer within a date range as a read-only list.
' SalesOrderLineInfoList.GetList sends the customer and dates through the CSLA data portal to
' DataPortal_Fetch. That method calls a stored procedure and builds one SalesOrderLineInfo for
' each row, tagging every line as a sales order. Child_Fetch maps the row, uses the line type to
' choose which columns fill the generic account, code and description fields, and works out net
' delivered and invoiced quantities.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry

#Region "Sales Order Line"

    ''' <summary>
    ''' Sales Order Line
    ''' </summary>
    <Serializable()> _
    Public Class SalesOrderLineInfo
        Inherits SalesTransactionLineInfo(Of SalesOrderLineInfo)

#Region " Factory Members "

#Region " Constructors "

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Maps the reader's current row onto the inherited line properties. The transaction type
        ''' is the caller's argument, not a column, so the list's fetch decides it.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal SalesTransactionType As TransactionType)

            With edr
                LoadProperty(_TransactionTypeProperty, SalesTransactionType)
                LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' Loaded first because the Select below reads it back through AccountType.
                LoadProperty(_AccountTypeProperty, .GetEnum(Of SalesLineType)("SalesLineTypeId"))

                ' The line type decides where the shared account id, code and description come
                ' from. GL lines use the ledger account; IC, SP and IR lines use the product plus
                ' its unit of measure; JC lines use the job; SV lines use the service request; SB
                ' lines use the meter billing number. Any other type leaves these fields and
                ' ObjectType unset.
                Select Case AccountType
                    Case SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                    Case SalesLineType.IC, SalesLineType.SP, SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                        ' Unit of measure is loaded only for these product-based types, and every
                        ' other line leaves it unset.
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    Case SalesLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                    Case SalesLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                    ' SB lines load no account id, only a code and description, and set
                    ' ObjectType.None.
                    Case SalesLineType.SB
                        LoadProperty(_AccountCodeProperty, .GetString("MeterBillingNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("MeterBillingDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.None)
                End Select

                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_QuantityProperty, .GetNullableDecimal("QuantityOrdered"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetNullableDecimal("ForeignUnitCharge"))
                LoadProperty(_ChargeProperty, .GetNullableDecimal("ForeignCharge"))
                LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetNullableDecimal("ForeignUnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("ForeignDiscount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                ' Tax uses GetDecimal, unlike the nullable amount reads above it.
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                LoadProperty(_HeaderIdProperty, .GetInteger("SalesOrderId"))
                ' Both source-order fields are set to Nothing for every order line.
                LoadProperty(_SourceOrderIdProperty, Nothing)
                LoadProperty(_SourceOrderLineIdProperty, Nothing)

                ' CBool turns any nonzero IsLineOutstanding into True, so 1 loads used-or-complete
                ' as False and 0 loads it as True.
                LoadProperty(_LineUsedorCompleteProperty, Not CBool(.GetInteger("IsLineOutstanding")))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                ' Delivered quantity is net of returns: 10 delivered and 2 returned loads 8.
                LoadProperty(_QuantityDeliveredProperty, .GetNullableDecimal("QuantityDelivered") - .GetDecimal("QuantityReturned"))
                ' Invoiced quantity is net of credits: 5 invoiced and 1 credited loads 4.
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced") - .GetDecimal("QuantityCredited"))
                LoadProperty(_PurchaseOrderIdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_PurchaseOrderNumberProperty, .GetString("PurchaseOrderNumber"))

                ' Header values such as the order number, audit stamps, reference and date are
                ' read from each line row, so every line carries them without a separate header
                ' fetch.
                LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            End With

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Sales Order Line List
    ''' </summary>
    <Serializable()> _
    Public Class SalesOrderLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SalesOrderLineInfoList, SalesOrderLineInfo)

#Region " Factory Members "

#Region " Constructors "

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Shared Factory Members "

        ''' <summary>
        ''' Fetch A List
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesOrderLineInfoList
            ' The criteria constructor takes StartDate, EndDate, CustomerId, a different order
            ' from this method's parameters.
            Return DataPortal.Fetch(Of SalesOrderLineInfoList) _
                                 (New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)

            ' Opens the list for Add and mutes ListChanged while rows load; both settings are
            ' reset at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using _CMgr As ConnectionManager(Of SqlClient.SqlConnection) = _
            Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using _Cmd As SqlClient.SqlCommand = _CMgr.Connection.CreateCommand
                    _Cmd.CommandType = CommandType.StoredProcedure
                    ' The stored procedure receives the customer id and both dates as named
                    ' parameters.
                    _Cmd.CommandText = "[dr].[getCustomerOrderHistoryLines]"
                    _Cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    _Cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    _Cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using _SDR As New Core.Data.ExtendedSafeDataReader(_Cmd.ExecuteReader)
                        Do While _SDR.Read
                            ' Every row is tagged TransactionType.SalesOrder, because Child_Fetch
                            ' takes the type from this argument and does not read it from a
                            ' column.
                            Me.Add(SalesOrderLineInfo.GetObject(_SDR, TransactionType.SalesOrder))
                        Loop
                    End Using
                End Using
            End Using

            ' Locks the list again so callers see it read-only, and turns change notification back
            ' on.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
