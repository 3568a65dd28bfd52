' Turns one row of the project creditor-lines result into a read-only line, copying the header,
' supplier party, line and pricing columns into properties inherited from
' ProjectTransactionLineInfo. CreditorLineInfoList runs the stored procedure and calls
' CreditorLineInfo.GetObject once for each row it reads, and the row is read in Child_Fetch. The
' transaction type decides whether a purchase line type is read at all. That line type then
' decides which entity's columns fill the shared Account, AccountCode and AccountDescription
' properties, and which ObjectType the line reports.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Rules
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Controls
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Portfolios
Imports Calvefen.Vision.Platform.Portfolios.Enumerations

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Represents the Creditor Invoice List Info object.
    ''' </summary>
    <Serializable()> _
    Public Class CreditorLineInfo

        Inherits ProjectTransactionLineInfo(Of CreditorLineInfo)

#Region " Business Methods "

#Region " Properties "

#End Region

#Region " Methods "

        ''' <summary>
        ''' Non-public, so code outside the class hierarchy cannot create an empty line with New.
        ''' Instances come from a reader row through the CSLA data portal, which reaches non-public
        ''' members by reflection.
        ''' </summary>
        Protected Sub New()

        End Sub

#Region " Child Data Access "

        ''' <summary>
        ''' Loads a <see cref="CreditorLineInfo" /> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="edr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Every value goes in through LoadProperty, which in CSLA stores the field without
            ' running business or authorization rules and without raising change notifications, so
            ' the line does not look edited after loading. The caller's Read loop positions the
            ' reader on the row, and this method never advances it. Each column named here must be
            ' present in the result.
            With edr

                ' Header
                Me.LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))

                ' Party
                Me.LoadProperty(_PartyTypeProperty, .GetEnum(Of PartyType)("PartyType"))
                Me.LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
                Me.LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
                Me.LoadProperty(_PartyDescriptionProperty, .GetString("PartyDescription"))

                ' Line 
                Me.LoadProperty(_IdProperty, .GetInteger("LineId"))
                ' TransactionType has to be loaded before the If below, because the check reads it
                ' back through Me.TransactionType and not from the reader.
                Me.LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                Me.LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

                ' Set Defaults
                Me.LoadProperty(_ObjectTypeProperty, ObjectType.None)

                ' Supplier journal and cashbook lines skip the line-type mapping. They keep
                ' ObjectType None, and this method loads nothing into their account or
                ' unit-of-measure properties. For example, a Cashbook row whose PurchaseLineType
                ' column holds GL still ends with ObjectType None.
                If (Me.TransactionType <> Core.Enumerations.TransactionType.SupplierJournal AndAlso _
                    Me.TransactionType <> Core.Enumerations.TransactionType.Cashbook) Then

                    ' The purchase line type picks the entity that describes the line. A value
                    ' that matches no case leaves ObjectType at the None default set above.
                    Select Case .GetEnum(Of PurchaseLineType)("PurchaseLineType")
                        Case PurchaseLineType.GL
                            Me.LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                            Me.LoadProperty(_AccountTypePurchaseProperty, PurchaseLineType.GL)
                            Me.LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                            Me.LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                            Me.LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                        ' Both product line types use the product and unit-of-measure columns. The
                        ' type is read from the reader again so that AccountTypePurchase keeps IC
                        ' or SP as stored, whereas the GL, FA and SV branches load a constant.
                        Case PurchaseLineType.IC, PurchaseLineType.SP
                            Me.LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                            Me.LoadProperty(_AccountTypePurchaseProperty, .GetEnum(Of PurchaseLineType)("PurchaseLineType"))
                            Me.LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                            Me.LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                            Me.LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                            Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                            Me.LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                        ' Job lines reuse the Account properties for the job's id, code and
                        ' description, and load no unit of measure.
                        Case PurchaseLineType.JC, PurchaseLineType.JS
                            Me.LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                            Me.LoadProperty(_AccountTypePurchaseProperty, .GetEnum(Of PurchaseLineType)("PurchaseLineType"))
                            Me.LoadProperty(_AccountProperty, .GetInteger("JobId"))
                            Me.LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                            Me.LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))

                        Case PurchaseLineType.FA
                            Me.LoadProperty(_ObjectTypeProperty, ObjectType.FixedAsset)
                            Me.LoadProperty(_AccountTypePurchaseProperty, PurchaseLineType.FA)
                            Me.LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                            Me.LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                            Me.LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))

                        ' For service requests, the request number goes into AccountCode.
                        Case PurchaseLineType.SV
                            Me.LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                            Me.LoadProperty(_AccountTypePurchaseProperty, PurchaseLineType.SV)
                            Me.LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                            Me.LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                            Me.LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))

                    End Select


                End If

                ' These columns are read for every row, whatever its transaction type, so the
                ' result must include them for journal and cashbook lines too.
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                Me.LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                Me.LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                Me.LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                Me.LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' The reader converts the PricingMethodId column into the PricingMethod
                ' enumeration.
                Me.LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                Me.LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Quantities and amounts are copied exactly as stored. Nothing here derives Price,
                ' Total or Tax from the unit price and quantities.
                Me.LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                Me.LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
                Me.LoadProperty(_QuantityInvoiceProperty, .GetDecimal("QuantityInvoice"))
                Me.LoadProperty(_UnitPriceProperty, .GetDecimal("UnitPrice"))
                Me.LoadProperty(_PriceProperty, .GetDecimal("Price"))
                Me.LoadProperty(_TotalProperty, .GetDecimal("Total"))
                Me.LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitPriceInclusive"))
                Me.LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))

            End With

        End Sub

#End Region

#Region " Common Data Access "

#End Region

#End Region

#End Region

    End Class

End Namespace
