Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Rules
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory

Namespace Validation

    Public Class HasTransactionsRule
        ''' <summary>
        ''' Holds the reference queries as compile-time string constants. CanDeleteRecord takes only
        ''' STRUCTURED_PRODUCT from here and writes the queries for the other types inline.
        ''' TransactionsExist repeats some of the same text inline too. A table added to one of
        ''' these constants must also be added to the matching Case in those methods before their
        ''' checks see it.
        ''' </summary>
        Private Class CONSTANTS
            ''' <summary>
            ''' A UNION takes its column names from its first SELECT. The reader looks up
            ''' "ReferenceType" and "Reference" by name, so the first branch of every query must
            ''' keep both aliases. Later branches may leave them out, as several of the case-file
            ''' and activity branches do.
            ''' </summary>
            Public Class QUERY
                Public Class DELETE
                    ' Copy the following bad boy to create a rule
                    Public Const SUPPLIER As String = "SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE OrderSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE OrderSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE OrderSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE OrderSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE OrderSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE InvoiceSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE InvoiceSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE InvoiceSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE InvoiceSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE InvoiceSupplierId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE SupplierId = @Id " &
                            "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE SupplierId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostCR] WHERE SupplierId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE SupplierId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityContact] WHERE SupplierId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id "
                    ''' <summary>
                    ''' Service items are checked both as owned by the customer (CustomerId) and as
                    ''' invoiced to the customer (InvoiceCustomerId). Both branches are labelled
                    ''' 'Service Item' and merge into one row. Case files are matched both directly
                    ''' by CustomerId and through the link table by the Customer type name.
                    ''' </summary>
                    Public Const CUSTOMER As String = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostDR] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[Casefile] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CasefileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityContact] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE CustomerId = @Id " &
                            "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE InvoiceCustomerId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuote] WHERE CustomerId = @Id "
                    ''' <summary>
                    ''' Manufacture issue and return lines refer to a product through AssemblyId,
                    ''' not ProductId. Case-file and activity links are found in the generic link
                    ''' tables by the literal type name plus ParentId. If the Product class moves to
                    ''' another namespace, the literal and the type names stored in those tables
                    ''' must still agree, or those links stop being found.
                    ''' </summary>
                    Public Const PRODUCT As String = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Stocktake' AS ReferenceType, NULL AS Reference FROM [ic].[StocktakeLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostIC] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuoteLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Manufacture Issue Line' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureIssueLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Manufacture Return Line' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureReturnLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Job Cost Line' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Job Estimate Line' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Inventory.Product' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Inventory.Product' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE ProductId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE ProductId = @Id"
                    ''' <summary>
                    ''' A fixed asset counts as used when it has a posting in [trn].[PostFA], a
                    ''' journal or depreciation run line, a line on any purchase document, or a
                    ''' service item linked to it. The "UNiON" keyword in the last branch reads the
                    ''' same as UNION, because T-SQL keywords are not case-sensitive.
                    ''' </summary>
                    Public Const FIXED_ASSET As String = "SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostFA] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Journal Line' AS ReferenceType, NULL AS Reference FROM [fa].[FixedAssetJournalLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Depreciation Run Line' AS ReferenceType, NULL AS Reference FROM [fa].[DepreciationRunLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE FixedAssetId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE FixedAssetId = @Id " &
                            "UNiON SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE FixedAssetId = @Id "
                    ' Where clause to compensate
                    ' PRODUCT
                    Private Const STRUCTURED_WHERE As String =
                            "WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) "
                    ' Where clause to compensate
                    ' PRODUCT
                    Private Const STRUCTURED_ASSY_WHERE As String =
                            "WHERE AssemblyId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) "
                    ' Same as product
                    Public Const STRUCTURED_PRODUCT As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesOrderLine] " &
                            "         " & STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesDeliveryLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesInvoiceLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesReturnLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesCreditLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseOrderLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseCreditLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseDeliveryLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseInvoiceLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseReturnLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Stocktake' AS ReferenceType, NULL AS Reference " &
                            "FROM [ic].[StocktakeLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference " &
                            "FROM [ic].[TransferLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference " &
                            "FROM [trn].[PostIC] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesQuoteLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Manufacture Issue Line' AS ReferenceType, NULL AS Reference " &
                            "FROM [ic].[ManufactureIssueLine] " &
                            STRUCTURED_ASSY_WHERE & " " &
                            "UNION SELECT TOP 1 'Manufacture Return Line' AS ReferenceType, NULL AS Reference " &
                            "FROM [ic].[ManufactureReturnLine] " &
                            STRUCTURED_ASSY_WHERE & " " &
                            "UNION SELECT TOP 1 'Job Cost Line' AS ReferenceType, NULL AS Reference " &
                            "FROM [jc].[JobCostLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Job Estimate Line' AS ReferenceType, NULL AS Reference " &
                            "FROM [jc].[JobEstimateLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseRequisitionLine] " &
                            STRUCTURED_WHERE & " " &
                            "UNION SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesQuoteLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesOrderLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesDeliveryLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesInvoiceLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesReturnLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference " &
                            "FROM [dr].[SalesCreditLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseRequisitionLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseOrderLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseCreditLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseDeliveryLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseInvoiceLine] " &
                            "WHERE StructuredProductId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference " &
                            "FROM [cr].[PurchaseReturnLine] " &
                            "WHERE StructuredProductId = @Id"
                    ''' <summary>
                    ''' Covers sales document lines, stock transfer and cashbook lines that carry
                    ''' the job, job postings in [trn].[PostJC], and case-file and activity links
                    ''' whose ParentTypeFullName equals the Job class name. The last two branches
                    ''' leave out "AS Reference"; the first branch names that column for the whole
                    ''' union.
                    ''' </summary>
                    Public Const JOB As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostJC] WHERE JobId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.JobCosting.Job' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.JobCosting.Job' AND ParentId = @Id"
                    ''' <summary>
                    ''' Tax codes are searched on sales and purchase document lines, tax postings in
                    ''' [trn].[PostTX], and service action lines and templates.
                    ''' </summary>
                    Public Const TAX_CODE As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostTX] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE TaxCodeId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE TaxCodeId = @Id"
                    ''' <summary>
                    ''' An account is caught either as a line account (AccountId) or as the bank
                    ''' account on a cashbook header (BankAccountId). Both branches are labelled
                    ''' 'Cashbook' and merge into one row. The four journal labels 'Supplier
                    ''' Journal', 'Customer Journal', 'Journal' and 'Standing Journal' are distinct,
                    ''' so each stays its own row.
                    ''' </summary>
                    Public Const GL_ACCOUNT As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[Cashbook] WHERE BankAccountId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [gl].[JournalLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Standing Journal' AS ReferenceType, NULL AS Reference FROM [gl].[StandingJournalLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostGL] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE AccountId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE AccountId = @Id"
                    ''' <summary>
                    ''' Searches document lines, periodic bill lines, supplier, customer and
                    ''' standing journal lines, and cashbook lines. No posting table is in this
                    ''' list.
                    ''' </summary>
                    Public Const ANALYSIS_CODE As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Standing Journal' AS ReferenceType, NULL AS Reference FROM [gl].[StandingJournalLine] WHERE AnalysisCodeId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE AnalysisCodeId = @Id  "
                    ''' <summary>
                    ''' Delivery methods are stored on document headers, so only header tables are
                    ''' searched here: orders, deliveries and invoices on both the sales and the
                    ''' purchase side.
                    ''' </summary>
                    Public Const DELIVERY_METHOD As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE DeliveryMethodId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE DeliveryMethodId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE DeliveryMethodId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE DeliveryMethodId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE DeliveryMethodId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE DeliveryMethodId = @Id "
                    ''' <summary>
                    ''' Only sales-side tables are searched: sales document lines, periodic bill
                    ''' lines and customer journal lines.
                    ''' </summary>
                    Public Const SALES_REP As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE SalesRepresentativeId = @Id " &
                            "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE SalesRepresentativeId = @Id"
                    ''' <summary>
                    ''' Project ids are searched on document and periodic bill lines, cashbook and
                    ''' journal lines, general ledger postings in [trn].[PostGL], and case files.
                    ''' </summary>
                    Public Const PROJECT As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [gl].[JournalLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostGL] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFile] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE ProjectId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE ProjectId = @Id"
                    ''' <summary>
                    ''' Location is checked on both line tables and header tables. Header and line
                    ''' branches with the same label, such as the two 'Sales Order' branches, merge
                    ''' into one row. A transfer line matches when the location is either its source
                    ''' (FromLocation) or its destination (ToLocation).
                    ''' </summary>
                    Public Const LOCATION As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Stocktake' AS ReferenceType, NULL AS Reference FROM [ic].[StocktakeLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE FromLocation = @Id OR ToLocation = @Id " &
                            "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostIC] WHERE LocationId = @Id " &
                            "UNION  SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuote] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisition] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE LocationId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE LocationId = @Id"
                    ''' <summary>
                    ''' Assemblies are found by AssemblyId on sales lines from quote through credit,
                    ''' and on manufacture order, issue and return lines.
                    ''' </summary>
                    Public Const ASSEMBLY As String =
                            "SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuoteLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AssemblyId = @Id  " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Manufacture Order' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureOrderLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Manufacture Issue' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureIssueLine] WHERE AssemblyId = @Id " &
                            "UNION SELECT TOP 1 'Manufacture Return' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureReturnLine] WHERE AssemblyId = @Id"
                    ''' <summary>
                    ''' Currency is read from sales and purchase document headers and from supplier
                    ''' and customer journal lines.
                    ''' </summary>
                    Public Const CURRENCY As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE CurrencyId = @Id " &
                            "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE CurrencyId = @Id"
                    ''' <summary>
                    ''' Staff are found on job estimate, job cost and timesheet lines, and on
                    ''' service action, template and quote lines.
                    ''' </summary>
                    Public Const STAFF As String =
                            "SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE StaffId = @Id " &
                            "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE StaffId = @Id " &
                            "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE StaffId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE StaffId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE StaffId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE StaffId = @Id"
                    ''' <summary>
                    ''' A unit of measure is searched on every line type that carries a quantity:
                    ''' sales and purchase documents, stock transfers, job costs and service lines.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE UnitOfMeasureId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE UnitOfMeasureId = @Id"
                    ''' <summary>
                    ''' FormatErrorMessage prints labels exactly as written here, so changing a
                    ''' label changes the text users see.
                    ''' </summary>
                    Public Const COST_CATEGORY As String =
                            "SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Inventry Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE CostCategoryId = @Id " &
                            "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE CostCategoryId = @Id "
                    ''' <summary>
                    ''' Only receipt lines refer to a pay-and-process default account.
                    ''' </summary>
                    Public Const PAY_PROCESS_ACCOUNT As String =
                            "SELECT TOP 1 'Pay & Process Account' AS ReferenceType, NULL AS Reference FROM [DR].[ReceiptLine] WHERE PayProcessDefaultId = @Id"
                    ''' <summary>
                    ''' Case files, activities, service requests and jobs each carry a status. The
                    ''' four labels are distinct, so up to four rows can come back.
                    ''' </summary>
                    Public Const STATUS As String =
                            "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE StatusId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[Activity] WHERE StatusId = @Id " &
                            "UNION SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceRequest] WHERE StatusId = @Id " &
                            "UNION SELECT TOP 1 'Job' AS ReferenceType, NULL AS Reference FROM [jc].[Job] WHERE StatusId = @Id "
                    ''' <summary>
                    ''' Same four tables as for statuses, matched on PriorityId, so up to four rows
                    ''' can come back.
                    ''' </summary>
                    Public Const PRIORITY As String =
                            "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE PriorityId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[Activity] WHERE PriorityId = @Id " &
                            "UNION SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceRequest] WHERE PriorityId = @Id " &
                            "UNION SELECT TOP 1 'Job' AS ReferenceType, NULL AS Reference FROM [jc].[Job] WHERE PriorityId = @Id "
                    ''' <summary>
                    ''' A single SELECT with no UNION; any activity in the category makes it in use.
                    ''' </summary>
                    Public Const ACTIVITY_CATEGORY As String =
                            "SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference " &
                            "FROM [crm].[Activity] " &
                            "WHERE ActivityCategoryId = @Id"
                    ''' <summary>
                    ''' A single SELECT with no UNION; any case file in the category makes it in
                    ''' use.
                    ''' </summary>
                    Public Const CASE_FILE_CATEGORY As String =
                            "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference " &
                            "FROM [crm].[CaseFile] " &
                            "WHERE CaseFileCategoryId = @Id"
                    ''' <summary>
                    ''' Besides direct references from service requests, meter lines and quotes,
                    ''' case-file and activity links are matched by the ServiceItem type name plus
                    ''' ParentId.
                    ''' </summary>
                    Public Const SERVICE_ITEM As String =
                            "SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference " &
                            "FROM [sv].[ServiceRequest] " &
                            "WHERE ServiceItemId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL " &
                            "FROM [crm].[CaseFileLink] " &
                            "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceItem' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL " &
                            "FROM [crm].[ActivityLink] " &
                            "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceItem' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Meter Reading' AS ReferenceType, NULL AS Reference " &
                            "FROM [sv].[MeterReadingLine] " &
                            "WHERE ServiceItemId = @Id " &
                            "UNION SELECT TOP 1 'Meter Billing' AS ReferenceType, NULL AS Reference " &
                            "FROM [sv].[MeterBillingLine] " &
                            "WHERE ServiceItemId = @Id " &
                            "UNION SELECT TOP 1 'Meter Servicing' AS ReferenceType, NULL AS Reference " &
                            "FROM [sv].[MeterServicingLine] " &
                            "WHERE ServiceItemId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference " &
                            "FROM [sv].[ServiceQuote] " &
                            "WHERE ServiceItemId = @Id"
                    ''' <summary>
                    ''' A service model counts as used while any service item refers to it.
                    ''' </summary>
                    Public Const SERVICE_MODEL As String =
                            "SELECT TOP 1 'Service Item' AS ReferenceType, NULL FROM [sv].[ServiceItem] WHERE ServiceModelId = @Id"
                    ''' <summary>
                    ''' Covers sales and purchase document lines, service action headers and quotes
                    ''' tied to the request, and case-file and activity links matched by the
                    ''' ServiceRequest type name.
                    ''' </summary>
                    Public Const SERVICE_REQUEST As String =
                            "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceAction] WHERE ServiceRequestId = @Id " &
                            "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceRequest' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceRequest' AND ParentId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL FROM [sv].[ServiceQuote] WHERE ServiceRequestId = @Id"
                    ''' <summary>
                    ''' Labour rates are searched on job cost, job estimate and timesheet lines, and
                    ''' on service action, template and quote lines.
                    ''' </summary>
                    Public Const LABOUR_RATE As String =
                            "SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE LabourRateId = @Id " &
                            "UNION SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE LabourRateId = @Id " &
                            "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE LabourRateId = @Id " &
                            "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE LabourRateId = @Id " &
                            "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE LabourRateId = @Id " &
                            "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE LabourRateId = @ID"
                End Class
            End Class
        End Class

        ''' <summary>
        ''' The CSLA data portal serializes command objects when it runs them in another process, so
        ''' this class carries the Serializable attribute.
        ''' </summary>
        <Serializable()>
        Private Class HasReferencesCommand
            Inherits CommandBase

            ''' <summary>
            ''' The complete SQL text, kept as passed in and sent unchanged as the command text. As
            ''' a field of a Serializable class it travels with the command if the data portal moves
            ''' it to another process.
            ''' </summary>
            Private _query As String
            Private _id As Integer

            ''' <summary>
            ''' The list is created together with the object, so Results is never Nothing and
            ''' HasReferences can be read even when the query returned no rows.
            ''' </summary>
            Private _results As List(Of ReferenceRecord) = New List(Of ReferenceRecord)

            ''' <summary>
            ''' Returns the same list instance that DataPortal_Execute fills, not a copy.
            ''' </summary>
            Public ReadOnly Property Results As List(Of ReferenceRecord)
                Get
                    ' Callers read this after DataPortal.Execute has returned. The private
                    ' CanDeleteRecord passes it straight to FormatErrorMessage, which walks it to
                    ' build the exception text.
                    Return _results
                End Get
            End Property

            ''' <summary>
            ''' TransactionsFound and the private CanDeleteRecord both decide their return value
            ''' from this flag alone. Neither looks at how many rows came back or which labels they
            ''' carry.
            ''' </summary>
            Public ReadOnly Property HasReferences As Boolean
                Get
                    ' Any row from any branch means the record is in use. An empty result, where
                    ' no branch matched, gives False.
                    Return _results.Count >= 1
                End Get
            End Property

            ''' <summary>
            ''' Only stores the query and id. The database is touched only when the data portal
            ''' calls DataPortal_Execute.
            ''' </summary>
            Public Sub New(query As String, id As Integer)
                ' The text is not checked here, so an empty or malformed query only fails when
                ' DataPortal_Execute runs it, and that exception reaches the caller of
                ' DataPortal.Execute.
                _query = query
                ' Kept as an Integer, so AddWithValue in DataPortal_Execute infers an integer SQL
                ' parameter for @Id.
                _id = id
            End Sub

            ''' <summary>
            ''' The CSLA data portal calls this when DataPortal.Execute is given the command. It
            ''' fills Results on the object the portal runs, and DataPortal.Execute then returns
            ''' that object. This is why both callers replace their cmd variable with the return
            ''' value before they read HasReferences or Results.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                ' The nested Using blocks dispose the reader, the command and the manager in
                ' reverse order, even when ExecuteReader or Read throws. Nothing here catches the
                ' exception, so it reaches the caller of DataPortal.Execute. A failed query
                ' therefore never reads as "no references" or "can delete".
                Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    ' The command belongs to the manager's connection and is disposed before the
                    ' manager when the outer Using ends. Every query in this class runs on this
                    ' one Platform connection, so tables in all the schemas the queries name (cr,
                    ' dr, ic, trn, crm, sv, jc, gl, cb, fa) must be reachable from it.
                    Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                        ' The query is plain SQL text, not the name of a stored procedure.
                        cmd.CommandType = CommandType.Text
                        ' The text is used exactly as the caller built it. Each query string in
                        ' this class is a literal or a constant built from literals, and the id
                        ' enters only through the parameter, never by concatenation.
                        cmd.CommandText = _query
                        ' One integer parameter serves every UNION branch, and all branches
                        ' compare their column against the same value. A query that needs a second
                        ' value would need another parameter added here.
                        cmd.Parameters.AddWithValue("@Id", _id)

                        ' Columns are read by name, not by position, which is why every query must
                        ' alias its first branch's columns.
                        Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                            ' Read moves forward one row per call and returns False after the last
                            ' row. An empty result therefore skips the loop and leaves Results
                            ' empty, so HasReferences is False. With TOP 1 in every branch and
                            ' UNION removing duplicates, the loop runs at most once for each
                            ' distinct label in the query.
                            While dr.Read()
                                ' One ReferenceRecord is added per row the query returns, and
                                ' UNION has already removed duplicate labels. No query has an
                                ' ORDER BY, so rows arrive in no fixed order, and the order of
                                ' entries in the error message can vary between runs.
                                Results.Add(New ReferenceRecord(dr.GetString("ReferenceType"), dr.GetString("Reference")))
                            End While
                        End Using
                    End Using
                End Using
            End Sub
        End Class

        ''' <summary>
        ''' An immutable label-and-reference pair, set once in the constructor. ReferenceType holds
        ''' the label chosen in the query; Reference holds the column read alongside it.
        ''' </summary>
        Private Class ReferenceRecord
            ''' <summary>
            ''' The label written in the query's SELECT, such as 'Sales Order' or 'Transaction'.
            ''' FormatErrorMessage compares it with 'Transaction' and prints it, so its exact text
            ''' matters.
            ''' </summary>
            Public ReadOnly Property ReferenceType As String
                Get
                    ' Returns the value stored by the constructor. The property has no setter, so
                    ' the value cannot change after construction.
                    Return _referenceType
                End Get
            End Property
            ''' <summary>
            ''' Backing field for ReferenceType, written only in the constructor.
            ''' </summary>
            Private _referenceType As String

            ''' <summary>
            ''' The second column of each row. Every query in this class selects NULL for it, so its
            ''' content depends on what the reader's GetString hands back for a NULL column.
            ''' </summary>
            Public ReadOnly Property Reference As String
                Get
                    ' Returned unchanged. FormatErrorMessage reads its Length to choose between
                    ' printing the label alone and printing the label with this text in
                    ' parentheses.
                    Return _reference
                End Get
            End Property
            ''' <summary>
            ''' Backing field for Reference, written only in the constructor.
            ''' </summary>
            Private _reference As String

            ''' <summary>
            ''' Called once per row from DataPortal_Execute, with the two values read by column
            ''' name.
            ''' </summary>
            Sub New(referenceType As String, reference As String)
                ' Stored as given, with no trimming or null check, so the label prints in the
                ' message exactly as the query wrote it.
                _referenceType = referenceType
                ' Stored as given, even if the reader returned Nothing. The Length check in
                ' FormatErrorMessage is the only place this value is dereferenced.
                _reference = reference
            End Sub
        End Class

        ''' <summary>
        ''' The constructor is private because the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
            ' stop instantiation
        End Sub

        ''' <summary>
        ''' Checks if there are outstanding transactions relating to the provided type
        ''' </summary>
        ''' <param name="recordType">Type of the record to check for</param>
        ''' <param name="id">Identifier of the object</param>
        ''' <returns>True if transactions are present that have an outstanding balance</returns>
        Public Shared Function OutstandingTransactionsExist(recordType As Type, id As Integer) As Boolean
            ' An id of zero or below skips the query and reports no outstanding transactions.
            If id <= 0 Then Return False

            ' Each Case below either assigns this or returns, so it is always set when the final
            ' call to TransactionsFound runs.
            Dim SQLStatement As String
            ' The type is matched by its FullName string, so a subclass or any type with a
            ' different full name falls through to Case Else. Only the first matching Case runs.
            Select Case recordType.FullName
                ' Cases are tried from top to bottom, and GetType(...).FullName is evaluated each
                ' time one is tested. The first Case whose string equals recordType.FullName wins.
                ' Example: GetType(Debtors.Customer) fails this Case and matches the next one.
                Case GetType(Creditors.Supplier).FullName
                    ' Supplier balances are read from [trn].[PostCR]. Any posting with a non-zero
                    ' Outstanding amount counts, whether that amount is positive or negative.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostCR] WHERE SupplierId = @Id AND Outstanding <> 0"
                ' Customers: the query is a single SELECT TOP 1 with no UNION, so it returns at
                ' most one row, labelled 'Outstanding Transactions'.
                Case GetType(Debtors.Customer).FullName
                    ' Same test as for suppliers, against customer postings in [trn].[PostDR].
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostDR] WHERE CustomerId = @Id AND Outstanding <> 0"
                ' Fixed assets: TransactionsExist also counts fixed-asset journal, depreciation
                ' run, purchase and service item rows. An asset with only a journal line therefore
                ' gives False here and True there. Any [trn].[PostFA] row gives True in both.
                Case GetType(FixedAssets.FixedAsset).FullName
                    ' For fixed assets there is no Outstanding filter, so any posting row in
                    ' [trn].[PostFA] counts, whatever its amounts. A fully settled asset with
                    ' postings still reports True.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostFA] WHERE FixedAssetId = @Id"
                ' Jobs: TransactionsExist runs this exact query text, so for a job the two public
                ' checks always return the same answer.
                Case GetType(JobCosting.Job).FullName
                    ' Job postings count only while their Outstanding amount is non-zero.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostJC] WHERE JobId = @Id AND Outstanding <> 0"
                ' Service items: TransactionsExist also runs this identical query, so the two
                ' checks agree for service items as well.
                Case GetType(Service.ServiceItem).FullName
                    ' Service item postings count only while their Outstanding amount is non-zero.
                    ' The table alias SC plays no part in the filter.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostSC] SC WHERE ServiceItemId = @Id AND Outstanding <> 0"
                ' Products: TransactionsExist counts any [trn].[PostIC] row instead. A product
                ' with postings whose balance rows all hold zero value gives True there and False
                ' here.
                Case GetType(Product).FullName
                    ' For products the test uses [ic].[ProductBalance] rather than a posting
                    ' table: the product counts only if a balance row has a non-zero Value. A
                    ' product whose balance rows all hold zero value reports False, even if it has
                    ' stock postings.
                    SQLStatement = "SELECT TOP 1 'Transactions' AS ReferenceType, NULL AS Reference FROM [ic].[ProductBalance] WHERE ProductId = @Id and Value <> 0"
                ' Other types end here without a query, including StructuredProduct, UnitOfMeasure
                ' and PayProcessDefaultAccount, which TransactionsExist does check. Example:
                ' OutstandingTransactionsExist(GetType(StructuredProduct), 7) returns False at
                ' once, while TransactionsExist for the same id may return True.
                Case Else
                    ' Types without a Case report no outstanding transactions rather than raising
                    ' an error.
                    Return False
            End Select
            ' The labels in these queries never reach a message. TransactionsFound only checks
            ' whether any row came back.
            Return TransactionsFound(recordType.Name.ToFriendlyName, id, SQLStatement)
        End Function

        ''' <summary>
        ''' Runs the query through the data portal and reports whether it returned at least one row.
        ''' Database errors are not caught and reach the caller.
        ''' </summary>
        Private Shared Function TransactionsFound(recordtype As String, id As Integer, query As String) As Boolean
            ' A new command is built on every call and nothing is cached, so two calls with the
            ' same arguments each run the query against the database.
            Dim cmd As HasReferencesCommand = New HasReferencesCommand(query, id)
            ' DataPortal.Execute runs DataPortal_Execute and returns the executed command. The
            ' returned object is the one whose Results were filled, so the variable is replaced
            ' before HasReferences is read. A database error propagates out of this line and no
            ' Boolean is returned.
            cmd = DataPortal.Execute(cmd)
            ' A single row from any branch is enough for True; the label does not matter.
            If cmd.HasReferences Then
                ' Reached when at least one row came back.
                Return True
            End If

            ' Reached only when the query returned no rows at all.
            Return False
        End Function

        ''' <summary>
        ''' Reports whether the record has transactions, but what counts depends on the type. For
        ''' suppliers, customers, units of measure, pay-and-process accounts and fixed assets this
        ''' runs the full reference query, so documents, case files and activities count as well.
        ''' For jobs and service items only postings with a non-zero Outstanding amount count. For
        ''' products only [trn].[PostIC] postings count. For structured products only postings on
        ''' generated products with SettingsManagedByProduct = 0 count. Any other type reports
        ''' False.
        ''' </summary>
        Public Shared Function TransactionsExist(recordType As Type, id As Integer) As Boolean
            ' An id of zero or below skips the query and reports no transactions.
            If id <= 0 Then Return False

            ' Assigned in every Case except Case Else, which returns before this would be read.
            Dim SQLStatement As String
            ' Types are matched by FullName string, as in OutstandingTransactionsExist, but the
            ' set of types differs. TaxCode, Location, GeneralLedger.Account and most lookup types
            ' have no Case here, so they report False.
            Select Case recordType.FullName
                ' Suppliers: this query has the same 17 branches as the supplier query in
                ' CanDeleteRecord, so for a supplier this method returns the opposite of
                ' CanDeleteRecord. Example: a supplier whose only reference is an
                ' [crm].[ActivityContact] row gives True here, although it has no posting at all.
                Case GetType(Creditors.Supplier).FullName
                    ' Each fragment ends in a space so that adjacent pieces stay separate once
                    ' concatenated. Losing a trailing space would join '@Id' to the following
                    ' 'UNION' and break the SQL. The whole expression is built from literals, so
                    ' it is folded into one string at compile time.
                    SQLStatement = "SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseOrder] " & "WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseDelivery] " & "WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseInvoice] " & "WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseReturn] " & "WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseCredit] " & "WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseOrder] " & "WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseDelivery] " & "WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseInvoice] " & "WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseReturn] " & "WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseCredit] " & "WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference " & "FROM [cb].[CashbookLine] " & "WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference " & "FROM [cr].[SupplierJournalLine] " & "WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference " & "FROM [trn].[PostCR] " & "WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference " & "FROM [crm].[CaseFile] " & "WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference " & "FROM [crm].[CaseFileLink] " & "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference " & "FROM [crm].[ActivityContact] " & "WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference " & "FROM [crm].[ActivityLink] " & "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id "
                ' Customers: 15 branches with 12 distinct labels, the same tables as the customer
                ' query in CanDeleteRecord, so here too the answer is the opposite of the delete
                ' check. Service items and service quotes for the customer count as transactions.
                Case GetType(Debtors.Customer).FullName
                    ' Service items match on either CustomerId or InvoiceCustomerId, and both
                    ' branches are labelled 'Service Item'. A customer that is only the invoice
                    ' customer of one service item still makes this return True.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesOrder] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesDelivery] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesInvoice] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesCredit] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesReturn] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference " & "FROM [cb].[CashbookLine] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference " & "FROM [dr].[CustomerJournalLine] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference " & "FROM [trn].[PostDR] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference " & "FROM [crm].[Casefile] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference " & "FROM [crm].[CasefileLink] " & "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference " & "FROM [crm].[ActivityContact] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference " & "FROM [crm].[ActivityLink] " & "WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " & "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceItem] " & "WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceItem] " & "WHERE InvoiceCustomerId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceQuote] " & "WHERE CustomerId = @Id "
                ' Units of measure: any sales, purchase, transfer, job cost or service line that
                ' uses the unit counts, although none of these is a posting table. The query text
                ' equals the one CanDeleteRecord uses for units of measure.
                Case GetType(Inventory.UnitOfMeasure).FullName
                    ' 15 branches, each with its own label, so up to 15 rows can come back. Only
                    ' the presence of a row is tested here.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesOrderLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesDeliveryLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesInvoiceLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesReturnLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference " & "FROM [dr].[SalesCreditLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseOrderLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseCreditLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseDeliveryLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseInvoiceLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference " & "FROM [cr].[PurchaseReturnLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference " & "FROM [ic].[TransferLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference " & "FROM [jc].[JobCostLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceActionLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceActionTemplateLine] " & "WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference " & "FROM [sv].[ServiceQuoteLine] " & "WHERE UnitOfMeasureId = @Id"
                ' Pay-and-process default accounts: one table and one branch, so a single receipt
                ' line naming the account makes this return True.
                Case GetType(Debtors.PayProcessDefaultAccount).FullName
                    ' Same single-branch query as the PAY_PROCESS_ACCOUNT constant.
                    ' CanDeleteRecord has no Case for this type and reports such an account as
                    ' deletable even when this method returns True.
                    SQLStatement = "SELECT TOP 1 'Pay & Process Account' AS ReferenceType, NULL AS Reference FROM [DR].[ReceiptLine] WHERE PayProcessDefaultId = @Id"
                ' Fixed assets: ten branches covering postings, fixed-asset journals, depreciation
                ' runs, purchase lines and service items. The text equals CanDeleteRecord's
                ' fixed-asset query, so the two answers are opposite.
                Case GetType(FixedAssets.FixedAsset).FullName
                    ' Ten distinct labels, so at most ten rows. The "UNiON" spelling before the
                    ' last branch is read as UNION.
                    SQLStatement = "SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostFA] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Journal Line' AS ReferenceType, NULL AS Reference FROM [fa].[FixedAssetJournalLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Depreciation Run Line' AS ReferenceType, NULL AS Reference FROM [fa].[DepreciationRunLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE FixedAssetId = @Id " & "UNiON SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE FixedAssetId = @Id "
                ' Jobs: unlike the broad reference queries above, only outstanding postings count.
                ' CanDeleteRecord searches ten document, posting and link tables for a job, so a
                ' job can report no transactions here and still be refused for deletion.
                Case GetType(JobCosting.Job).FullName
                    ' This is the same query as OutstandingTransactionsExist uses for jobs. A job
                    ' whose postings all have Outstanding = 0 reports False here, even though
                    ' postings exist.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostJC] WHERE JobId = @Id AND Outstanding <> 0"
                ' Service items: only [trn].[PostSC] rows with a non-zero Outstanding count.
                ' Requests, meter lines, quotes and links, which CanDeleteRecord checks, play no
                ' part. Example: a service item with one meter reading line and no postings gives
                ' False here, while CanDeleteRecord returns False for it.
                Case GetType(Service.ServiceItem).FullName
                    ' Same text as the service-item query in OutstandingTransactionsExist.
                    SQLStatement = "SELECT TOP 1 'Outstanding Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostSC] SC WHERE ServiceItemId = @Id AND Outstanding <> 0"
                ' Products: a single branch against [trn].[PostIC], counted whatever the posting
                ' amounts.
                Case GetType(Product).FullName
                    ' Only stock postings count here. A product that appears on orders, quotes or
                    ' job lines but has never been posted reports False, while CanDeleteRecord
                    ' would still refuse to delete it.
                    SQLStatement = "SELECT TOP 1 'Transactions' AS ReferenceType, NULL AS Reference FROM [trn].[PostIC] WHERE ProductId = @Id"
                ' Structured products have no posting table of their own, so the query reaches
                ' postings through the products generated from them.
                Case GetType(StructuredProduct).FullName
                    ' This joins the structured product to the products generated from it, and
                    ' those products to their stock postings. Only products with
                    ' SettingsManagedByProduct = 0 take part, so postings on a product that
                    ' manages its own settings are not counted here. Example: structured product 7
                    ' has product 101 with the flag at 0 and product 102 with the flag at 1. A
                    ' [trn].[POSTIC] row for 102 alone gives False; a row for 101 gives True. The
                    ' literal spans several source lines, and the embedded line breaks act as
                    ' ordinary whitespace in the SQL.
                    SQLStatement = "SELECT TOP 1 'Transactions' AS ReferenceType, NULL AS Reference 
                      FROM IC.StructuredProduct SP
                     INNER JOIN IC.Product P ON SP.StructuredProductId = P.StructuredProductId
                     INNER JOIN TRN.POSTIC PIC ON PIC.ProductId = P.ProductId
                     WHERE SP.StructuredProductId = @Id And P.SettingsManagedByProduct = 0 "
                ' TaxCode, Location, GeneralLedger.Account and Currency are among the types that
                ' land here, although CanDeleteRecord has a query for each of them.
                Case Else
                    ' Types without a Case report no transactions, and no query is run.
                    Return False
            End Select
            ' The result is whether at least one row came back. The labels and the friendly name
            ' do not change it, and a database error is not caught.
            Return TransactionsFound(recordType.Name.ToFriendlyName, id, SQLStatement)
        End Function

        ''' <summary>
        ''' Returns True when nothing refers to the record and False when something does. With
        ''' throwError set, a referenced record raises HasReferencesException with a message listing
        ''' the referring document types, instead of returning False.
        ''' </summary>
        Public Shared Function CanDeleteRecord(recordType As Type, id As Integer, Optional throwError As Boolean = False) As Boolean
            ' An id of zero or below is treated as deletable, and no query is run.
            If id <= 0 Then Return True

            ' Assigned in every Case. Case Else returns True instead of reading it.
            Dim SQLStatement As String
            ' 26 types have a Case here, each building the broad reference query for that type. A
            ' type must match by FullName exactly, so a derived type falls to Case Else and is
            ' reported deletable.
            Select Case recordType.FullName
                ' Suppliers: 17 branches with 10 distinct labels. 'Transaction' is one of them, so
                ' any [trn].[PostCR] row shortens the error message to the single "has a
                ' transaction" sentence.
                Case GetType(Creditors.Supplier).FullName
                    ' Purchase headers are searched twice, once by OrderSupplierId and once by
                    ' InvoiceSupplierId, and both branches for a document type carry the same
                    ' label. A supplier on either side, or both, adds one row. Example: a supplier
                    ' that is the invoice supplier on one order and has one cashbook line returns
                    ' 'Purchase Order' and 'Cashbook', and the message lists those two.
                    SQLStatement = "SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE OrderSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE InvoiceSupplierId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostCR] WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityContact] WHERE SupplierId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Creditors.Supplier' AND ParentId = @Id "
                ' Customers: 15 branches with 12 distinct labels, including 'Transaction' from
                ' [trn].[PostDR].
                Case GetType(Debtors.Customer).FullName
                    ' Sales documents are matched on their header tables, where CustomerId is
                    ' held. Example: a customer with one invoice and one service item they own
                    ' returns 'Sales Invoice' and 'Service Item', and the message lists those two
                    ' entries.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostDR] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[Casefile] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CasefileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityContact] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Debtors.Customer' AND ParentId = @Id " & "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE CustomerId = @Id " & "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE InvoiceCustomerId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuote] WHERE CustomerId = @Id "
                ' Products: 25 branches, each with a distinct label, so up to 25 rows. A stock
                ' posting adds 'Transaction', which replaces the whole list in the message with
                ' the short form. Manufacture issue and return lines are matched by AssemblyId.
                Case GetType(Product).FullName
                    ' Same tables as the PRODUCT constant, written inline; keep the two in step.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Stocktake' AS ReferenceType, NULL AS Reference FROM [ic].[StocktakeLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostIC] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuoteLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Manufacture Issue Line' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureIssueLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Manufacture Return Line' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureReturnLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Job Cost Line' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Job Estimate Line' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Inventory.Product' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Inventory.Product' AND ParentId = @Id " & "UNION SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE ProductId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE ProductId = @Id"
                ' Tax codes: 13 branches with distinct labels, one of them 'Transaction' from
                ' [trn].[PostTX]. Example: a tax code on one purchase invoice line and in one
                ' PostTX row returns 'Purchase Invoice' and 'Transaction', and the message says
                ' only that it has a transaction.
                Case GetType(Common.TaxCode).FullName
                    ' Same tables as the TAX_CODE constant, written inline.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostTX] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE TaxCodeId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE TaxCodeId = @Id"
                ' General ledger accounts: 21 branches but 20 distinct labels. 'Transaction' comes
                ' from [trn].[PostGL], so any ledger posting on the account gives the short
                ' message.
                Case GetType(GeneralLedger.Account).FullName
                    ' Same tables as the GL_ACCOUNT constant; the cashbook header and cashbook
                    ' line branches merge into one 'Cashbook' row.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[Cashbook] WHERE BankAccountId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [gl].[JournalLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Standing Journal' AS ReferenceType, NULL AS Reference FROM [gl].[StandingJournalLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostGL] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE AccountId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE AccountId = @Id"
                ' Projects: 19 branches, each labelled differently, with 'Transaction' from
                ' [trn].[PostGL]. A case file is found directly by its ProjectId, not through the
                ' link tables.
                Case GetType(GeneralLedger.Project).FullName
                    ' Example: a project on one cashbook line and one ledger posting returns
                    ' 'Cashbook' and 'Transaction'. The message then gives only the transaction
                    ' sentence, and the cashbook reference is not shown.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Journal' AS ReferenceType, NULL AS Reference FROM [gl].[JournalLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostGL] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFile] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE ProjectId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE ProjectId = @Id"
                ' Analysis codes: 15 branches with distinct labels and no 'Transaction' label, so
                ' a refused deletion always lists the referring types.
                Case GetType(Common.AnalysisCode).FullName
                    ' Example: an analysis code on one periodic bill line and one standing journal
                    ' line gives the opening sentence ending "as it is assigned to the
                    ' following:", then 'Periodic Bill' and 'Standing Journal' on separate lines,
                    ' in whatever order the rows arrive.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Standing Journal' AS ReferenceType, NULL AS Reference FROM [gl].[StandingJournalLine] WHERE AnalysisCodeId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE AnalysisCodeId = @Id  "
                ' Delivery methods: six header branches, three on the sales side and three on the
                ' purchase side, each with a distinct label.
                Case GetType(Common.DeliveryMethod).FullName
                    ' With no 'Transaction' label, any hit gives the listed form of the message,
                    ' with at most six entries.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE DeliveryMethodId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE DeliveryMethodId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE DeliveryMethodId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE DeliveryMethodId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE DeliveryMethodId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE DeliveryMethodId = @Id "
                ' Sales representatives: seven branches, all on sales-side tables, each with a
                ' distinct label.
                Case GetType(Debtors.SalesRepresentative).FullName
                    ' Example: a representative on one sales order line and two customer journal
                    ' lines returns 'Sales Order' and 'Customer Journal'. TOP 1 keeps the journal
                    ' branch to a single row.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Periodic Bill' AS ReferenceType, NULL AS Reference FROM [dr].[PeriodicBillLine] WHERE SalesRepresentativeId = @Id " & "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE SalesRepresentativeId = @Id"
                ' Locations: 29 branches but 19 distinct labels, because header and line branches
                ' for the same document type share a label. 'Transaction' from [trn].[PostIC]
                ' means any stock posting at the location gives the short message.
                Case GetType(Inventory.Location).FullName
                    ' Same tables as the LOCATION constant, covering both headers and lines.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Stocktake' AS ReferenceType, NULL AS Reference FROM [ic].[StocktakeLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE FromLocation = @Id OR ToLocation = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostIC] WHERE LocationId = @Id " & "UNION  SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuote] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisition] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE LocationId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE LocationId = @Id"
                ' Assemblies: nine branches on AssemblyId, each with a distinct label, and no
                ' 'Transaction' label.
                Case GetType(Inventory.Assembly).FullName
                    ' The manufacture labels here are 'Manufacture Issue' and 'Manufacture
                    ' Return', while the product query uses 'Manufacture Issue Line' and
                    ' 'Manufacture Return Line'. The message shows whichever label the query that
                    ' ran uses.
                    SQLStatement = "SELECT TOP 1 'Sales Quote' AS ReferenceType, NULL AS Reference FROM [dr].[SalesQuoteLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE AssemblyId = @Id  " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Manufacture Order' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureOrderLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Manufacture Issue' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureIssueLine] WHERE AssemblyId = @Id " & "UNION SELECT TOP 1 'Manufacture Return' AS ReferenceType, NULL AS Reference FROM [ic].[ManufactureReturnLine] WHERE AssemblyId = @Id"
                ' Currencies: 12 branches on CurrencyId over sales and purchase headers and
                ' supplier and customer journal lines, each with a distinct label.
                Case GetType(Currency).FullName
                    ' Example: a currency used only on one purchase return header gives the single
                    ' row 'Purchase Return', and the message lists that one entry.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrder] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDelivery] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoice] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturn] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCredit] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrder] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCredit] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDelivery] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoice] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturn] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Supplier Journal' AS ReferenceType, NULL AS Reference FROM [cr].[SupplierJournalLine] WHERE CurrencyId = @Id " & "UNION SELECT TOP 1 'Customer Journal' AS ReferenceType, NULL AS Reference FROM [dr].[CustomerJournalLine] WHERE CurrencyId = @Id"
                ' Jobs: ten branches, the last two reached through the link tables by the literal
                ' job type name. 'Transaction' comes from [trn].[PostJC] and counts whatever its
                ' Outstanding amount, unlike the job check in TransactionsExist.
                Case GetType(JobCosting.Job).FullName
                    ' Example: a job on one sales invoice line and one [crm].[ActivityLink] row
                    ' whose ParentTypeFullName equals the job type literal returns 'Sales Invoice'
                    ' and 'Activity'. A link row that stores any other type name is not matched.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Cashbook' AS ReferenceType, NULL AS Reference FROM [cb].[CashbookLine] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostJC] WHERE JobId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.JobCosting.Job' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.JobCosting.Job' AND ParentId = @Id"
                ' Cost categories: ten branches with distinct labels, none of them 'Transaction'.
                Case GetType(JobCosting.CostCategory).FullName
                    ' Example: a category on one timesheet line and one job estimate line returns
                    ' 'Timesheet' and 'Job Estimate', and the message lists them one per line.
                    SQLStatement = "SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Inventry Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE CostCategoryId = @Id " & "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE CostCategoryId = @Id "
                ' Staff: six branches on StaffId over job and service lines, each with a distinct
                ' label.
                Case GetType(JobCosting.Staff).FullName
                    ' When no row comes back, the Type-based CanDeleteRecord returns True, and
                    ' nothing is thrown even with throwError set.
                    SQLStatement = "SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE StaffId = @Id " & "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE StaffId = @Id " & "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE StaffId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE StaffId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE StaffId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE StaffId = @Id"
                ' Structured products: at most 19 rows, because the 12 branches of the second half
                ' repeat labels already used in the first half.
                Case GetType(StructuredProduct).FullName
                    ' Structured products use the shared constant, which searches in two halves.
                    ' The first half finds lines for any product generated from the structured
                    ' product. It matches ProductId, or AssemblyId on manufacture lines, IN a
                    ' subquery over [ic].[Product] WHERE StructuredProductId = @Id. The second
                    ' half finds lines that store the structured product id directly in a
                    ' StructuredProductId column. Example: id 7 has generated products 101 and
                    ' 102. A sales order line for 102 and a purchase order line with
                    ' StructuredProductId 7 both hit, giving the rows 'Sales Order' and 'Purchase
                    ' Order'. Labels repeated across the two halves merge into one row. Unlike
                    ' TransactionsExist, every generated product counts here, whatever its
                    ' SettingsManagedByProduct flag.
                    SQLStatement = CONSTANTS.QUERY.DELETE.STRUCTURED_PRODUCT
                ' Statuses: four branches with four distinct labels.
                Case GetType(Common.Status).FullName
                    ' Example: a status used by two jobs and one case file returns 'Case File' and
                    ' 'Job'. TOP 1 keeps the two jobs to a single row.
                    SQLStatement = "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE StatusId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[Activity] WHERE StatusId = @Id " & "UNION SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceRequest] WHERE StatusId = @Id " & "UNION SELECT TOP 1 'Job' AS ReferenceType, NULL AS Reference FROM [jc].[Job] WHERE StatusId = @Id "
                ' Priorities: the same four tables as statuses, matched on PriorityId.
                Case GetType(Common.Priority).FullName
                    ' No 'Transaction' label here, so any hit gives the listed form of the
                    ' message.
                    SQLStatement = "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE PriorityId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[Activity] WHERE PriorityId = @Id " & "UNION SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceRequest] WHERE PriorityId = @Id " & "UNION SELECT TOP 1 'Job' AS ReferenceType, NULL AS Reference FROM [jc].[Job] WHERE PriorityId = @Id "
                ' Case-file categories: one SELECT with no UNION, so at most one row, labelled
                ' 'Case File'.
                Case GetType(ContactManagement.CaseFileCategory).FullName
                    ' Any case file whose CaseFileCategoryId equals the id makes the category
                    ' undeletable, whatever its other columns hold. The query has no further
                    ' filter.
                    SQLStatement = "SELECT TOP 1 'Case File' AS ReferenceType, NULL AS Reference FROM [crm].[CaseFile] WHERE CaseFileCategoryId = @Id"
                ' Activity categories: one SELECT with no UNION, so at most one row, labelled
                ' 'Activity'.
                Case GetType(ContactManagement.ActivityCategory).FullName
                    ' Any activity whose ActivityCategoryId equals the id blocks deletion,
                    ' whatever its other columns hold.
                    SQLStatement = "SELECT TOP 1 'Activity' AS ReferenceType, NULL AS Reference FROM [crm].[Activity] WHERE ActivityCategoryId = @Id"
                ' Fixed assets: the same ten branches as in TransactionsExist, so for a fixed
                ' asset CanDeleteRecord returns the opposite of TransactionsExist.
                Case GetType(FixedAssets.FixedAsset).FullName
                    ' 'Transaction' from [trn].[PostFA] is one of the labels, so any posting on
                    ' the asset gives the short message even when purchase lines also refer to it.
                    SQLStatement = "SELECT TOP 1 'Transaction' AS ReferenceType, NULL AS Reference FROM [trn].[PostFA] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Journal Line' AS ReferenceType, NULL AS Reference FROM [fa].[FixedAssetJournalLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Depreciation Run Line' AS ReferenceType, NULL AS Reference FROM [fa].[DepreciationRunLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Requisition' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseRequisitionLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE FixedAssetId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE FixedAssetId = @Id " & "UNiON SELECT TOP 1 'Service Item' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceItem] WHERE FixedAssetId = @Id "
                ' Service items: seven branches with distinct labels and no 'Transaction'.
                ' Example: a service item with one meter billing line returns the single row
                ' 'Meter Billing'.
                Case GetType(Service.ServiceItem).FullName
                    ' Same tables as the SERVICE_ITEM constant, including the link tables matched
                    ' by type name.
                    SQLStatement = "SELECT TOP 1 'Service Request' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceRequest] WHERE ServiceItemId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceItem' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceItem' AND ParentId = @Id " & "UNION SELECT TOP 1 'Meter Reading' AS ReferenceType, NULL AS Reference FROM [sv].[MeterReadingLine] WHERE ServiceItemId = @Id " & "UNION SELECT TOP 1 'Meter Billing' AS ReferenceType, NULL AS Reference FROM [sv].[MeterBillingLine] WHERE ServiceItemId = @Id " & "UNION SELECT TOP 1 'Meter Servicing' AS ReferenceType, NULL AS Reference FROM [sv].[MeterServicingLine] WHERE ServiceItemId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuote] WHERE ServiceItemId = @Id"
                ' Service requests: 14 branches with distinct labels over document lines, service
                ' actions, quotes and the link tables.
                Case GetType(Service.ServiceRequest).FullName
                    ' Service actions are matched on the header table [sv].[ServiceAction], not on
                    ' its lines. Example: a request with one purchase order line and one service
                    ' quote returns 'Purchase Order' and 'Service Quote'.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceAction] WHERE ServiceRequestId = @Id " & "UNION SELECT TOP 1 'Case File' AS ReferenceType, NULL FROM [crm].[CaseFileLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceRequest' AND ParentId = @Id " & "UNION SELECT TOP 1 'Activity' AS ReferenceType, NULL FROM [crm].[ActivityLink] WHERE ParentTypeFullName ='Calvefen.Vision.Platform.Service.ServiceRequest' AND ParentId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL FROM [sv].[ServiceQuote] WHERE ServiceRequestId = @Id"
                ' Service models: one branch, so any service item built on the model blocks
                ' deletion.
                Case GetType(Service.ServiceModel).FullName
                    SQLStatement = "SELECT TOP 1 'Service Item' AS ReferenceType, NULL FROM [sv].[ServiceItem] WHERE ServiceModelId = @Id"
                ' Labour rates: six branches on LabourRateId over job and service lines, each with
                ' a distinct label.
                Case GetType(JobCosting.LabourRate).FullName
                    ' Example: a rate on one timesheet line and one service quote line returns
                    ' 'Timesheet' and 'Service Quote', listed one per line.
                    SQLStatement = "SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE LabourRateId = @Id " & "UNION SELECT TOP 1 'Job Estimate' AS ReferenceType, NULL AS Reference FROM [jc].[JobEstimateLine] WHERE LabourRateId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE LabourRateId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE LabourRateId = @Id " & "UNION SELECT TOP 1 'Timesheet' AS ReferenceType, NULL AS Reference FROM [jc].[TimeSheetLine] WHERE LabourRateId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE LabourRateId = @ID"
                ' Units of measure: the same query text as in TransactionsExist, so for a unit of
                ' measure the two methods give opposite answers.
                Case GetType(Inventory.UnitOfMeasure).FullName
                    ' 15 branches with distinct labels and no 'Transaction', so for this type the
                    ' message always takes the listed form.
                    SQLStatement = "SELECT TOP 1 'Sales Order' AS ReferenceType, NULL AS Reference FROM [dr].[SalesOrderLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Delivery' AS ReferenceType, NULL AS Reference FROM [dr].[SalesDeliveryLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Invoice' AS ReferenceType, NULL AS Reference FROM [dr].[SalesInvoiceLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Return' AS ReferenceType, NULL AS Reference FROM [dr].[SalesReturnLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Sales Credit' AS ReferenceType, NULL AS Reference FROM [dr].[SalesCreditLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Order' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseOrderLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Credit' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseCreditLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Delivery' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseDeliveryLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Invoice' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseInvoiceLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Purchase Return' AS ReferenceType, NULL AS Reference FROM [cr].[PurchaseReturnLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Stock Transfer' AS ReferenceType, NULL AS Reference FROM [ic].[TransferLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Job Cost' AS ReferenceType, NULL AS Reference FROM [jc].[JobCostLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Action' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Action Template' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceActionTemplateLine] WHERE UnitOfMeasureId = @Id " & "UNION SELECT TOP 1 'Service Quote' AS ReferenceType, NULL AS Reference FROM [sv].[ServiceQuoteLine] WHERE UnitOfMeasureId = @Id"
                ' PayProcessDefaultAccount, which TransactionsExist does check, is one of the
                ' types that reach this branch.
                Case Else
                    ' Types without a Case are reported as deletable, and no query is run. A new
                    ' record type stays deletable regardless of its references until a Case is
                    ' added here.
                    Return True
            End Select
            ' recordType.Name.ToFriendlyName is a String, so this call binds to the private
            ' overload that takes the friendly name and the query. It does not recurse into this
            ' Type-based overload. If that overload's parameter list changes, this line may start
            ' calling itself.
            Return CanDeleteRecord(recordType.Name.ToFriendlyName, id, SQLStatement, throwError)
        End Function

        ''' <summary>
        ''' Runs the query through the data portal and returns the inverse of HasReferences: True
        ''' only when the query returned no rows.
        ''' </summary>
        Private Shared Function CanDeleteRecord(recordtype As String, id As Integer, query As String, Optional throwError As Boolean = False) As Boolean
            ' A fresh command is built on every call, holding the query chosen by the public
            ' overload.
            Dim cmd As HasReferencesCommand = New HasReferencesCommand(query, id)
            ' The variable is replaced with the object DataPortal.Execute returns, whose Results
            ' hold the rows. A database error propagates from this line, so neither True nor False
            ' is returned.
            cmd = DataPortal.Execute(cmd)
            ' The check runs first, and the exception is raised before any return value is
            ' produced. With throwError False, a referenced record simply returns False and no
            ' message is built.
            If throwError AndAlso cmd.HasReferences Then Throw New HasReferencesException(FormatErrorMessage(recordtype, "deleted", cmd.Results))
            ' Example: rows 'Cashbook' and 'Journal' make HasReferences True, so this returns
            ' False; no rows returns True.
            Return Not cmd.HasReferences
        End Function

        ''' <summary>
        ''' Builds the text carried by HasReferencesException. Example: with recordType "Tax Code",
        ''' activity "deleted" and the rows 'Sales Order' and 'Cashbook', the text is "Cannot mark
        ''' this 'Tax Code' record as deleted as it is assigned to the following:", followed by
        ''' "Sales Order" and "Cashbook", each on its own line. If a 'Transaction' row is also
        ''' present, the whole text is "Cannot mark this 'Tax Code' record as deleted as it has a
        ''' transaction."
        ''' </summary>
        Private Shared Function FormatErrorMessage(recordType As String, activity As String, results As List(Of ReferenceRecord)) As String
            ' The builder collects the opening sentence and then either the short ending or the
            ' list of labels.
            Dim ErrorMsg As StringBuilder = New StringBuilder()

            ' recordType is the friendly type name passed in, and activity is the verb for the
            ' action being refused; CanDeleteRecord passes "deleted".
            ErrorMsg.AppendFormat("Cannot mark this '{0}' record as {1}", recordType, activity)

            ' This is an exact, case-sensitive match on the singular label 'Transaction'. Labels
            ' such as 'Transactions' or 'Outstanding Transactions' do not trigger the short form.
            ' When a 'Transaction' row is present it hides every other row: the text ends with "
            ' as it has a transaction." and lists nothing else.
            If results.Any(Function(r) r.ReferenceType.Equals("Transaction")) Then
                ' The 'Transaction' test runs over the whole list before anything is appended, so
                ' the position of the 'Transaction' row among the results does not matter.
                ErrorMsg.Append(" as it has a transaction.")
            Else
                ' AppendLine puts each part on its own line, so the text ends with a line break
                ' after the last entry. The short form uses Append and has no trailing line break.
                ErrorMsg.AppendLine(" as it is assigned to the following:")
                ' Every row that is not 'Transaction' is listed under its own label.
                For Each r In results.Where(Function(rec) Not (rec.ReferenceType = "Transaction"))
                    ' Reference must not be Nothing here, because reading Length on Nothing throws
                    ' a NullReferenceException. Every query in this class selects NULL for that
                    ' column, so this line relies on the reader giving back a string for it. When
                    ' the string is empty only the label is printed; otherwise the reference text
                    ' follows in parentheses, as in "Sales Order (SO100)".
                    If (r.Reference.Length > 0) Then
                        ' Prints the label, a space and the reference in parentheses. AppendLine
                        ' adds Environment.NewLine after it.
                        ErrorMsg.AppendLine($"{r.ReferenceType} ({r.Reference})")
                    Else
                        ' Prints the label alone, followed by a line break. With N listed rows the
                        ' message has N+1 lines of text, each ending in a line break.
                        ErrorMsg.AppendLine($"{r.ReferenceType}")
                    End If
                Next
            End If

            ' Returns the assembled text. The private CanDeleteRecord passes it to
            ' HasReferencesException as the exception message.
            Return ErrorMsg.ToString()
        End Function
    End Class

End Namespace
