' Builds the invoice history lines for one service model and date range.
' ServiceModelInvoiceLineInfoList.GetList sends a ServiceModelTransactionViewCriteria to the data
' portal, whose DataPortal_Fetch runs a stored procedure and calls
' ServiceModelInvoiceLineInfo.GetObject with the shared reader for each row. That child copies the
' current row's columns into properties declared on its ServiceModelTransactionLineInfo base. The
' list is returned locked and read-only.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Namespace Service.Enquiry

    <Serializable()> _
      Public NotInheritable Class ServiceModelInvoiceLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelInvoiceLineInfo)

#Region " Constructors "

        Public Sub New()
        End Sub


#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As ServiceModelInvoiceLineInfo

            ' Passing the reader in an Object array makes that array FetchChild's whole parameter
            ' array, so Child_Fetch receives the reader as one argument.
            Return DataPortal.FetchChild(Of ServiceModelInvoiceLineInfo)(New Object() {edr})

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' LoadProperty sets values without running authorization or business rules. Each call
        ''' reads a column of the row that the list's loop has just moved to.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            LoadProperty(Of Core.Enumerations.TransactionType)(Me._TransactionTypeProperty, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType"))
            LoadProperty(Of Integer)(Me._TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(Of String)(Me._TransactionNumberProperty, edr.GetString("TransactionNumber"))
            ' Nullable getters are used for the transaction date, the delivery date and every
            ' quantity and money column, so a missing value stays Nothing rather than becoming a
            ' number or date.
            LoadProperty(Of DateTime?)(Me._TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(Of String)(Me._ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(Of Enumerations.ObjectType)(Me._PartyObjectTypeProperty, edr.GetEnum(Of Enumerations.ObjectType)("PartyType"))
            LoadProperty(Of Integer)(Me._PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(Of String)(Me._PartyCodeProperty, edr.GetString("PartyCode"))
            ' The PartyName column feeds the party description property.
            LoadProperty(Of String)(Me._PartyDescriptionProperty, edr.GetString("PartyName"))
            LoadProperty(Of String)(Me._CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(Of DateTime)(Me._CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(Of String)(Me._LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(Of DateTime)(Me._LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            ' The row's LineId becomes the object's Id, so identity is per line rather than per
            ' transaction.
            LoadProperty(Of Integer)(Me._IdProperty, edr.GetInteger("LineId"))
            LoadProperty(Of Integer)(Me._LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(Of String)(Me._NotesProperty, edr.GetString("Notes"))
            LoadProperty(Of String)(Me._DescriptionProperty, edr.GetString("Description"))
            LoadProperty(Of DateTime?)(Me._DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(Of Decimal?)(Me._QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' UnitPrice and UnitPriceIncl map to the exclusive and inclusive unit cost properties,
            ' and Price maps to the extended price.
            LoadProperty(Of Decimal?)(Me._UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(Of Decimal?)(Me._UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(Of Decimal?)(Me._ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(Of Decimal?)(Me._DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(Of Decimal?)(Me._DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(Of Decimal?)(Me._TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(Of Decimal?)(Me._TotalProperty, edr.GetNullableDecimal("Total"))
            LoadProperty(Of Integer)(Me._AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(Of String)(Me._AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(Of String)(Me._AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(Of Integer)(Me._ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(Of String)(Me._ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(Of String)(Me._ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            LoadProperty(Of Integer)(Me._TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(Of String)(Me._TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(Of String)(Me._TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(Of Boolean)(Me._HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' Source order details come straight from their own columns here, unlike the order
            ' line, which reuses its own transaction id and line id.
            LoadProperty(Of Integer)(Me._SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(Of Integer)(Me._SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            LoadProperty(Of String)(Me._SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            LoadProperty(Of String)(Me._SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))
            LoadProperty(Of String)(Me._AuditNoProperty, edr.GetString("AuditNo"))

        End Sub

#End Region

    End Class


    <Serializable()> _
    Public NotInheritable Class ServiceModelInvoiceLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelInvoiceLineInfoList, ServiceModelInvoiceLineInfo)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly can request the list; the id and dates are passed
        ''' to the procedure unchanged.
        ''' </summary>
        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelInvoiceLineInfoList
            Return DataPortal.Fetch(Of ServiceModelInvoiceLineInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function


#End Region

#Region " Data Access - Fetch"

        Private Overloads Sub DataPortal_Fetch(criteria As ServiceModelTransactionViewCriteria)

            ' Unlocking permits Add during the load, and muting events stops per-row notifications
            ' while rows are added.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The procedure runs on the platform connection; its result columns must carry
                    ' the names that Child_Fetch reads.
                    cmd.CommandText = "[sv].[getServiceModelInvoiceHistory]"

                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(ServiceModelInvoiceLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' The list is relocked only after every row has been added, after which callers cannot
            ' add or remove items.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
