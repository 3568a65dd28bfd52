Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Marked serializable so CSLA can copy the object across its data portal; any field added to
    ''' this class must also be serializable.
    ''' </summary>
    <Serializable()>
    Public Class TestDataLineInfo
        Inherits PurchaseTransactionLineInfo(Of TestDataLineInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private so other code cannot build the line with New; the CSLA child data portal still
        ''' constructs it and then calls Child_Fetch to fill it.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Maps one line row. Which columns feed the account fields and object type depends on the
        ''' purchase line type.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' The reader must already sit on a row, because every call below reads a column by
            ' name from the current row and the caller moves the reader between rows.
            With edr
                ' Transaction number, header id, audit fields, reference, date and type come from
                ' the transaction header, yet they arrive in each line row, so every line carries
                ' its header's values.
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))

                LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The type column is read through the generic enum getter, so the stored value is
                ' turned into TransactionType here rather than left as a number.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionType"))

                ' LineId becomes the object Id, while HeaderId links the line to its transaction
                ' header.
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                ' The line number is kept next to the Id, so lines can be ordered within their
                ' header without relying on their database ids.
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

                ' Nullable. A line with no type, or a type not matched below, leaves the account
                ' fields, unit of measure and object type unset.
                LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of Enumerations.PurchaseLineType)("PurchaseLineTypeId"))

                ' Package component and timesheet lines both point at a job, so they share the job
                ' columns.
                If Me.AccountType = Enumerations.PurchaseLineType.JC OrElse
                Me.AccountType = Enumerations.PurchaseLineType.JS Then

                    ' Account is a general id whose meaning follows ObjectType; for a JC or JS
                    ' line it holds JobId, and the code and description come from the job.
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))

                    ' ObjectType records which kind of record Account points to; a JS line with
                    ' JobId 12 ends with Account = 12 and ObjectType.Job.
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Job)

                ElseIf Me.AccountType = Enumerations.PurchaseLineType.GL Then
                    ' General ledger lines take their id, code and description from the account
                    ' columns instead of the job columns.
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)

                ElseIf Me.AccountType = Enumerations.PurchaseLineType.SV Then
                    ' For service request lines the request number, not a separate code column,
                    ' becomes AccountCode.
                    LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))

                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.ServiceRequest)

                ElseIf Me.AccountType = Enumerations.PurchaseLineType.IC OrElse
                Me.AccountType = Enumerations.PurchaseLineType.SP Then

                    ' Product and Raisin lines both read the product columns and are the only
                    ' lines that load a unit of measure.
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                    ' Unit of measure is loaded only in this branch, so on job, ledger, service
                    ' request and asset lines its fields keep whatever values they had before this
                    ' load.
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Product)

                ElseIf Me.AccountType = Enumerations.PurchaseLineType.FA Then
                    ' Fixed asset lines are the last type matched; any other PurchaseLineType
                    ' falls through with no account fields.
                    LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                    LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))

                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.FixedAsset)
                End If
                ' From here on, fields are loaded for every line whatever its type.
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' Analysis code and project are read for every line type, apart from the
                ' type-specific account above.
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' Column names differ from property names here: QuantityInvoice feeds
                ' QuantityInvoiced, QuantityDeliver feeds QuantityDelivered and QuantityOrder
                ' feeds Quantity.
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoice"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDeliver"))
                ' Quantity therefore holds the ordered amount, while the invoiced and delivered
                ' amounts sit in their own properties.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrder"))

                ' Unit costs, cost, total, discount and tax are all taken as stored; none of them
                ' is worked out from the others here, so they agree only if the data source keeps
                ' them in step.
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("UnitCostExclusive"))
                LoadProperty(_CostProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("UnitCostInclusive"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                ' Tax is a stored amount beside the tax code, not a rate applied by this method.
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))

                ' Delivery date is the only date read as nullable, so a line may have no delivery
                ' date while the header dates are always read as plain dates.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' These four fields point back to the document and line this line came from, and
                ' the document type is a string rather than an enum.
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

                ' The order link is held apart from the source document fields, so a line can name
                ' both a source document and the order line behind it.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

            End With
        End Sub

#End Region

    End Class


End Namespace
