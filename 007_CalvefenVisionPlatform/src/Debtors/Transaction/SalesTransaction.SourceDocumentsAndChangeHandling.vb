' Pulls lines from other sales documents, sales picks and sales templates into a sales
' transaction, and keeps the parent's change notifications in step with its children. The public
' AddSourceDocument overloads check the requested type, read the source by id and pass it to the
' Friend overload. That overload copies header values only onto an empty transaction and builds
' one new line per source line. Every copy loop turns off list change events and restores them in
' Finally. It then rechecks rules as on fetch and raises one change for Lines, so bound views
' refresh once rather than per line.
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ComponentModel
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Extensibility
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Schema
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Csla
Imports Csla.Core


Namespace Debtors.Transaction

    Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), L As BusinessListBase(Of L, C), C As {ISalesTransactionLine, ICheckRules})
        Inherits CalvefenTransactionBase(Of T, L, C)
        Implements ISalesTransaction, IExtendedProperty, IForeignExchange, ITransactionDocument, ICloneAsNew, IMaterials

        ''' <summary>
        ''' Sources are skipped, without any type check, when they are already on the transaction.
        ''' Otherwise the type must be in AllowedSourceTransactionTypes or an ArgumentException is
        ''' thrown, and the type then decides which generic ReadObject loads the source.
        ''' </summary>
        Public Overloads Sub AddSourceDocument(SourceId As Integer, SourceTransactionType As TransactionType) _
                           Implements ISalesTransaction.AddSourceDocument
            ' A source counts as present when some line has its id and a SourceDocumentType equal
            ' to the enum name. For example, id 15 of SalesOrder is skipped if any line has
            ' SourceDocumentId 15 and SourceDocumentType "SalesOrder".
            If Lines.Where(Function(p) p.SourceDocumentId = SourceId AndAlso p.SourceDocumentType = [Enum].GetName(GetType(TransactionType), SourceTransactionType)).Distinct.Count = 0 Then
                If Not AllowedSourceTransactionTypes.Contains(SourceTransactionType) Then Throw New ArgumentException(String.Format("Invalid transaction type passed, cannot accept {0} in a {1}", [Enum].GetName(GetType(TransactionType), SourceTransactionType).ToFriendlyName, Me.GetType.Name.ToFriendlyName))
                Select Case SourceTransactionType
                    Case TransactionType.CustomerJournal

                    Case TransactionType.PeriodicBill

                    Case TransactionType.CustomerOffsetAllocation

                    Case TransactionType.SalesQuote
                        ' Each sales type is read in full through its own generic base and handed
                        ' to the Friend overload, which copies its lines.
                        AddSourceDocument(CalvefenTransactionBase(Of SalesQuote, SalesQuoteLineList, SalesQuoteLine).ReadObject(SourceId))
                    Case TransactionType.SalesOrder
                        AddSourceDocument(CalvefenTransactionBase(Of SalesOrder, SalesOrderLineList, SalesOrderLine).ReadObject(SourceId))
                    Case TransactionType.SalesDelivery
                        AddSourceDocument(CalvefenTransactionBase(Of SalesDelivery, SalesDeliveryLineList, SalesDeliveryLine).ReadObject(SourceId))
                    Case TransactionType.SalesInvoice
                        AddSourceDocument(CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine).ReadObject(SourceId))
                    Case TransactionType.SalesCredit
                        AddSourceDocument(CalvefenTransactionBase(Of SalesCredit, SalesCreditLineList, SalesCreditLine).ReadObject(SourceId))
                    Case TransactionType.SalesReturn
                        AddSourceDocument(CalvefenTransactionBase(Of SalesReturn, SalesReturnLineList, SalesReturnLine).ReadObject(SourceId))
                    Case TransactionType.SalesPick
                        ' A pick is not copied line by line; it reworks the lines of the orders it
                        ' picks from.
                        Me.AddSalesPickDocument(SourceId)

                End Select
            End If
        End Sub

        ''' <summary>
        ''' Every document in the batch must share one TransactionType and one Account, or
        ''' ArgumentOutOfRangeException is thrown. An empty list passes both checks and adds
        ''' nothing.
        ''' </summary>
        Public Overloads Sub AddSourceDocument(documents As List(Of TransactionFinderInfo)) Implements ISalesTransaction.AddSourceDocument
            If (From doc In documents Select doc.TransactionType).Distinct.Count > 1 Then Throw New ArgumentOutOfRangeException("Only a single transaction type can be passed to this routine")
            If (From doc In documents Select doc.Account).Distinct.Count > 1 Then Throw New ArgumentOutOfRangeException("Only a single customer account can be used to this routine")

            ' Documents go newest date first, and the higher Id wins a tie. For example, (1 Mar,
            ' id 7), (1 Mar, id 9) and (28 Feb, id 12) are added as 9, 7, 12. So on an empty
            ' transaction the newest document is the one that can set the header values.
            For Each doc In (From d In documents Order By (d.TransactionDate) Descending, (d.Id) Descending)
                AddSourceDocument(doc.Id, doc.TransactionType)
            Next
        End Sub

        ''' <summary>
        ''' Loads each order the pick draws from, then repoints the matching order lines at the pick
        ''' and sets their quantity to what is picked but not yet delivered.
        ''' </summary>
        Private Sub AddSalesPickDocument(salesPickId As Integer)

            With CalvefenTransactionBase(Of SalesPick, SalesPickLineList, SalesPickLine).ReadObject(salesPickId)

                ' Load the source orders to insert the lines into the transaction
                For Each orderId In (From ln In .Lines Select (ln.SourceOrderId)).Distinct.ToList
                    ' Orders already on the transaction are skipped by the duplicate check, so
                    ' picking from a loaded order does not copy its lines twice.
                    AddSourceDocument(orderId, TransactionType.SalesOrder)
                Next

                Dim newItem As Boolean
                ' The current event setting is kept so the Finally block can put it back as it
                ' was.
                newItem = Lines.RaiseListChangedEvents
                ' Holds the order line ids this pick covers, for the zeroing step below.
                Dim linesToPick As New HashSet(Of Integer)((From ln In .Lines Select (ln.SourceOrderLineId)).ToList)
                ' Process the new pick lines with the transaction lines
                Try
                    Lines.RaiseListChangedEvents = False

                    ' Product lines that allow sales picking but are not on this pick get quantity
                    ' zero, so only picked quantities remain for those products. Lines that are
                    ' not product details, or whose product does not allow picking, keep their
                    ' quantity.
                    Lines.Where(Function(ln) Not linesToPick.Contains(ln.SourceOrderLineId) AndAlso (TypeOf (ln) Is IProductDetail) AndAlso DirectCast((ln), IProductDetail).ProductDetails.AllowSalesPick).ToList.ForEach(Sub(ln)
                                                                                                                                                                                                                                ln.Quantity = 0D
                                                                                                                                                                                                                            End Sub)

                    For Each salesPickLine In .Lines
                        ' find the source line
                        Dim line = Lines.FirstOrDefault(Function(ln) ln.SourceOrderLineId = salesPickLine.SourceOrderLineId)
                        ' Only the first line with the same order line id is updated. Pick lines
                        ' whose order line is not on the transaction are ignored, and the updated
                        ' line's source fields now point at the pick instead of the order.
                        If line IsNot Nothing Then
                            ' Populate the new details
                            line.SourceDocumentType = String.Format("{0:g}", .TransactionType)
                            line.SourceDocumentNumber = .TransactionNumber
                            line.SourceDocumentId = .Id
                            line.SourceLineId = salesPickLine.Id

                            ' The outstanding picked amount becomes the line quantity: for
                            ' example, picked 10 and delivered 4 gives 6.
                            line.Quantity = (salesPickLine.QuantityPick - salesPickLine.QuantityDelivered)

                        End If
                    Next
                Finally

                    ' Restored in Finally so a failure while reading or updating lines does not
                    ' leave the list silent.
                    Lines.RaiseListChangedEvents = newItem
                End Try

            End With


        End Sub

        ''' <summary>
        ''' A zero SourceDocumentId marks a line not taken from a source, so any nonzero id makes
        ''' this true.
        ''' </summary>
        Public Function SourceDocumentExists() As Boolean
            Return (From p In Lines Where p.SourceDocumentId <> 0).Count > 0
        End Function

        ''' <summary>
        ''' Copies a source document's lines onto this one; the first source, on an empty
        ''' document, also sets the customers and header values. Each source line becomes a line of
        ''' the same type filled by PopulateLineData.
        ''' </summary>
        Friend Overloads Sub AddSourceDocument(source As ISalesTransaction)
            ' Header values are copied only onto a transaction with no source and no lines, so a
            ' second source adds lines without overwriting the customers or header.
            If Not HasSourceDocument AndAlso Lines.Count = 0 Then
                OrderCustomer = source.OrderCustomer
                ' LoadProperty sets delivery and invoice customers without running rules or
                ' raising changes, unlike OrderCustomer, which goes through its setter.
                LoadProperty(_DeliveryCustomerProperty, source.DeliveryCustomer)
                LoadProperty(_InvoiceCustomerProperty, source.InvoiceCustomer)
                Reference = source.Reference
                Instructions = source.Instructions
                PriceEntryMode = source.PriceEntryMode
                DiscountPercentage = source.DiscountPercentage
                ' Analysis code, project and sales rep are copied only when the debtor defaults
                ' keep them at header level; otherwise they travel on the lines.
                If Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then AnalysisCode = source.AnalysisCode
                If Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then Project = source.Project
                If Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then SalesRepresentative = source.SalesRepresentative
                Location = source.Location
                LoadProperty(_DeliveryAddressIdProperty, source.DeliveryAddressId)
                LoadProperty(_DeliveryAddressProperty, source.DeliveryAddress)
                ' The rate is copied only for a valid foreign currency. BypassPropertyChecks lets
                ' both values be set without per-property rule checks firing in between.
                If source.CurrencyDetails.IsValid AndAlso Not source.CurrencyDetails.IsBaseCurrency Then
                    Using BypassPropertyChecks
                        ExchangeRateIsFixed = source.ExchangeRateIsFixed
                        ExchangeRate = source.ExchangeRate
                    End Using
                End If
                ExtendedProperties.CopyExtendedProperties(DirectCast(source, IExtendedProperty))
            End If

            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                For Each sourceLine As ISalesTransactionLine In source.Lines
                    ' Each new line takes the source line's account type, so the mix of line kinds
                    ' matches the source.
                    Dim line = DirectCast(Lines, ISalesTransactionLineList).AddNew(sourceLine.AccountType, False)
                    line.PopulateLineData(source, Me.GetType, sourceLine)
                Next
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                ' Rules run once for the whole batch as on fetch, then one Lines change is raised
                ' in place of the suppressed per-line events.
                CheckRules(ValidationRuleState.OnFetch)
                PropertyHasChanged(CalvefenTransactionBase(Of T, L, C)._LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Applies a sales template. A nonzero template customer must equal OrderCustomer, or
        ''' ArgumentException is thrown; zero means any customer may use it.
        ''' </summary>
        Private Sub AddTemplateDocument(templateId As Integer) Implements ISalesTransaction.AddTemplateDocument

            Dim template = CalvefenGeneralBusinessBase(Of SalesTemplate).ReadObject(templateId)
            Dim newItem As Boolean
            newItem = Lines.RaiseListChangedEvents

            If Not template.Customer = 0 Then
                If OrderCustomer <> template.Customer Then
                    ' Raise error if selected template is billed to another customer
                    Throw New ArgumentException("Template customer must be the same as the transaction")

                End If
            End If

            ' The levels are read once and passed to every template line, so each line knows which
            ' of these values it holds itself.
            Dim analysisCodeLevel = Defaults.DR.AnalysisCodeLevel
            Dim projectLevel = Defaults.DR.ProjectLevel
            Dim salesRepLevel = Defaults.DR.SalesRepLevel

            If Lines.Count = 0 Then
                DirectCast(Me, IExtendedProperty)?.ExtendedProperties.CopyExtendedProperties(template)
                ' Header text from the template fills only nonblank values, and only on a
                ' transaction with no lines yet.
                If Not String.IsNullOrWhiteSpace(template.Reference) Then Reference = template.Reference
                If Not String.IsNullOrWhiteSpace(template.Notes) Then Notes = template.Notes
                If Not String.IsNullOrWhiteSpace(template.Instructions) Then Instructions = template.Instructions

                ' Zero template codes are ignored, so they never clear a value already set.
                If analysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso Not template.AnalysisCode = 0 Then AnalysisCode = template.AnalysisCode
                If projectLevel = TransactionLevelMethod.ByHeader AndAlso Not template.Project = 0 Then Project = template.Project
                If salesRepLevel = TransactionLevelMethod.ByHeader AndAlso Not template.SalesRepresentative = 0 Then Me.SalesRepresentative = template.SalesRepresentative
                ' The template discount is used only when the transaction has none of its own.
                If DiscountPercentage = 0 Then DiscountPercentage = template.DiscountPercentage

            End If

            Try
                Lines.RaiseListChangedEvents = False

                For Each line In template.Lines
                    ' Each template line becomes a new line of the same account type, filled using
                    ' this transaction's currency details and the levels read above, then given
                    ' the template line's extended properties.
                    Dim newLine = DirectCast(DirectCast(Lines, ISalesTransactionLineList).AddNew(line.AccountType, False), ISalesTransactionLine)
                    CType(newLine, ISalesTransactionLine).TemplatePopulateLineData(template, line, CurrencyDetails, analysisCodeLevel, projectLevel, salesRepLevel)
                    CType(newLine, IExtendedProperty).ExtendedProperties.CopyExtendedProperties(line)
                Next

            Finally
                ' Same finishing steps as a source copy: rules as on fetch, events restored, one
                ' Lines change.
                CheckRules(ValidationRuleState.OnFetch)
                Lines.RaiseListChangedEvents = newItem
                ' Trigger the rule checks ...
                PropertyHasChanged(CalvefenTransactionBase(Of T, L, C)._LinesProperty.Name)

            End Try

        End Sub

        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' Changes inside the extended property list are raised as a change of the
            ' ExtendedProperties property itself.
            If TypeOf e.ChildObject Is ExtendedPropertyList Then
                PropertyHasChanged(_ExtendedPropertiesProperty.Name)
            End If

            If TypeOf e.ChildObject Is Common.Transaction.ManufactureMaterialLineList OrElse
                TypeOf e.ChildObject Is ManufactureMaterialLine Then
                PropertyHasChanged(_MaterialsProperty.Name)
                ' If a material changes the associated material line we need to update the line state
                If TypeOf e.ChildObject Is ManufactureMaterialLine Then
                    ' Only a named property change on a material line rechecks rules for the
                    ' transaction line whose Id matches its TransactionLineId. List-level changes
                    ' carry no name and skip this.
                    If Not String.IsNullOrEmpty(e.PropertyChangedArgs?.PropertyName) Then
                        Dim line = Lines.FirstOrDefault(Function(ln) ln.Id = DirectCast(e.ChildObject, ManufactureMaterialLine).TransactionLineId)
                        line?.CheckRules(ValidationRuleState.OnFetch, _MaterialsProperty.Name)
                    End If
                End If
            End If

        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            ' A change to any of the three customers also raises DeliveryAddress first, so address
            ' rules and bindings refresh before the customer's own change is raised.
            If propertyName.Equals(_DeliveryCustomerProperty.Name) OrElse propertyName.Equals(_InvoiceCustomerProperty.Name) OrElse propertyName.Equals(_OrderCustomerProperty.Name) Then
                PropertyHasChanged(SalesTransaction(Of T, L, C)._DeliveryAddressProperty.Name)
            End If
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        ''' <summary>
        ''' New lines always take the header delivery date, but take the header discount only when
        ''' the line allows DiscountPercentage to be written.
        ''' </summary>
        Private Sub UpdateNewLineValues(NewLine As ISalesTransactionLine) Implements ISalesTransaction.UpdateNewLineValues
            ' Populate this to the new line (if not new or set this will blow away the lines details
            NewLine.DeliveryDate = Me.DeliveryDate
            ' Discount set to last used discount
            If TryCast(NewLine, CSLA.Core.BusinessBase).CanWriteProperty("DiscountPercentage") Then
                NewLine.DiscountPercentage = Me.DiscountPercentage
            End If
        End Sub

    End Class

End Namespace
