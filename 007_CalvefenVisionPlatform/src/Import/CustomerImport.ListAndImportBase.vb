' Reads customer rows from an imported data table into CustomerImport objects, then turns each
' savable object into a SQL batch that inserts or updates that customer. DataPortal_Fetch loads
' the lookup lists once and converts coded columns to ids through ImportBase.MapValue. Each row's
' conversion errors are stored in that object's InvalidValues. The head office set is guarded by a
' lock and seeded with stored links, so IsBranchAccount and IsHeadOfficeAccount see both stored
' and imported links. CustomerImportBase checks rules on savable items, then emits one transaction
' per item plus a final cache refresh.
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Criteria
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace Import

#Region " Customer Import "

    ''' <summary>
    ''' Import a group of Customers from a datatable, core functionality in the base class
    ''' </summary>
    <Serializable()> _
    Public Class CustomerImportList
        Inherits CalvefenBusinessListBase(Of CustomerImportList, CustomerImport)

#Region " Head Office Accounts "

        ''' <summary>
        ''' Each entry has the form "HeadOfficeId.CustomerId", so head office 12 with branch 45 is
        ''' stored as "12.45"; being a set, a pair is held at most once.
        ''' </summary>
        Private HeadOfficeList As New HashSet(Of String)
        'lock object for concurrency functions
        Private _lockObject As New Object

        ''' <summary>
        ''' Adding the same pair a second time leaves the set unchanged.
        ''' </summary>
        Public Sub AddHeadOffice(ByVal CustomerId As Integer, ByVal HeadOfficeId As Integer)
            SyncLock _lockObject
                If Not HeadOfficeList.Contains($"{HeadOfficeId}.{CustomerId}") Then
                    HeadOfficeList.Add($"{HeadOfficeId}.{CustomerId}")
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Removing a pair that was never added does nothing.
        ''' </summary>
        Public Sub RemoveHeadOffice(ByVal CustomerId As Integer, ByVal HeadOfficeId As Integer)
            SyncLock _lockObject
                HeadOfficeList.Remove($"{HeadOfficeId}.{CustomerId}")
            End SyncLock
        End Sub

        ''' <summary>
        ''' A customer is a branch if any entry ends with a dot and its id: "12.45" makes 45 a
        ''' branch, while "12.145" does not match 45 because the dot anchors the number.
        ''' </summary>
        Friend Function IsBranchAccount(ByVal CustomerId As Integer, ByVal validateDatabase As Boolean) As Boolean
            Dim linked As Boolean
            SyncLock _lockObject
                linked = HeadOfficeList.Any(Function(o) o.EndsWith($".{CustomerId}"))
            End SyncLock
            ' The lock is released before the database is queried, and OrElse skips the query
            ' whenever an in-memory link was found or validateDatabase is False.
            Return linked _
                OrElse (validateDatabase AndAlso ScalarCommand.RecordExists("SELECT NULL FROM [dr].[Customer] WHERE CustomerId = @CustomerId AND HeadOfficeId IS NOT NULL", "@CustomerId", CustomerId))
        End Function

        ''' <summary>
        ''' Matches entries that start with the id and a dot: "12.45" makes 12 a head office, but
        ''' "120.45" does not match 12.
        ''' </summary>
        Friend Function IsHeadOfficeAccount(ByVal CustomerId As Integer, ByVal validateDatabase As Boolean) As Boolean
            Dim linked As Boolean
            SyncLock _lockObject
                linked = HeadOfficeList.Any(Function(o) o.StartsWith($"{CustomerId}."))
            End SyncLock
            ' Counts as a head office in the database if any stored customer names this id as its
            ' head office.
            Return linked _
                OrElse (validateDatabase AndAlso ScalarCommand.RecordExists("SELECT NULL FROM [dr].[Customer] WHERE HeadOfficeId = @CustomerId", "@CustomerId", CustomerId))
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Being private, the constructor cannot be called with New from outside the class, so
        ''' lists are not built that way.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds one CustomerImport per file row that has a code. The lookups are loaded once,
        ''' limited to the entries active for customers, and shared by every row; lookup-backed
        ''' columns are converted to their ids before being set, and each row's errors are collected
        ''' in its InvalidValues.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
            ' List change notifications stay off while rows are added and are switched back on at
            ' the end of the fill.
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Sort codes, analysis codes and trading terms are narrowed to the entries active
                ' for customers, so an inactive code fails conversion like an unknown one.
                Dim sortCodes = Common.SortCodeLookupInfoList.GetList.Where(Function(o) o.CustomerActive).ToList()
                Dim analysisCodes = Common.AnalysisCodeLookupInfoList.GetList.Where(Function(o) o.CustomersActive).ToList()
                Dim tradingTerms = Common.TradingTermLookupInfoList.GetList.Where(Function(o) o.CustomersActive).ToList()
                Dim taxCodes = Common.TaxCodeLookupInfoList.GetList
                Dim groups = CustomerGroupLookupInfoList.GetList
                Dim territories = TerritoryLookupInfoList.GetList
                Dim industries = IndustryLookupInfoList.GetList
                Dim priceScales = Inventory.PriceScaleLookupInfoList.GetList
                Dim salesRepresentatives = SalesRepresentativeLookupInfoList.GetList
                Dim locations = Inventory.LocationLookupInfoList.GetList
                ' The full customer list serves both as the lookup for HeadOfficeCode and as the
                ' source of existing head office links.
                Dim customers = CustomerLookupInfoList.GetList

                ' Each lookup-backed property, with the list its codes are converted through.
                Dim lookups As New Dictionary(Of String, IEnumerable(Of ILookupInfo)) From {
                    {"SortCode", sortCodes},
                    {"AnalysisCode", analysisCodes},
                    {"TradingTerm", tradingTerms},
                    {"TaxCode", taxCodes},
                    {"CustomerGroup", groups},
                    {"Territory", territories},
                    {"Industry", industries},
                    {"PriceScaleCode", priceScales},
                    {"SalesRepresentative", salesRepresentatives},
                    {"SalesLocation", locations},
                    {"HeadOfficeCode", customers}}

                ' Links of customers that already have a head office are loaded first, so the branch
                ' and head office checks also see existing links.
                customers.Where(Function(c) c.HeadOfficeId <> 0).ToList().ForEach(Sub(c) AddHeadOffice(c.Id, c.HeadOfficeId))

                ' The column mapped to Code identifies each customer; a row with a blank code is
                ' ignored.
                Dim idColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
                ' Rows are processed in table order, and each row yields at most one object.
                For Each row As DataRow In criteria.Data.Rows
                    Dim code As String = Convert.ToString(row(idColumn))
                    If String.IsNullOrWhiteSpace(code) Then Continue For

                    ' The returned object's Id tells stored customers apart: a value above zero
                    ' means it already exists.
                    Dim obj As CustomerImport = CustomerImport.GetCustomer(code)
                    ' With UpdateOnly, a code that no stored customer has is dropped.
                    If criteria.UpdateOnly AndAlso obj.Id <= 0 Then Continue For

                    ' The same delegate goes to MapValue and SetValue, so conversion and
                    ' assignment errors are both recorded against this row's object.
                    Dim addToInvalidMapping As Action(Of String, String) = AddressOf obj.InvalidValues.Add
                    ' The object joins the list before its values are set, so it stays in the list
                    ' even when every mapping fails.
                    AddAsync(obj)

                    For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                        ' Mappings with no file column, or whose cell is Nothing, leave the
                        ' property untouched.
                        If String.IsNullOrWhiteSpace(mapping.FileColumn) OrElse row(mapping.FileColumn) Is Nothing Then Continue For
                        Dim fileValue = Convert.ToString(row(mapping.FileColumn))
                        ' The raw text is kept because a lookup conversion replaces fileValue with
                        ' an id, while SetValue still receives the text as it appeared in the
                        ' file.
                        Dim originalValue = fileValue
                        Try
                            ' A blank lookup result moves to the next mapping, so the property keeps
                            ' its current value.
                            Dim lookup As IEnumerable(Of ILookupInfo) = Nothing
                            ' The dictionary keys must equal what ToFieldName returns for the
                            ' mapped property; otherwise the raw text is set without conversion.
                            If lookups.TryGetValue(mapping.ImportClassProperty.ToFieldName(), lookup) Then
                                fileValue = ImportBase.MapValue(lookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                            End If

                            ' SetValue receives the converted value, the raw text and the error
                            ' delegate, so it can report errors against this row.
                            mapping.SetValue(Of CustomerImport)(obj, fileValue, originalValue, addToInvalidMapping, mapping.ImportClassProperty)
                        Catch ex As System.Exception
                            ' A failure on one mapping is recorded against that property; the
                            ' remaining mappings and rows are still processed.
                            obj.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                        End Try
                    Next
                Next
            End Using
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Import a group of Customers from a datatable, core functionality in the base class
    ''' </summary>
    <Serializable()> _
    Public Class CustomerImportBase
        Inherits CalvefenImportBase(Of CustomerImportList, CustomerImport)

        ''' <summary>
        ''' Names the object type this import updates.
        ''' </summary>
        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Customer"
            End Get
        End Property

        ''' <summary>
        ''' Builds one BEGIN/COMMIT batch per savable item, in preview order, and always ends with
        ''' the cache refresh, even when no item is savable.
        ''' </summary>
        Public Overrides Function GetScripts() As List(Of String)
            Dim scripts = New List(Of String)
            ' The |COLUMNS| placeholder is replaced with the insert column list, and @Id OUTPUT
            ' receives the new customer's id for the statements that follow.
            Dim importCustomerTemplate As String = "EXEC [dr].[importCustomer] @CustomerId = @Id OUTPUT, |COLUMNS| "
            ' Passes @Id as both the fourth and fifth argument, with U as the last one.
            Dim massUpdateScript As String = "EXEC [admin].[changeLogMassUpdate] dr,Customer,@Id,@Id,U"

            ' Run after @Id is set and before the update; the matching merge statement runs right
            ' after the update.
            Dim ValidateStatement = "EXEC [core].[validateReconciliationLog] 'Vision453609U', '[dr].[Customer]', 'CustomerId', @Id"

            Dim MergeToBaseStatement = "EXEC [core].[mergeReconciliationLog] 'Vision453609U', '[dr].[Customer]', 'CustomerId', @Id"


            ' String.Format yields EXEC [core].[updateCache] 'Customer'.
            Dim Cacheupdate As String = String.Format("EXEC {0} 'Customer'", "[core].[updateCache]")

            For Each Item As CustomerImport In _previewData
                If (Item.IsSavable) Then
                    Dim importScript As String
                    Dim script = New Text.StringBuilder
                    script.AppendLine("BEGIN")
                    script.AppendLine("BEGIN TRAN")
                    ' @Id is declared in every batch, because both the insert and the update paths
                    ' write it before use.
                    script.AppendLine($"DECLARE @Id AS INTEGER")

                    ' New customers only get the insert and extended properties; addresses, bank
                    ' details, document options and the change log are written for existing
                    ' customers only.
                    If (Item.IsNew) Then
                        'new customer
                        importScript = importCustomerTemplate.Replace("|COLUMNS|", BuildInsertString(Me.Mappings, Item, "@CreatedBy", "@ApplicationKey"))
                        script.AppendLine(importScript)
                        script.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, Item))

                    Else
                        'existing customer
                        script.AppendLine($"SELECT @Id = {Item.Id}")
                        ' Needs @Id, which the SELECT just above sets to the stored customer's id.
                        script.AppendLine(ValidateStatement)

                        ' The update uses only the selected mappings, while the insert above uses
                        ' all of Me.Mappings.
                        script.AppendLine(BuildUpdateString(Me.Mappings.SelectedMappings, Item, "[dr].[Customer]", "CustomerId", "@Id", "LastModifiedBy", "LastModifiedOn"))

                        ' Merge runs right after the update, so the update sits between the
                        ' validate and merge calls.
                        script.AppendLine(MergeToBaseStatement)
                        'Adresses
                        script.AppendLine(BuildAddressUpdateStatements("[dr].[Address]", "CustomerId", Item, AddressType.Postal))
                        ' Physical and delivery addresses follow the postal one, each written for
                        ' the same @Id.
                        script.AppendLine(BuildAddressUpdateStatements("[dr].[Address]", "CustomerId", Item, AddressType.Physical))
                        script.AppendLine(BuildAddressUpdateStatements("[dr].[Address]", "CustomerId", Item, AddressType.Delivery))

                        'modify bank account
                        script.AppendLine(BuildBankUpdateStatements("[dr].[BankAccount]", "CustomerId", Item))
                        ' The extended property update is also appended again later in this
                        ' branch.
                        script.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, Item))

                        'modify document options
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesQuote))
                        ' One statement is built per transaction type, all on the same document
                        ' option table.
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesOrder))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesDelivery))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesInvoice))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesCredit))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.SalesReturn))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.Payment))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.Receipt))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.JobCostedInvoice))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.JobCredit))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.JobEstimate))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.JobPreInvoice))
                        script.AppendLine(BuildDocumentOptionUpdateStatements("[dr].[CustomerDocumentOption]", "CustomerId", Item, TransactionType.ServiceQuote))

                        script.AppendLine(BuildExtendedPropertyUpdate(Mappings, Item))
                        ' The change log entry is written last, after all updates to this customer
                        ' in the batch.
                        script.AppendLine(massUpdateScript)
                    End If

                    ' Every statement for the item runs inside one transaction, committed at the
                    ' end of the batch.
                    script.AppendLine("COMMIT TRAN")
                    script.AppendLine("END")

                    scripts.Add(script.ToString)
                End If
                ' The progress callback runs once per preview item, whether or not that item
                ' produced a script.
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            Next

            ' Added after all customer batches and outside their transactions.
            scripts.Add(Cacheupdate)

            Return scripts
        End Function

        ''' <summary>
        ''' The savable items are copied with ToList before the loop, so any item savable at the
        ''' start is checked even if its state changes during the checks.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()
            For Each Item As CustomerImport In (From obj In GetPreviewData
                                                Where obj.IsSavable).ToList
                ' The progress callback runs before each item's rule check.
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
                Item.CheckRules(ValidationRuleState.OnUpdate)

            Next

        End Sub

    End Class

#End Region

End Namespace
