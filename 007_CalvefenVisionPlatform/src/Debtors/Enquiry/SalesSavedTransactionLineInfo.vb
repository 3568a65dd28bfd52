' Turns one row of the saved-transactions reader into a read-only sales line for the customer
' enquiry. The row's transaction type and line type decide which column group fills the account,
' code, description and object type. Margin, markup and gross margin are then worked out from
' charge, discount and unit cost. Child_Fetch loads the account type before the account block
' because that block branches on it. AccountTypeName then shows whichever line type the fetch set:
' the service-line type or the sales-line type.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Namespace Debtors.Enquiry
    ''' <summary>
    ''' Represents a sales saved items transaction line in the enquiry view.
    ''' </summary>
    <Serializable()> _
    Public Class SalesSavedTransactionLineInfo
        Inherits SalesTransactionLineInfo(Of SalesSavedTransactionLineInfo)

#Region " Business Methods "


#Region " Properties "

        ''' <summary>
        ''' Child_Fetch loads this only for service quote transactions, so for every other
        ''' transaction type it has no value.
        ''' </summary>
        Private Shared ReadOnly _ServiceLineAccountTypeProperty As PropertyInfo(Of Nullable(Of ServiceLineType)) = RegisterProperty(Of Nullable(Of ServiceLineType))(Function(c) c.ServiceLineAccountType)
        ''' <summary>
        ''' Return the Service line account type if applicable
        ''' </summary>
        Public ReadOnly Property ServiceLineAccountType() As Nullable(Of ServiceLineType)
            Get
                Return GetProperty(_ServiceLineAccountTypeProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property AccountTypeName() As String
            Get
                ' A service quote line with a service-line type of GL reports the ServiceLineType
                ' member name, while other lines report the name of the base AccountType.
                If ServiceLineAccountType.HasValue Then
                    Return ServiceLineAccountType.ToString
                Else
                    Return AccountType.ToString
                End If
            End Get
        End Property

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Kept private so that lines are only built through GetObject from a reader row, as the
        ''' list does.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Returns the info list for a customer transaction
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Every Get call below reads the reader's current row, so the caller must have
            ' advanced the reader with Read before calling this.
            With edr

                'TransactionNumber
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))

                'HeaderId
                LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))

                'CreatedOn
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                'CreatedBy
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                'LastModifiedOn
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                'LastModifiedBy
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                'TransactionDate
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                'AuditNo
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                'TransactionType
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))

                ' The row's LineId becomes this object's Id, while LineNo keeps the separate
                ' position number of the line.
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

                'Account type
                'For timesheets we switch the service type JC account type with SV
                If Me.TransactionType = TransactionType.Timesheet Then
                    ' For timesheets, SalesLineTypeId holds a TimesheetLineType; only JC and SV
                    ' are mapped, and any other value leaves AccountType unloaded.
                    Select Case .GetEnum(Of TimesheetLineType)("SalesLineTypeId")
                        Case TimesheetLineType.JC
                            LoadProperty(_AccountTypeProperty, SalesLineType.JC)
                        Case TimesheetLineType.SV
                            LoadProperty(_AccountTypeProperty, SalesLineType.SV)
                    End Select
                ElseIf Me.TransactionType = TransactionType.MeterBilling OrElse _
                   Me.TransactionType = TransactionType.MeterServicing OrElse _
                   Me.TransactionType = TransactionType.MeterReading Then
                    ' Meter billing, servicing and reading lines are always treated as SV, so the
                    ' account block below reads their service request columns.
                    LoadProperty(_AccountTypeProperty, SalesLineType.SV)
                ElseIf TransactionType = TransactionType.ServiceQuote Then
                    ' Service quotes fill the separate service-line property and leave AccountType
                    ' unloaded, which is why AccountTypeName checks the service-line type first.
                    LoadProperty(_ServiceLineAccountTypeProperty, .GetEnum(Of ServiceLineType)("ServiceLineTypeId"))
                Else
                    ' All other transaction types read SalesLineTypeId directly as a
                    ' SalesLineType.
                    LoadProperty(_AccountTypeProperty, .GetEnum(Of SalesLineType)("SalesLineTypeId"))


                End If

                ' The account fields come from different column groups depending on the line kind,
                ' so this block has to run after the account-type loading above.
                If TransactionType = transactionType.ServiceQuote Then
                    ' LB lines point at staff, GL lines at a ledger account and IC lines at a
                    ' product with its unit of measure; any other service-line type loads no
                    ' account fields.
                    Select Case Me.ServiceLineAccountType
                        Case ServiceLineType.LB
                            LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                            LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                            LoadProperty(_AccountDescriptionProperty, .GetString("StaffDescription"))
                            LoadProperty(_ObjectTypeProperty, ObjectType.Staff)
                        Case ServiceLineType.GL
                            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                            LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                            LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                            LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                        Case ServiceLineType.IC
                            LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                            LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                            LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                            LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                            LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                            LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    End Select
                ElseIf TransactionType = TransactionType.Cashbook Then
                    ' Cashbook lines always take the ledger account columns, whatever their
                    ' AccountType.
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                Else
                    ' SP and IR lines share the product columns with IC; an AccountType not listed
                    ' here leaves the account fields unset.
                    Select Case Me.AccountType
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
                        Case SalesLineType.IC, SalesLineType.SP, SalesLineType.IR

                            LoadProperty(_AccountProperty, .GetInteger("ProductId"))

                            LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                            LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                            ' Only product lines carry a unit of measure.
                            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                            LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                            LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                            LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                        Case SalesLineType.SV

                            ' SV lines show the service request, using its number as the account
                            ' code.
                            LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))

                            LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                            LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                            LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)


                    End Select
                End If
                'Description
                LoadProperty(_DescriptionProperty, .GetString("Description"))


                'analysis code Id
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))

                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))


                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))

                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' The amounts are read as nullable so that missing values survive for display; the
                ' margin arithmetic below reads Charge and DiscountAmount again as plain decimals.
                LoadProperty(_QuantityProperty, .GetNullableDecimal("Quantity"))

                LoadProperty(_UnitChargeExclusiveProperty, .GetNullableDecimal("UnitChargeExclusive"))

                LoadProperty(_ChargeProperty, .GetNullableDecimal("Charge"))

                LoadProperty(_TotalProperty, .GetNullableDecimal("Total"))

                LoadProperty(_UnitChargeInclusiveProperty, .GetNullableDecimal("UnitChargeInclusive"))

                LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))

                LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("DiscountAmount"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_TaxProperty, .GetNullableDecimal("Tax"))

                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))

                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                Dim chargeAmount = .GetDecimal("Charge")
                Dim discountAmount = .GetDecimal("DiscountAmount")
                Dim unitCost = .GetDecimal("UnitCost")

                'Margin calculations
                'Reflect the fact there might be a costing variance
                'This is implied hold quanties to bill as marker of variance (use total bill)
                Dim quantityForMarginCalculation As Decimal = 0
                ' Which quantity gives the cost depends on the stage: quotes and orders use
                ' QuantityOrder, deliveries and returns use QuantityDeliver, and every other type
                ' uses QuantityInvoice. The type is read again from the row here rather than taken
                ' from the property.
                Select Case CType(.GetEnum(Of TransactionType)("TransactionType"), Enumerations.TransactionType)
                    Case Enumerations.TransactionType.SalesQuote, Enumerations.TransactionType.SalesOrder
                        quantityForMarginCalculation = .GetDecimal("QuantityOrder")
                    Case Enumerations.TransactionType.SalesDelivery, Enumerations.TransactionType.SalesReturn
                        quantityForMarginCalculation = .GetDecimal("QuantityDeliver")
                    Case Else
                        quantityForMarginCalculation = .GetDecimal("QuantityInvoice")
                End Select
                'Notes:
                ' Margin should fall in the range of -99% and 99% (2 decimal places)
                ' Markup greater than -99% and less than 99% (2 decimal places) Note that markup of 99.00% is represented as 9900.00%, handle this for the "display" format

                Dim totalCost As Decimal = System.Math.Round(unitCost * quantityForMarginCalculation, Calvefen.Vision.Platform.Common.CurrencyDetailInfo.GetObject(1).Decimals)
                ' Total cost is unit cost times that quantity, rounded to the decimals of currency
                ' 1. For example, unit cost 15 and quantity 8 give 120. A negative quantity flips
                ' the sign of the margin and markup percentages but not of the gross margin.
                Dim signMultiplier As Decimal = If(quantityForMarginCalculation < 0, -1, 1)
                ' Meter reading and meter servicing lines get no margin, markup or gross margin
                ' loaded.
                If Me.TransactionType <> transactionType.MeterReading AndAlso Me.TransactionType <> TransactionType.MeterServicing Then
                    ' A zero charge gives a margin of 0 instead of dividing by zero.
                    If chargeAmount = 0 Then
                        LoadProperty(_SalesMarginProperty, 0D)
                    Else
                        ' Margin is profit divided by the Charge property, times 100, rounded to 2
                        ' places away from zero. With charge 200, discount 20 and cost 120, the
                        ' profit is 60 and the margin is 30.00.
                        LoadProperty(_SalesMarginProperty, signMultiplier * System.Math.Round(((chargeAmount - discountAmount - totalCost) / Charge.GetValueOrDefault()) * 100, 2, MidpointRounding.AwayFromZero)) 'Margin %
                    End If
                    If totalCost = 0 Then
                        ' With no cost the markup is fixed at 100 (or -100 for a negative
                        ' quantity), since dividing by the cost is not possible.
                        LoadProperty(_SalesMarkupProperty, signMultiplier * 100)
                    Else
                        ' Markup divides the same profit by the cost, so the example gives 60 /
                        ' 120 × 100 = 50.00.
                        LoadProperty(_SalesMarkupProperty, signMultiplier * System.Math.Round(((chargeAmount - discountAmount - totalCost) / totalCost) * 100, 2, MidpointRounding.AwayFromZero)) 'Markup %
                    End If

                    ' Gross margin is the unrounded profit amount, 60 in the example, and the sign
                    ' multiplier is not applied to it.
                    LoadProperty(_GrossMarginProperty, chargeAmount - discountAmount - totalCost)
                End If
            End With
        End Sub

#End Region

#End Region


    End Class
End Namespace
