' Provides the shared storage and editing rules for every sales quote line, whatever its account
' kind. Quantity maps straight onto the ordered quantity, and a LineUsed flag read from the
' database locks a line that has been used. OnFetch maps a data-reader row into the line, choosing
' which id column feeds Account by line type. OnInsertUpdate and OnDeleteSelf call stored
' procedures; derived classes route their CSLA child insert, update and delete calls through them.
' Copying a line clears its used flag and every downstream quantity, so the copy starts as a
' fresh, editable quote line.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Serialisation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Delegates
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Extensions


Namespace Debtors.Transaction

    <Serializable()> _
    Public MustInherit Class SalesQuoteLine
        Inherits SalesLine(Of SalesQuoteLine)

#Region " Properties "

        ''' <summary>
        ''' A quote only has an ordered quantity, so the general Quantity reads and writes
        ''' QuantityOrder.
        ''' </summary>
        Public Overrides Property Quantity As Decimal
            Get
                Return QuantityOrder
            End Get
            Set(value As Decimal)
                QuantityOrder = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only to callers; it is set only on create, from the QuoteLineUsed column on fetch,
        ''' and reset by CloneAsNew.
        ''' </summary>
        Private Shared ReadOnly _LineUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsed)
        Public Overrides ReadOnly Property LineUsed() As Boolean
            Get
                Return Me.GetProperty(_LineUsedProperty)
            End Get
        End Property

#End Region

#Region " Calculations "

        ''' <summary>
        ''' Empty body: a quote line changes no transacted quantities when this is invoked.
        ''' </summary>
        Protected Overrides Sub UpdateTransactedQuantities(ByVal Line As Transaction.ISalesTransactionLine)
        End Sub

#End Region

#Region " Authorisation Rules "

        ''' <summary>
        ''' A used line refuses every write while rules are switched off (DoNotValidate). The
        ''' delivery, invoice, credit, return and back-order quantities are never writable on a
        ''' quote line.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Me.LineUsed AndAlso Me.RuleState = Validation.ValidationRuleState.DoNotValidate _
            Then Return False

            If propertyName.Equals(_QuantityDeliverProperty.Name) _
            OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) _
            OrElse propertyName.Equals(_QuantityCreditProperty.Name) _
            OrElse propertyName.Equals(_QuantityReturnProperty.Name) _
            OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) _
            Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " ValidationRules "

        ''' <summary>
        ''' QuantityChanged has priority -1, so it runs before CalculateTax (default 0) and before
        ''' any derived-class quantity rules with positive priority. The dependency rechecks the
        ''' string-named "WarningTotal" whenever the ordered quantity changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SalesQuoteLine)(AddressOf QuantityChanged, _QuantityOrderProperty, -1)
            ValidationRules.AddRule(Of SalesQuoteLine)(AddressOf CalculateTax, _QuantityOrderProperty)

            ValidationRules.AddDependentProperty(_QuantityOrderProperty.Name, "WarningTotal")
        End Sub

#End Region

#Region " Constructor "

        Protected Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A new line gets the next id, a quantity of 1, an unused flag and today's system date for
        ''' delivery. Its extended properties are loaded for id 0 because no stored id exists yet.
        ''' </summary>
        Protected Overloads Sub Child_Create()

            LoadProperty(Of Integer)(_IdProperty, Me.GetNextId)
            LoadProperty(_QuantityOrderProperty, 1)
            LoadProperty(Of Boolean)(_LineUsedProperty, False)
            LoadProperty(Of DateTime)(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesQuoteLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, _
                              ByVal AccountType As SalesLineType, _
                              currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("SalesQuoteLineId"))
                LoadProperty(Of SalesLineType)(_AccountTypeProperty, AccountType)

                ' Account holds a different id per line type: the GL account, product, job,
                ' service request or structured product. IC and IR read the same product columns.
                ' SP also loads the underlying ProductId into Account2.
                Select Case AccountType

                    Case SalesLineType.GL
                        LoadProperty(Of Integer)(_AccountProperty, .GetInteger("AccountId"))

                    Case SalesLineType.IC, SalesLineType.IR
                        LoadProperty(Of Integer)(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(Of Integer)(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(Of PricingMethod)(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(Of Integer)(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(Of Integer)(_LocationProperty, .GetInteger("LocationId"))

                    Case SalesLineType.JC
                        LoadProperty(Of Integer)(_AccountProperty, .GetInteger("JobId"))

                    Case SalesLineType.SV
                        LoadProperty(Of Integer)(_AccountProperty, .GetInteger("ServiceRequestId"))

                    Case SalesLineType.SP
                        LoadProperty(Of Integer)(_AccountProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(Of Integer)(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(Of Integer)(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(Of PricingMethod)(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(Of Integer)(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(Of Integer)(_LocationProperty, .GetInteger("LocationId"))

                End Select

                LoadProperty(Of Integer)(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(Of String)(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(Of String)(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(Of Integer)(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))
                LoadProperty(Of Integer)(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(Of Integer)(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(Of Integer)(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(Of Decimal)(_QuantityOrderProperty, .GetDecimal("Quantity"))
                ' Stored UnitCost is per selected unit; dividing by the stored factor gives the
                ' base-unit cost. For example, 24 for a box with factor 12 gives 2. OnInsertUpdate
                ' multiplies by the factor again before writing.
                LoadProperty(Of Decimal)(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor"), 0.0D))

                ' Charges are loaded from the foreign-currency columns, while BaseTax comes from
                ' the base Tax column.
                LoadProperty(Of Decimal)(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(Of Decimal)(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))
                LoadProperty(Of Decimal)(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(Of Decimal)(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))

                ' Rounded to two places, halves away from zero, e.g. 12.345 becomes 12.35.
                LoadProperty(Of Decimal)(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(Of Integer)(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(Of Decimal)(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(Of Decimal)(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(Of String)(_NotesProperty, .GetString("Notes"))
                LoadProperty(Of DateTime)(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(Of Boolean)(_LineUsedProperty, .GetBoolean("QuoteLineUsed"))

                ' Keeps the stored unit charge only if unit charge × quantity, rounded to the
                ' currency's decimals, matches the stored charge. Otherwise the unit charge is
                ' rebuilt as charge ÷ quantity. With unit 3.333, quantity 3 and 2 decimals, 9.999
                ' rounds to 10.00: a stored charge of 10.00 keeps 3.333, but 9.99 gives 3.33. Zero
                ' quantity keeps the stored value and skips the division.
                LoadProperty(Of Decimal)(_UnitChargeExclusiveProperty, If((Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeExclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeExclusive), Me.UnitChargeExclusive, Me.ChargeExclusive.SafeDivide(Me.Quantity)))
                LoadProperty(Of Decimal)(_UnitChargeInclusiveProperty, If((Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeInclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeInclusive), Me.UnitChargeInclusive, Me.ChargeInclusive.SafeDivide(Me.Quantity)))

            End With
            ' Loaded after the fields so the stored Id selects this line's extended properties.
            LoadProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesQuoteLine).Name, Me.Id))
        End Sub

        Protected Sub OnInsertUpdate(ByVal parent As SalesQuote)
            ' Lines with no account, and lines already used, are not written.
            If Me.Account = 0 OrElse LineUsed Then Exit Sub

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesQuoteLine]"

                    With cmd
                        ' InputOutput lets the merge procedure return the id it assigns to a new
                        ' row.
                        Dim Id As SqlParameter = .Parameters.AddWithValue("@SalesQuoteLineId", Me.Id)
                        Id.Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@SalesQuoteId", parent.Id)
                        ' Only the id parameters that match the line type are sent. IR sends
                        ' ProductId without AssemblyId, while SP sends the structured product, its
                        ' product and its assembly.
                        Select Case AccountType
                            Case SalesLineType.GL : .Parameters.AddWithValue("@AccountId", Me.Account)
                            Case SalesLineType.IC : .Parameters.AddWithValue("@ProductId", Me.Account) : .Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                            Case SalesLineType.JC : .Parameters.AddWithValue("@JobId", Me.Account)
                            Case SalesLineType.SV : .Parameters.AddWithValue("@ServiceRequestId", Me.Account)
                            Case SalesLineType.IR : .Parameters.AddWithValue("@ProductId", Me.Account)
                            Case SalesLineType.SP : .Parameters.AddWithValue("@StructuredProductId", Me.Account) : .Parameters.AddWithValue("@ProductId", Me.Account2) : .Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                        End Select

                        .Parameters.AddWithValue("@SalesLineTypeId", Convert.ToInt32(Me.AccountType))
                        .Parameters.AddWithValue("@LineNo", Me.LineNo)
                        .Parameters.AddWithValue("@SourceDocumentId", Me.SourceDocumentId)
                        .Parameters.AddWithValue("@SourceDocumentType", Me.SourceDocumentType)
                        .Parameters.AddWithValue("@SourceDocumentNumber", Me.SourceDocumentNumber)
                        .Parameters.AddWithValue("@SourceLineId", Me.SourceLineId)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .Parameters.AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)
                        .Parameters.AddWithValue("@ProjectId", Me.Project)
                        .Parameters.AddWithValue("@LocationId", Me.Location)
                        .Parameters.AddWithValue("@PricingMethodId", Me.PricingMethod)
                        .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)

                        .Parameters.AddWithValue("@Quantity", Me.Quantity)

                        ' Base-currency amounts go to the unprefixed parameters; the
                        ' Foreign-prefixed parameters below take the line's own currency amounts.
                        .Parameters.AddWithValue("@UnitCharge", Me.BaseUnitChargeExclusive)
                        .Parameters.AddWithValue("@UnitChargeIncl", Me.BaseUnitChargeInclusive)


                        ' UnitCost is sent only when the product allows cost editing. A line
                        ' without product details yields Nothing, which the If treats as false, so
                        ' the parameter is omitted.
                        If TryCast(Me, IProductDetail)?.ProductDetails.AllowUnitCostEdit = True Then _
                                .Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost * Me.UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@Charge", Me.BaseChargeExclusive)
                        .Parameters.AddWithValue("@ChargeIncl", Me.BaseChargeInclusive)
                        .Parameters.AddWithValue("@DiscountPercentage", Me.DiscountPercentage)
                        .Parameters.AddWithValue("@Discount", Me.BaseDiscount)
                        .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                        .Parameters.AddWithValue("@Tax", Me.BaseTax)
                        .Parameters.AddWithValue("@DeliveryDate", Me.DeliveryDate)
                        .Parameters.AddWithValue("@Total", Me.BaseTotal)

                        .Parameters.AddWithValue("@ForeignUnitCharge", Me.UnitChargeExclusive)
                        .Parameters.AddWithValue("@ForeignUnitChargeIncl", Me.UnitChargeInclusive)
                        .Parameters.AddWithValue("@ForeignCharge", Me.ChargeExclusive)
                        .Parameters.AddWithValue("@ForeignChargeIncl", Me.ChargeInclusive)
                        .Parameters.AddWithValue("@ForeignDiscount", Me.Discount)
                        .Parameters.AddWithValue("@ForeignTax", Me.Tax)
                        .Parameters.AddWithValue("@ForeignTotal", Me.Total)

                        .Parameters.AddWithValue("@Notes", Me.Notes)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' The returned id is taken only for new lines; existing lines keep their
                        ' id.
                        If IsNew Then LoadProperty(Of Integer)(_IdProperty, Convert.ToInt32(Id.Value))
                    End With

                    ' Children are saved inside the same connection scope after the id is settled,
                    ' so they are written against the line's final id.
                    FieldManager.UpdateChildren(Me)

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Deletes by the line's id alone; the parent is not used.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As SalesQuote)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesQuoteLine]"

                    With cmd
                        .Parameters.AddWithValue("@SalesQuoteLineId", Me.Id)

                        .ExecuteNonQuery()
                    End With

                End Using
            End Using

        End Sub

#End Region

#Region " Duplicate "

        ''' <summary>
        ''' After the base copy, a duplicated line is marked unused and its downstream quantities
        ''' are zeroed, so CanWriteProperty does not lock it.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            LoadProperty(_LineUsedProperty, False)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, 0D)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityReturnProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)
        End Sub

#End Region

    End Class

End Namespace
