' Builds a customer's delivery history as a read-only list of line objects covering a date range.
' GetList wraps the customer id and dates in a criteria object and hands it to the CSLA data
' portal, which runs DataPortal_Fetch. That method calls a stored procedure and turns each
' returned row into one line object through the base class's GetObject. The line object's
' Child_Fetch copies that row's columns into its properties, and the line's sales type decides
' which columns fill the shared account fields. The list is unlocked and its change events are
' muted only while rows are being added.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations


Namespace Debtors.Enquiry

    ''' <summary>
    ''' One line of a customer's delivery history, read-only once fetched. Every value is set with
    ''' LoadProperty, which in CSLA skips authorization and business rules, so loading never
    ''' triggers validation.
    ''' </summary>
    <Serializable()> _
    Public Class SalesDeliveryLineInfo
        Inherits SalesTransactionLineInfo(Of SalesDeliveryLineInfo)

#Region " Business Methods "



#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' The private constructor means instances come only through the factory and data portal
        ''' path.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods.
        End Sub

        ''' <summary>
        ''' Reads only the row the reader is already positioned on and never advances the reader, so
        ''' the caller's Read loop controls which row each object gets.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("Id"))

                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                LoadProperty(_AccountTypeProperty, .GetEnum(Of SalesLineType)("SalesLineTypeId"))
                ' This branch reads back AccountType, so it must stay after the line above that
                ' loads it from SalesLineTypeId.
                Select Case AccountType
                    ' The same Account, AccountCode and AccountDescription fields take different
                    ' columns depending on the line type. A JC line, for example, takes JobId,
                    ' JobCode and JobDescription and is tagged as a Job object.
                    Case SalesLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                    Case SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                    ' These three product-style types share one mapping. They are the only branch
                    ' that loads unit of measure, so lines of any other type keep their unit
                    ' fields unloaded.
                    Case SalesLineType.IC, SalesLineType.SP, SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    Case SalesLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                    ' An SB line loads a service request number and description but no Account id,
                    ' and is tagged ObjectType.None rather than ServiceRequest.
                    Case SalesLineType.SB
                        LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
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
                ' The ordered quantity is nullable because it comes from QuantityOrder. The
                ' delivered quantity is read from Quantity with a non-nullable getter.
                LoadProperty(_QuantityProperty, .GetNullableDecimal("QuantityOrder"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("Quantity"))
                ' The unit charge, charge, total, inclusive unit charge, discount amount and tax
                ' all come from the Foreign-prefixed columns.
                LoadProperty(_UnitChargeExclusiveProperty, .GetNullableDecimal("ForeignUnitCharge"))
                LoadProperty(_ChargeProperty, .GetNullableDecimal("ForeignCharge"))
                LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetNullableDecimal("ForeignUnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("ForeignDiscount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetNullableDecimal("ForeignTax"))
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' HeaderId is filled from the TransactionId column, which ties the line to its
                ' transaction header.
                LoadProperty(_HeaderIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_SalesMarginProperty, .GetNullableDecimal("SalesMargin"))
                LoadProperty(_SalesMarkupProperty, .GetNullableDecimal("SalesMarkup"))
                LoadProperty(_GrossMarginProperty, .GetNullableDecimal("GrossMargin"))
                ' SourceOrderNumber and SourceOrderReference are read from the SalesOrder-named
                ' columns, not from Source-named ones.
                LoadProperty(_SourceOrderNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("SalesOrderReference"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            End With

        End Sub

        Private Sub FetchDelivery(ByVal edr As ExtendedSafeDataReader)
        End Sub

#End Region


    End Class

    ''' <summary>
    ''' A read-only collection of delivery lines for one customer and date range, filled only by its
    ''' own DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Public Class SalesDeliveryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesDeliveryLineInfoList, SalesDeliveryLineInfo)

#Region "Business Methods"

#End Region

#Region "Data Access - Fetch"

        Private Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' Friend scope keeps callers inside this assembly. The criteria constructor takes the
        ''' start date, end date and customer id in that order, which differs from this method's
        ''' parameter order.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesDeliveryLineInfoList
            Dim criteria As New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId)
            Return DataPortal.Fetch(Of SalesDeliveryLineInfoList)(criteria)
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)

            ' A CSLA read-only list rejects Add while IsReadOnly is True, so it is opened here.
            ' List-changed events are suppressed so bound controls are not notified once per added
            ' row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Takes the Platform connection for the current company. The nested Using blocks
            ' dispose the reader, command and connection manager in reverse order.
            Using mngr As ConnectionManager(Of SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = mngr.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[dr].[getCustomerDeliveryHistoryLines]"
                        .Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                        ' Each row is read through ExtendedSafeDataReader, whose typed getters are
                        ' what Child_Fetch relies on.
                        Using sdr As New ExtendedSafeDataReader(.ExecuteReader)
                            While sdr.Read
                                ' Rows are added in the order the stored procedure returns them,
                                ' and the list applies no sorting of its own.
                                Me.Add(SalesTransactionLineInfo(Of SalesDeliveryLineInfo).GetObject(sdr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            ' Relocking and restoring events after the load means consumers see a finished,
            ' unmodifiable list.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
