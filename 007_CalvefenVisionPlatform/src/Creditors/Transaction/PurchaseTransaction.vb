Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Header of every purchase document (requisition, order, delivery, invoice, return, credit):
    ''' the supplier accounts, dates, currency, landed cost and totals, the copying of lines from
    ''' source documents and templates, and the data portal methods that call the document's own
    ''' OnCreate/OnFetch/OnInsertUpdate/OnDelete.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseTransaction(Of T As PurchaseTransaction(Of T, L, C),
                                                    L As {BusinessListBase(Of L, C), IPurchaseTransactionLineList},
                                                    C As {IPurchaseTransactionLine, ICheckRules})
        Inherits CalvefenTransactionBase(Of T, L, C)
        Implements IPurchaseTransaction, IExtendedProperty, IForeignExchange, ILandedCost, ICloneAsNew

#Region " Registered Properties "

        Public Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Public Shared ReadOnly _OrderSupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("OrderSupplier", "Order Supplier"))
        Public Shared ReadOnly _InvoiceSupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("InvoiceSupplier", "Invoice Supplier"))
        Public Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference", String.Empty))
        Public Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate", "Transaction Date"))
        Public Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("DeliveryDate", "Delivery Date"))
        Public Shared ReadOnly _AgingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AgingDate", "Aging Date"))
        Public Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("AnalysisCode", "Analysis Code"))
        Public Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Project"))
        Public Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Location"))
        Public Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes", "Notes", String.Empty))
        Public Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ExchangeRateIsFixed", "Exchange Rate Is Fixed"))
        Public Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ExchangeRate", "Exchange Rate", 1D))
        Public Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("DeliveryInstructions", "Delivery Instructions", String.Empty))
        Public Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("DeliveryMethod", "Delivery Method"))
        Public Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("OrderNumber", "Order Number", String.Empty))
        Public Shared ReadOnly _OrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("OrderReference", "Order Reference", String.Empty))
        Public Shared ReadOnly _IsOrderAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsOrderAutomatic", "Is Order Automatic"))
        Public Shared ReadOnly _PriceEntryModeProperty As PropertyInfo(Of TransactionPriceMode) = RegisterProperty(Of TransactionPriceMode)(New PropertyInfo(Of TransactionPriceMode)("PriceEntryMode", "Price Entry Mode"))
        Public Shared ReadOnly _LandedCostMethodProperty As PropertyInfo(Of LandedCostCalculationMethod) = RegisterProperty(Of LandedCostCalculationMethod)(New PropertyInfo(Of LandedCostCalculationMethod)("LandedCostMethod", "Landed Cost Method"))
        Public Shared ReadOnly _LandedCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("LandedCost", "Landed Cost"))
        Public Shared ReadOnly _UseForeignCurrencyLandedCostProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("UseForeignCurrencyLandedCost", "Use Foreign Currency Landed Cost"))
        Public Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountPercentage", "Discount Percentage"))
        Public Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(New PropertyInfo(Of ExtendedPropertyList)("ExtendedProperties"))
        Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(New PropertyInfo(Of ExtendedPropertyTemplateItemInfoList)("LinesExtendedProperties"))

#End Region

#Region " Header Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Property IPurchaseTransaction_TransactionNumber As String Implements IPurchaseTransaction.TransactionNumber
            Get
                Return TransactionNumber
            End Get
            Set(value As String)
                TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The supplier the document is kept against: the order supplier here, the invoice
        ''' supplier on invoices and credits.
        ''' </summary>
        Public Overridable Property Supplier As Integer Implements IPurchaseTransaction.Supplier
            Get
                Return OrderSupplier
            End Get
            Set(value As Integer)
                OrderSupplier = value
            End Set
        End Property

        Public Property OrderSupplier As Integer Implements IPurchaseTransaction.OrderSupplier
            Get
                Return GetProperty(_OrderSupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_OrderSupplierProperty, value)
            End Set
        End Property

        Public Property InvoiceSupplier As Integer Implements IPurchaseTransaction.InvoiceSupplier
            Get
                Return GetProperty(_InvoiceSupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_InvoiceSupplierProperty, value)
            End Set
        End Property

        Public Property Reference As String Implements IPurchaseTransaction.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Public Property TransactionDate As Date Implements IPurchaseTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Public Property DeliveryDate As Date Implements IPurchaseTransaction.DeliveryDate
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_DeliveryDateProperty, value)
            End Set
        End Property

        Public Property AgingDate As Date Implements IPurchaseTransaction.AgingDate
            Get
                Return GetProperty(_AgingDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_AgingDateProperty, value)
            End Set
        End Property

        Public Property AnalysisCode As Integer Implements IPurchaseTransaction.AnalysisCode
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property Project As Integer Implements IPurchaseTransaction.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property Location As Integer Implements IPurchaseTransaction.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Public Property Notes As String Implements IPurchaseTransaction.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Public Property ExchangeRateIsFixed As Boolean Implements IPurchaseTransaction.ExchangeRateIsFixed, IForeignExchange.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value)
            End Set
        End Property

        Public Property ExchangeRate As Decimal Implements IPurchaseTransaction.ExchangeRate, IForeignExchange.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        Public Property DeliveryInstructions As String Implements IPurchaseTransaction.DeliveryInstructions
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
            Set(value As String)
                SetProperty(_DeliveryInstructionsProperty, value)
            End Set
        End Property

        Public Property DeliveryMethod As Integer Implements IPurchaseTransaction.DeliveryMethod
            Get
                Return GetProperty(_DeliveryMethodProperty)
            End Get
            Set(value As Integer)
                SetProperty(_DeliveryMethodProperty, value)
            End Set
        End Property

        Public Property OrderNumber As String Implements IPurchaseTransaction.OrderNumber
            Get
                Return GetProperty(_OrderNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_OrderNumberProperty, value)
            End Set
        End Property

        Public Property OrderReference As String Implements IPurchaseTransaction.OrderReference
            Get
                Return GetProperty(_OrderReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_OrderReferenceProperty, value)
            End Set
        End Property

        Public Property IsOrderAutomatic As Boolean Implements IPurchaseTransaction.IsOrderAutomatic
            Get
                Return GetProperty(_IsOrderAutomaticProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsOrderAutomaticProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Order numbers drawn on a delivery or invoice come from the purchase order sequence.
        ''' </summary>
        Public ReadOnly Property UseOrderAutomaticNumbering As Boolean Implements IPurchaseTransaction.UseOrderAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder))
            End Get
        End Property

        Public Property PriceEntryMode As TransactionPriceMode Implements IPurchaseTransaction.PriceEntryMode
            Get
                Return GetProperty(_PriceEntryModeProperty)
            End Get
            Set(value As TransactionPriceMode)
                SetProperty(_PriceEntryModeProperty, value)
            End Set
        End Property

        Public Property DiscountPercentage As Decimal Implements IPurchaseTransaction.DiscountPercentage
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_DiscountPercentageProperty, value)
            End Set
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IPurchaseTransaction.ExtendedProperties, IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Private ReadOnly Property ParentID As Integer Implements IExtendedProperty.ParentID
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList Implements IPurchaseTransaction.LinesExtendedProperties
            Get
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", [Enum].GetName(GetType(TransactionType), TransactionType)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Purchase documents never override their lines' validation, so the lines always check
        ''' their ordered quantities.
        ''' </summary>
        Public ReadOnly Property ValidationOverridden As Boolean Implements IPurchaseTransaction.ValidationOverridden
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Supplier Details "

        Public Overridable ReadOnly Property SupplierDetails As SupplierDetailInfo Implements IPurchaseTransaction.SupplierDetails
            Get
                Return OrderSupplierDetails
            End Get
        End Property

        Public ReadOnly Property OrderSupplierDetails As SupplierDetailInfo Implements IPurchaseTransaction.OrderSupplierDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(OrderSupplier)
            End Get
        End Property

        Public ReadOnly Property InvoiceSupplierDetails As SupplierDetailInfo Implements IPurchaseTransaction.InvoiceSupplierDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(InvoiceSupplier)
            End Get
        End Property

        Public ReadOnly Property PhysicalAddress As String Implements IPurchaseTransaction.PhysicalAddress
            Get
                Return If(SupplierDetails.PhysicalAddress Is Nothing, String.Empty, SupplierDetails.PhysicalAddress.ToString)
            End Get
        End Property

        Public ReadOnly Property PostalAddress As String Implements IPurchaseTransaction.PostalAddress
            Get
                Return If(SupplierDetails.PostalAddress Is Nothing, String.Empty, SupplierDetails.PostalAddress.ToString)
            End Get
        End Property

        Public Function IsSupplierValid() As Boolean Implements IPurchaseTransaction.IsSupplierValid
            Return SupplierDetails.IsValid AndAlso SupplierDetails.Active
        End Function

        ''' <summary>
        ''' The supplier can be changed while nothing on the document came from another document.
        ''' </summary>
        Public Function CanChangeSupplier() As Boolean Implements IPurchaseTransaction.CanChangeSupplier
            Return Not IsProcessed AndAlso Not HasSourceDocument AndAlso CanWriteProperty(_OrderSupplierProperty.Name)
        End Function

        ''' <summary>
        ''' Moves the document to another supplier; with refreshCosts the lines are repriced for it.
        ''' </summary>
        Public Sub ChangeSupplier(supplier As Integer, refreshCosts As Boolean) Implements IPurchaseTransaction.ChangeSupplier
            If Not CanChangeSupplier() Then Throw New InvalidOperationException("The supplier cannot be changed on this transaction")
            Me.Supplier = supplier
            If refreshCosts Then Me.RefreshCosts()
        End Sub

#End Region

#Region " Currency "

        Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements IPurchaseTransaction.CurrencyDetails, IForeignExchange.CurrencyDetails
            Get
                Return SupplierDetails.Group.Currency
            End Get
        End Property

        Public Overridable ReadOnly Property UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return Not CurrencyDetails.IsBaseCurrency AndAlso SupplierDetails.IsValid AndAlso CurrencyDetails.IsValid
            End Get
        End Property

        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

        Public Function GetClonedForeignExchangeObject() As ForeignExchange Implements IPurchaseTransaction.GetClonedForeignExchangeObject
            Return ForeignExchange.GetObject(Me)
        End Function

#End Region

#Region " Landed Cost "

        Public Property LandedCostMethod As LandedCostCalculationMethod Implements IPurchaseTransaction.LandedCostMethod
            Get
                Return GetProperty(_LandedCostMethodProperty)
            End Get
            Set(value As LandedCostCalculationMethod)
                SetProperty(_LandedCostMethodProperty, value)
            End Set
        End Property

        Public Property LandedCost As Decimal Implements IPurchaseTransaction.LandedCost
            Get
                Return GetProperty(_LandedCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_LandedCostProperty, value)
            End Set
        End Property

        Public Property UseForeignCurrencyLandedCost As Boolean Implements IPurchaseTransaction.UseForeignCurrencyLandedCost
            Get
                Return GetProperty(_UseForeignCurrencyLandedCostProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseForeignCurrencyLandedCostProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The landed cost in base currency: a foreign landed cost is converted at the document's
        ''' rate, e.g. 50 at rate 0.5 gives 100.
        ''' </summary>
        Public ReadOnly Property BaseLandedCost As Decimal Implements IPurchaseTransaction.BaseLandedCost
            Get
                If UseForeignCurrencyLandedCost AndAlso ExchangeRate <> 0D Then
                    Return Decimal.Round(LandedCost / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                End If
                Return LandedCost
            End Get
        End Property

        ''' <summary>
        ''' Sets the landed cost past the write checks, when it is copied from a source document.
        ''' </summary>
        Private Sub SetLandedCost(value As Decimal) Implements ILandedCost.SetLandedCost
            LoadProperty(_LandedCostProperty, value)
        End Sub

#End Region

#Region " Totals "

        Public ReadOnly Property Total As Decimal Implements IPurchaseTransaction.Total
            Get
                Return Lines.Cast(Of IPurchaseTransactionLine).Sum(Function(obj) obj.Total)
            End Get
        End Property

        Public ReadOnly Property BaseTotal As Decimal Implements IPurchaseTransaction.BaseTotal
            Get
                Return Lines.Cast(Of IPurchaseTransactionLine).Sum(Function(obj) obj.BaseTotal)
            End Get
        End Property

        Public ReadOnly Property BaseTax As Decimal Implements IPurchaseTransaction.BaseTax
            Get
                Return Lines.Cast(Of IPurchaseTransactionLine).Sum(Function(obj) obj.BaseTotal - obj.BaseTotalExclusive)
            End Get
        End Property

        Public ReadOnly Property TotalWeight As Mass Implements IPurchaseTransaction.TotalWeight
            Get
                Dim result As New Mass With {.Value = 0, .Measure = Defaults.IC.MassUnit}
                For Each line As IPurchaseTransactionLine In Lines
                    Dim weight = DirectCast(line.TotalWeight.Copy(), Mass)
                    weight.Convert(result.Measure)
                    result.Value += weight.Value
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property TotalVolume As Volume Implements IPurchaseTransaction.TotalVolume
            Get
                Dim result As New Volume With {.Value = 0, .Measure = Defaults.IC.VolumeUnit}
                For Each line As IPurchaseTransactionLine In Lines
                    Dim volume = DirectCast(line.TotalVolume.Copy(), Volume)
                    volume.Convert(result.Measure)
                    result.Value += volume.Value
                Next
                Return result
            End Get
        End Property

#End Region

#Region " Lines "

        Public ReadOnly Property TransactionLines As IPurchaseTransactionLineList Implements IPurchaseTransaction.TransactionLines
            Get
                Return Lines
            End Get
        End Property

        Public MustOverride ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType) Implements IPurchaseTransaction.AllowedSourceTransactionTypes

        ''' <summary>
        ''' The short name of the quantity this document transacts, e.g. "Invoice".
        ''' </summary>
        Protected MustOverride Function GetShortTransactionName() As String

        Private Function IPurchaseTransaction_GetShortTransactionName() As String Implements IPurchaseTransaction.GetShortTransactionName
            Return GetShortTransactionName()
        End Function

        Public ReadOnly Property HasSourceDocument As Boolean Implements IPurchaseTransaction.HasSourceDocument
            Get
                Return Lines.Any(Function(obj As C) obj.SourceDocumentId > 0)
            End Get
        End Property

        Public ReadOnly Property CanAddSourceDocument As Boolean Implements IPurchaseTransaction.CanAddSourceDocument
            Get
                Return AllowedSourceTransactionTypes IsNot Nothing AndAlso AllowedSourceTransactionTypes.Count > 0 AndAlso Not IsProcessed
            End Get
        End Property

        Public ReadOnly Property HasOrder As Boolean Implements IPurchaseTransaction.HasOrder
            Get
                Return Lines.Any(Function(obj As C) obj.SourceOrderId > 0)
            End Get
        End Property

        ''' <summary>
        ''' Header values a new line takes: the delivery date, and the analysis code, project and
        ''' location when they are kept by header.
        ''' </summary>
        Public Sub UpdateNewLineValues(NewLine As IPurchaseTransactionLine) Implements IPurchaseTransaction.UpdateNewLineValues
            NewLine.DeliveryDate = DeliveryDate
            If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then NewLine.AnalysisCode = AnalysisCode
            If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso NewLine.AccountType <> PurchaseLineType.JC Then NewLine.Project = Project
            If Location <> 0 AndAlso NewLine.Location = 0 Then NewLine.Location = Location
            If NewLine.DiscountPercentage = 0D Then NewLine.DiscountPercentage = DiscountPercentage
        End Sub

        Public Sub CheckLineRules() Implements IPurchaseTransaction.CheckLineRules
            Lines.ToList.ForEach(Sub(obj) obj.CheckRules(RuleState))
        End Sub

        Public Sub UpdateAllEmptyLocations() Implements IPurchaseTransaction.UpdateAllEmptyLocations
            RunOnLines(Sub(obj) If obj.Location = 0 AndAlso (obj.AccountType = PurchaseLineType.IC OrElse obj.AccountType = PurchaseLineType.SP) Then obj.Location = Location)
        End Sub

        Public Sub UpdateAllDeliveryDates() Implements IPurchaseTransaction.UpdateAllDeliveryDates
            RunOnLines(Sub(obj) obj.DeliveryDate = DeliveryDate)
        End Sub

        Public Sub UpdateLineDiscountValues() Implements IPurchaseTransaction.UpdateLineDiscountValues
            RunOnLines(Sub(obj) obj.DiscountPercentage = DiscountPercentage)
        End Sub

        Public Sub RefreshCosts() Implements IPurchaseTransaction.RefreshCosts
            RunOnLines(Sub(obj) obj.RefreshCost())
        End Sub

        ''' <summary>
        ''' Runs an edit over every line with list events off, then raises one Lines change.
        ''' </summary>
        Private Sub RunOnLines(action As Action(Of C))
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(action)
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Adds a stock line for the product the barcode belongs to, at the barcode's location and
        ''' unit of measure when it names them.
        ''' </summary>
        Public Function AddICLine(barcode As String) As IPurchaseTransactionLine Implements IPurchaseTransaction.AddICLine
            Dim found = BarcodeFinder.FindProduct(barcode)
            If found.Product = 0 Then Throw New Core.Exception.DoesNotExistException(GetType(Inventory.Product))
            Dim line As IPurchaseTransactionLine = TransactionLines.AddNew(PurchaseLineType.IC)
            line.Account = found.Product
            If found.Location <> 0 Then line.Location = found.Location
            If found.UnitOfMeasure <> 0 Then line.UnitOfMeasure = found.UnitOfMeasure
            Return line
        End Function

        ''' <summary>
        ''' Expands the structured product line at index into one line per product of its matrix
        ''' that is not on the document yet, inserted below it with no quantity.
        ''' </summary>
        Public Sub AddSPLines(index As Integer) Implements IPurchaseTransaction.AddSPLines
            Dim spLine As C = Lines(index)
            If spLine.AccountType <> PurchaseLineType.SP Then Throw New ArgumentException("Invalid line index passed")
            Dim lineLocation As Integer = If(spLine.Location = 0, Location, spLine.Location)
            Dim existingProductIds As String = (From obj In Lines Where obj.AccountType = PurchaseLineType.SP AndAlso obj.Location = lineLocation
                                                Select productId = obj.Account2.ToString).Distinct.ToList.ToDelimeterSeparatedString(",")
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[getMatrixProducts]"
                        cmd.Parameters.AddWithValue("@StructuredProductId", spLine.Account)
                        cmd.Parameters.AddTableParameter("@ProductId", existingProductIds)
                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            While dr.Read
                                Dim productLine = CType(spLine.Copy, C)
                                Lines.Insert(index + 1, productLine)
                                productLine.Account2 = dr.GetInteger("ProductId")
                                If lineLocation <> 0 Then productLine.Location = lineLocation
                                productLine.Quantity = 0D
                            End While
                        End Using
                    End Using
                End Using
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        ''' <summary>
        ''' Removes the structured product's lines that have no product, or carry no quantity and
        ''' nothing transacted, and are not linked to an order line.
        ''' </summary>
        Public Sub RemoveBlankSPLines(structuredProductId As Integer) Implements IPurchaseTransaction.RemoveBlankSPLines
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                For idx As Integer = Lines.Count - 1 To 0 Step -1
                    Dim line As C = Lines(idx)
                    If line.AccountType = PurchaseLineType.SP AndAlso line.Account = structuredProductId AndAlso line.SourceOrderLineId = 0 Then
                        If line.Account2 = 0 OrElse (line.Quantity = 0D AndAlso line.QuantityOrdered = 0D AndAlso line.QuantityDelivered = 0D AndAlso
                                                     line.QuantityInvoiced = 0D AndAlso line.QuantityReturned = 0D AndAlso line.QuantityCredited = 0D) Then
                            Lines.RemoveAt(idx)
                        End If
                    End If
                Next
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

#End Region

#Region " Source Documents & Templates "

        Public Overloads Sub AddSourceDocument(documents As List(Of TransactionFinderInfo)) Implements IPurchaseTransaction.AddSourceDocument
            If (From doc In documents Select doc.TransactionType).Distinct.Count > 1 Then Throw New ArgumentOutOfRangeException("Only a single transaction type can be passed to this routine")
            If (From doc In documents Select doc.Account).Distinct.Count > 1 Then Throw New ArgumentOutOfRangeException("Only a single supplier account can be used to this routine")
            For Each doc In documents.OrderBy(Function(d) d.TransactionDate).ThenBy(Function(d) d.Id)
                AddSourceDocument(doc.Id, doc.TransactionType)
            Next
        End Sub

        ''' <summary>
        ''' Copies the lines of a source document (a requisition, order or delivery) that are not on
        ''' this document yet. A document already copied is skipped.
        ''' </summary>
        Public Overloads Sub AddSourceDocument(SourceId As Integer, SourceTransactionType As TransactionType) Implements IPurchaseTransaction.AddSourceDocument
            Dim typeName As String = [Enum].GetName(GetType(TransactionType), SourceTransactionType)
            If Lines.Any(Function(obj As C) obj.SourceDocumentId = SourceId AndAlso obj.SourceDocumentType = typeName) Then Return
            If AllowedSourceTransactionTypes Is Nothing OrElse Not AllowedSourceTransactionTypes.Contains(SourceTransactionType) Then
                Throw New ArgumentException(String.Format("Invalid transaction type passed, cannot accept {0} in a {1}", typeName.ToFriendlyName, Me.GetType.Name.ToFriendlyName))
            End If
            Select Case SourceTransactionType
                Case TransactionType.PurchaseRequisition
                    AddSourceDocument(CalvefenTransactionBase(Of PurchaseRequisition, PurchaseRequisitionLineList, PurchaseRequisitionLine).ReadObject(SourceId))
                Case TransactionType.PurchaseOrder
                    AddSourceDocument(CalvefenTransactionBase(Of PurchaseOrder, PurchaseOrderLineList, PurchaseOrderLine).ReadObject(SourceId))
                Case TransactionType.PurchaseDelivery
                    AddSourceDocument(CalvefenTransactionBase(Of PurchaseDelivery, PurchaseDeliveryLineList, PurchaseDeliveryLine).ReadObject(SourceId))
                Case TransactionType.PurchaseInvoice
                    AddSourceDocument(CalvefenTransactionBase(Of PurchaseInvoice, PurchaseInvoiceLineList, PurchaseInvoiceLine).ReadObject(SourceId))
            End Select
        End Sub

        ''' <summary>
        ''' The first source document sets the header (suppliers, references, currency, landed
        ''' cost); each source line becomes a line of the same type filled by PopulateLineData.
        ''' </summary>
        Friend Overloads Sub AddSourceDocument(source As IPurchaseTransaction)
            If Not HasSourceDocument AndAlso Lines.Count = 0 Then
                OrderSupplier = source.OrderSupplier
                LoadProperty(_InvoiceSupplierProperty, source.InvoiceSupplier)
                Reference = source.Reference
                OrderReference = source.OrderReference
                If source.TransactionType = TransactionType.PurchaseOrder AndAlso Not IsOrderAutomatic Then OrderNumber = source.TransactionNumber
                DeliveryInstructions = source.DeliveryInstructions
                DeliveryMethod = source.DeliveryMethod
                PriceEntryMode = source.PriceEntryMode
                DiscountPercentage = source.DiscountPercentage
                If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then AnalysisCode = source.AnalysisCode
                If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then Project = source.Project
                Location = source.Location
                If source.CurrencyDetails.IsValid AndAlso Not source.CurrencyDetails.IsBaseCurrency Then
                    Using BypassPropertyChecks
                        ExchangeRateIsFixed = source.ExchangeRateIsFixed
                        ExchangeRate = source.ExchangeRate
                    End Using
                End If
                If source.LandedCostMethod <> LandedCostCalculationMethod.None Then
                    LoadProperty(_LandedCostMethodProperty, source.LandedCostMethod)
                    LoadProperty(_UseForeignCurrencyLandedCostProperty, source.UseForeignCurrencyLandedCost)
                    SetLandedCost(source.LandedCost)
                End If
                ExtendedProperties.CopyExtendedProperties(DirectCast(source, IExtendedProperty))
            End If

            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                For Each sourceLine As IPurchaseTransactionLine In source.Lines
                    Dim line As IPurchaseTransactionLine = TransactionLines.AddNew(sourceLine.AccountType, False)
                    line.PopulateLineData(source, Me.GetType, sourceLine)
                Next
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                CheckRules(ValidationRuleState.OnFetch)
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Copies a purchase template: its supplier and header values when the document is empty,
        ''' then one line per template line.
        ''' </summary>
        Public Sub AddTemplateDocument(templateId As Integer) Implements IPurchaseTransaction.AddTemplateDocument
            Dim template As PurchaseTemplate = PurchaseTemplate.GetObject(templateId)
            If Lines.Count = 0 Then
                If template.Supplier <> 0 Then Supplier = template.Supplier
                If Not String.IsNullOrEmpty(template.Reference) Then Reference = template.Reference
                If Not String.IsNullOrEmpty(template.DeliveryInstructions) Then DeliveryInstructions = template.DeliveryInstructions
                If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso template.AnalysisCode <> 0 Then AnalysisCode = template.AnalysisCode
                If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso template.Project <> 0 Then Project = template.Project
                DiscountPercentage = template.DiscountPercentage
            End If

            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                For Each templateLine As PurchaseTemplateLine In template.Lines
                    Dim line As IPurchaseTransactionLine = TransactionLines.AddNew(templateLine.AccountType, False)
                    line.TemplatePopulateLineData(template, templateLine, CurrencyDetails, Defaults.CR.AnalysisCodeLevel, Defaults.CR.ProjectLevel)
                Next
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                CheckRules(ValidationRuleState.OnFetch)
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

#End Region

#Region " Ledger Postings "

        ''' <summary>
        ''' An invoice credits the supplier with its total and a credit debits it; the outstanding
        ''' amount is debit less credit. Other purchase documents post nothing to the creditors
        ''' ledger.
        ''' </summary>
        Protected Overrides ReadOnly Property CreditorLedgerPostings As IEnumerable(Of IPostCRTransactionLine)
            Get
                Dim sign As Integer
                If TransactionType = TransactionType.PurchaseInvoice Then
                    sign = -1
                ElseIf TransactionType = TransactionType.PurchaseCredit Then
                    sign = 1
                Else
                    Return Nothing
                End If
                Return New List(Of IPostCRTransactionLine) From {
                    CRPosting.NewObject(InvoiceSupplier, Id,
                                        If(sign > 0, BaseTotal, 0D), If(sign < 0, BaseTotal, 0D), sign * BaseTotal,
                                        If(sign > 0, Total, 0D), If(sign < 0, Total, 0D), sign * Total,
                                        CurrencyDetails.Id, ExchangeRateIsFixed, ExchangeRate,
                                        Me.GetType.Name.ToFriendlyName, TransactionNumber, Reference, TransactionDate, AgingDate, TransactionType)}
            End Get
        End Property

#End Region

#Region " Validation "

        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                ' Requisitions and orders post nothing, so no period has to be open for them.
                If TransactionType = TransactionType.PurchaseRequisition OrElse TransactionType = TransactionType.PurchaseOrder Then Return New List(Of Date)
                Return New List(Of Date) From {TransactionDate}
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplier, _OrderSupplierProperty, 0)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplier, _InvoiceSupplierProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf SupplierRequired, _OrderSupplierProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf SupplierValueUpdated, _OrderSupplierProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf SupplierValueUpdated, _InvoiceSupplierProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf ReferenceRequired, _ReferenceProperty)
            ValidationRules.AddRule(Of T)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of T)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidProject, _ProjectProperty, 1)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplierAnalysisCode, _AnalysisCodeProperty, 1)
            ValidationRules.AddRule(AddressOf CommonRules.ValidLocation, _LocationProperty)
            ValidationRules.AddRule(Of T)(AddressOf ExchangeRateValid, _ExchangeRateProperty)
            ValidationRules.AddRule(Of T)(AddressOf DiscountPercentageInRange, _DiscountPercentageProperty)
            ValidationRules.AddRule(Of T)(AddressOf DeliveryDateValid, _DeliveryDateProperty)
            ValidationRules.AddDependentProperty(_OrderSupplierProperty, _ReferenceProperty)
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _DeliveryDateProperty)
        End Sub

        Private Shared Function SupplierRequired(target As T, e As RuleArgs) As Boolean
            If target.OrderSupplier = 0 Then
                e.Description = "A supplier is required"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' On an edited, unprocessed document a supplier change brings in the supplier's floating
        ''' rate (buy rate), analysis code and delivery instructions.
        ''' </summary>
        Private Shared Function SupplierValueUpdated(target As T, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.IsProcessed Then Return True
            Dim details As SupplierDetailInfo = target.SupplierDetails
            If Not details.IsValid Then Return True
            If Not target.ExchangeRateIsFixed Then
                target.LoadProperty(_ExchangeRateProperty, If(details.Group.Currency.IsBaseCurrency OrElse details.Group.Currency.BuyRate = 0D, 1D, details.Group.Currency.BuyRate))
            End If
            If target.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode = 0 Then
                target.LoadProperty(_AnalysisCodeProperty, details.AnalysisCode)
            End If
            If String.IsNullOrEmpty(target.DeliveryInstructions) Then
                target.LoadProperty(_DeliveryInstructionsProperty, details.DeliveryInstructions)
            End If
            Return True
        End Function

        Private Shared Function ReferenceRequired(target As T, e As RuleArgs) As Boolean
            If target.IsProcessed OrElse Not target.SupplierDetails.IsValid Then Return True
            If target.SupplierDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "A reference is required for this supplier"
                Return False
            End If
            Return True
        End Function

        Protected Shared Function ProjectRequired(target As T, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.Defaults.CR.ForceProject AndAlso target.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso target.Project = 0 Then
                e.Description = "A valid project should be selected"
                Return False
            End If
            Return True
        End Function

        Protected Shared Function AnalysisCodeRequired(target As T, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.Defaults.CR.ForceAnalysisCode AndAlso target.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode = 0 Then
                e.Description = "A valid analysis code should be selected"
                Return False
            End If
            Return True
        End Function

        Private Shared Function ExchangeRateValid(target As T, e As RuleArgs) As Boolean
            If target.ExchangeRate <= 0D Then
                e.Description = "The exchange rate must be greater than zero"
                Return False
            End If
            Return True
        End Function

        Private Shared Function DiscountPercentageInRange(target As T, e As RuleArgs) As Boolean
            If target.DiscountPercentage < 0D OrElse target.DiscountPercentage > 100D Then
                e.Description = "The discount percentage must be between 0 and 100"
                Return False
            End If
            Return True
        End Function

        Private Shared Function DeliveryDateValid(target As T, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.DeliveryDate.Date < target.TransactionDate.Date AndAlso target.TransactionType = TransactionType.PurchaseOrder Then
                e.Description = "The delivery date cannot be before the transaction date"
                e.Severity = RuleSeverity.Warning
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Rule to check that a transaction contains at least one line with a quantity.
        ''' </summary>
        Protected Shared Function MustHaveAtLeastOneItem(target As T, e As RuleArgs) As Boolean
            e.Description = String.Format("At least one line must have a {0} quantity", target.GetShortTransactionName().ToLower)
            Return target.Lines.Cast(Of IPurchaseTransactionLine)().Any(Function(obj) obj.Quantity <> Decimal.Zero)
        End Function

        ''' <summary>
        ''' Warns (or, without the right to order below it, stops) when the document total is under
        ''' the supplier's minimum order, and warns when it is under the free freight minimum.
        ''' </summary>
        Protected Shared Function MinimumOrderAndFreeFreightValidate(target As T, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            Dim details As SupplierDetailInfo = target.SupplierDetails
            If Not details.IsValid OrElse (details.MinimumOrder = 0D AndAlso details.MinimumFreeFreightOrder = 0D) Then Return True

            Dim totalOrder As Decimal = Decimal.Round(target.Lines.Cast(Of IPurchaseTransactionLine).Sum(Function(obj) obj.CostExclusive), details.Group.Currency.Decimals)
            Dim shortFallMinimumOrder As Decimal = details.MinimumOrder - totalOrder
            Dim shortFallMinimumFreeFreightOrder As Decimal = details.MinimumFreeFreightOrder - totalOrder
            If shortFallMinimumOrder > 0D Then
                e.Description = String.Format("The order requires another {0} to meet the expected amount of {1}.", shortFallMinimumOrder, details.MinimumOrder)
                e.Severity = If(PurchaseTransactionExtendedSecurity.CanProcessBelowMinimumOrder(), RuleSeverity.Warning, RuleSeverity.Error)
                Return False
            ElseIf shortFallMinimumFreeFreightOrder > 0D Then
                e.Description = String.Format("Free delivery is available if additional {0} is added to the total transaction.", shortFallMinimumFreeFreightOrder)
                e.Severity = RuleSeverity.Warning
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Processing "

        ''' <summary>
        ''' Every line is marked dirty so that posting writes all of them, then the document is
        ''' saved as posted.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            Lines.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
            OnInsertUpdate(True)
        End Sub

        ''' <summary>
        ''' Lines with no account are dropped before the document is saved.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                Lines.Where(Function(obj) obj.Account = 0).ToList.ForEach(Sub(obj) Lines.Remove(obj))
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

#End Region

#Region " Clone "

        ''' <summary>
        ''' A copy is a new unsaved document with a new number (or the automatic placeholder) and
        ''' today's dates; the reference is cleared.
        ''' </summary>
        Protected Overridable Sub CloneAsNew()
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If
            LoadProperty(_ReferenceProperty, String.Empty)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_AgingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            For Each line As ICloneAsNew In Lines
                line.CloneAsNew()
            Next
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            CloneAsNew()
        End Sub

#End Region

#Region " Data Access "

        Protected MustOverride Sub OnCreate()
        Protected MustOverride Sub OnFetch(Id As Integer)
        Protected MustOverride Sub OnInsertUpdate(IsPosted As Boolean)
        Protected MustOverride Sub OnDelete(Id As Integer)

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList([Enum].GetName(GetType(TransactionType), TransactionType), 0))
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_AgingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
            LoadProperty(_ExchangeRateProperty, 1D)
            OnCreate()
            MyBase.DataPortal_Create()
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As ReadObjectViewCriteria)
            LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList([Enum].GetName(GetType(TransactionType), TransactionType), criteria.Value))
            OnFetch(criteria.Value)
            ' In read-object mode no rules run, so the loaded document is not validated.
            If Not criteria.ReadObjectMode Then
                CheckRules(ValidationRuleState.OnFetch)
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
            End If
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of T, Integer))
            OnDelete(criteria.Value)
        End Sub

#End Region

    End Class

End Namespace
