#Region " Imports "

Imports Csla
Imports Calvefen.Vision
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Enquiry
Imports System.Data.SqlClient
Imports System.Text
Imports Calvefen.Vision.Platform.Creditors

#End Region

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Read-only enquiry object fetched through the CSLA data portal. It must stay serializable for
    ''' the portal, together with any lazy-loaded children and the custom view cache it holds.
    ''' </summary>
    <Serializable()>
    Public Class Supplier
        Inherits CalvefenReadOnlyBase(Of Supplier)
        Implements ICustomViewData

#Region " Properties "

        ''' <summary>
        ''' Registered through a lambda, so the property name "Id" is read from the expression. The
        ''' field is written only by DataPortal_Fetch, from the SupplierId column, and every lazy
        ''' getter in this class passes its value on as the lookup key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id, so code working through the base type reads the SupplierId loaded
        ''' from the database.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Until DataPortal_Fetch loads the field, GetProperty returns the Integer default
                ' 0. Any lazy getter read before then would therefore query for supplier 0.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Raw supplier code, loaded unchanged from the Code column. FullName pairs it with Name
        ''' for display.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name comes from the Name column. TradingName is a separate field read from its own
        ''' column, so the two can hold different text.
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' This property is not registered with the field manager. It is rebuilt from Name and Code
        ''' on every read and raises no change notification of its own.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' Display form is name then code in brackets; Name "Acme" and Code "AC01" give
                ' "Acme (AC01)". An empty Code still shows "()".
                Return $"{Name} ({Code})"
            End Get
        End Property

        ''' <summary>
        ''' Raw key of the head office. DataPortal_Fetch treats 0 as no head office when it builds
        ''' the HeadOffice text, so this field is loaded before that text.
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeadOfficeId)
        Public ReadOnly Property HeadOfficeId() As Integer
            Get
                Return GetProperty(_HeadOfficeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Display text from FormatCodeAndDescription of the head office code and name, or
        ''' String.Empty when HeadOfficeId is 0.
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOffice)
        Public ReadOnly Property HeadOffice() As String
            Get
                Return GetProperty(_HeadOfficeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the TradingName column with no formatting applied here.
        ''' </summary>
        Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)
        Public ReadOnly Property TradingName() As String
            Get
                Return GetProperty(_TradingNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Numeric group key, kept beside the formatted Group text so callers that need the key do
        ''' not have to parse a display string.
        ''' </summary>
        Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupId)
        Public ReadOnly Property GroupId() As Integer
            Get
                Return GetProperty(_GroupIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds formatted code-and-description text for the group, not the raw code. Compare
        ''' groups through GroupId instead.
        ''' </summary>
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        Public ReadOnly Property Group() As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        ''' <summary>
        ''' SupplierDetailInfo is fetched on demand by Id. It is not part of the stored procedure
        ''' row that DataPortal_Fetch reads.
        ''' </summary>
        Private Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.SupplierDetails)
        Public ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                ' Each lazy property queries the database on its first read only, then reuses the
                ' stored value for this instance. Nothing refreshes it later; a new Supplier must
                ' be fetched to see changes.
                If Not FieldManager.FieldExists(_SupplierDetailsProperty) Then
                    ' LoadProperty stores the fetched object and marks the field as existing. That
                    ' is what makes the FieldExists check above skip the fetch on later reads.
                    LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(Id))
                End If
                Return GetProperty(_SupplierDetailsProperty)
            End Get
        End Property


        ''' <summary>
        ''' Holds the supplier's document list. Besides the lazy getter, CallbackMethod can also
        ''' write this field with an asynchronously fetched list, replacing whatever was cached.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        Public ReadOnly Property Documents() As DocumentInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    ' The list is keyed by DocumentFolder, not by Id. It relies on DocumentFolder
                    ' having been loaded by DataPortal_Fetch. Changing how the folder is filled
                    ' changes which documents appear.
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(Me.DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the DocumentFolder column during the main fetch. Documents passes it to
        ''' DocumentInfoList.GetList as its key, so it has to be present before Documents is first
        ''' read.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Public ReadOnly Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property


        ''' <summary>
        ''' Free text loaded straight from the Notes column.
        ''' </summary>
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from its own column. Unlike DocumentFolder, nothing in this class uses it as a
        ''' lookup key.
        ''' </summary>
        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Public ReadOnly Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
        End Property

        ''' <summary>
        ''' Mapped from the IsActive column. The property and column names differ, so renaming
        ''' either side means updating the mapping in DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Flag from the BlockInvoicePayments column. This class only exposes it and applies no
        ''' rule of its own.
        ''' </summary>
        Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayments)
        Public ReadOnly Property BlockInvoicePayments() As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Flag from the ReferenceNumberRequired column, exposed read-only with no logic attached
        ''' here.
        ''' </summary>
        Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)
        Public ReadOnly Property ReferenceNumberRequired() As Boolean
            Get
                Return GetProperty(_ReferenceNumberRequiredProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds formatted code-and-description text built from SortCodeCode and
        ''' SortCodeDescription. No raw sort code key is kept on this object.
        ''' </summary>
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Telephone1, Telephone2, Fax and Email are loaded from columns of the same names, without
        ''' formatting in this class.
        ''' </summary>
        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)
        Public ReadOnly Property Telephone1() As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
        End Property

        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)
        Public ReadOnly Property Telephone2() As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
        End Property

        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
        Public ReadOnly Property Fax() As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
        End Property

        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

        ''' <summary>
        ''' Multi-line text produced by FormatAddress from the five Physical columns. Street,
        ''' locality and country are separated by line breaks even when parts are empty.
        ''' </summary>
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddress)
        Public ReadOnly Property PhysicalAddress() As String
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built the same way as PhysicalAddress, from the five Postal columns.
        ''' </summary>
        Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalAddress)
        Public ReadOnly Property PostalAddress() As String
            Get
                Return GetProperty(_PostalAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Remarks and Website are read straight from their columns and exposed unchanged.
        ''' </summary>
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)
        Public ReadOnly Property Website() As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
        End Property

        ''' <summary>
        ''' Typed as String, not a date. It holds the creator's name and the short date together as
        ''' one display value.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Same display form as CreatedOn, built from LastModifiedBy and LastModifiedOn.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the WithholdingMethod column as text. The rate and the two thresholds are
        ''' separate Decimal fields read from the same row.
        ''' </summary>
        Private Shared ReadOnly _WithholdingTaxMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WithholdingTaxMethod)
        Public ReadOnly Property WithholdingTaxMethod() As String
            Get
                Return GetProperty(_WithholdingTaxMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' The rate and both thresholds are read with GetDecimal and exposed unchanged. No
        ''' calculation in this class uses them, and no check relates minimum to maximum.
        ''' </summary>
        Private Shared ReadOnly _WithholdingTaxRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingTaxRate)
        Public ReadOnly Property WithholdingTaxRate() As Decimal
            Get
                Return GetProperty(_WithholdingTaxRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingMinimumThreshold)
        Public ReadOnly Property WithholdingMinimumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingMaximumThreshold)
        Public ReadOnly Property WithholdingMaximumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' VoluntaryUsed, VoluntaryRate and the voluntary thresholds come from the same row as the
        ''' withholding fields. They are also exposed with no checks between them, so a rate can be
        ''' present while VoluntaryUsed is False.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryUsed)
        Public ReadOnly Property VoluntaryUsed() As Boolean
            Get
                Return GetProperty(_VoluntaryUsedProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryRate)
        Public ReadOnly Property VoluntaryRate() As Decimal
            Get
                Return GetProperty(_VoluntaryRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryMinimumThreshold)
        Public ReadOnly Property VoluntaryMinimumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryMaximumThreshold)
        Public ReadOnly Property VoluntaryMaximumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Delivery instructions text, loaded as returned by the procedure.
        ''' </summary>
        Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)
        Public ReadOnly Property DeliveryInstructions() As String
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Contact list for this supplier, fetched by Id on first read and kept for the life of the
        ''' instance.
        ''' </summary>
        Private Shared ReadOnly _ContactsProperty As PropertyInfo(Of ContactInfoList) = RegisterProperty(Of ContactInfoList)(Function(c) c.Contacts)
        Public ReadOnly Property Contacts() As ContactInfoList
            Get
                If Not FieldManager.FieldExists(_ContactsProperty) Then
                    LoadProperty(_ContactsProperty, ContactInfoList.GetList(Id))
                End If
                Return GetProperty(_ContactsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The purchase, transaction, journal and cashbook histories below each own a separate
        ''' field. Reading one history does not load any other.
        ''' </summary>
        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of PurchaseOrderHistory) = RegisterProperty(Of PurchaseOrderHistory)(Function(c) c.OrderHistory)
        Public ReadOnly Property OrderHistory() As PurchaseOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                    ' The history objects use the generic factory on CalvefenGeneralBusinessBase,
                    ' keyed by this supplier's Id. Each one is a separate fetch on first access.
                    LoadProperty(_OrderHistoryProperty, CalvefenGeneralBusinessBase(Of PurchaseOrderHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Delivery history follows the same one-time lazy fetch keyed by Id.
        ''' </summary>
        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of PurchaseDeliveryHistory) = RegisterProperty(Of PurchaseDeliveryHistory)(Function(c) c.DeliveryHistory)
        Public ReadOnly Property DeliveryHistory() As PurchaseDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    LoadProperty(_DeliveryHistoryProperty, CalvefenGeneralBusinessBase(Of PurchaseDeliveryHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Invoice history, loaded once by Id through the generic factory.
        ''' </summary>
        Private Shared ReadOnly _InvoiceHistoryProperty As PropertyInfo(Of PurchaseInvoiceHistory) = RegisterProperty(Of PurchaseInvoiceHistory)(Function(c) c.InvoiceHistory)
        Public ReadOnly Property InvoiceHistory() As PurchaseInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                    LoadProperty(_InvoiceHistoryProperty, CalvefenGeneralBusinessBase(Of PurchaseInvoiceHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_InvoiceHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Requisition history, loaded once by Id through the generic factory.
        ''' </summary>
        Private Shared ReadOnly _RequisitionHistoryProperty As PropertyInfo(Of PurchaseRequisitionHistory) = RegisterProperty(Of PurchaseRequisitionHistory)(Function(c) c.RequisitionHistory)
        Public ReadOnly Property RequisitionHistory() As PurchaseRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                    LoadProperty(_RequisitionHistoryProperty, CalvefenGeneralBusinessBase(Of PurchaseRequisitionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_RequisitionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Transaction history, loaded once by Id through the generic factory.
        ''' </summary>
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
        Public ReadOnly Property TransactionHistory() As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    LoadProperty(_TransactionHistoryProperty, CalvefenGeneralBusinessBase(Of TransactionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of JournalHistory) = RegisterProperty(Of JournalHistory)(Function(c) c.JournalHistory)
        Public ReadOnly Property JournalHistory() As JournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    LoadProperty(_JournalHistoryProperty, CalvefenGeneralBusinessBase(Of JournalHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CashbookHistoryProperty As PropertyInfo(Of CashbookHistory) = RegisterProperty(Of CashbookHistory)(Function(c) c.CashbookHistory)
        Public ReadOnly Property CashbookHistory() As CashbookHistory
            Get
                If Not FieldManager.FieldExists(_CashbookHistoryProperty) Then
                    LoadProperty(_CashbookHistoryProperty, CalvefenGeneralBusinessBase(Of CashbookHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_CashbookHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' FinancialInfo comes from its own GetObject factory rather than the generic one used by
        ''' the histories, but it is keyed by the same Id.
        ''' </summary>
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        Public ReadOnly Property Financial() As FinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Me.Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property


        ''' <summary>
        ''' Special price list for this supplier, fetched by Id on first read.
        ''' </summary>
        Private Shared ReadOnly _PricesProperty As PropertyInfo(Of SpecialPriceInfoList) = RegisterProperty(Of SpecialPriceInfoList)(Function(c) c.Prices)
        Public ReadOnly Property Prices() As SpecialPriceInfoList
            Get
                If Not FieldManager.FieldExists(_PricesProperty) Then
                    LoadProperty(_PricesProperty, SpecialPriceInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_PricesProperty)
            End Get
        End Property

        ''' <summary>
        ''' ChartInfo for this supplier, fetched by Id on first read through its own factory.
        ''' </summary>
        Private Shared ReadOnly _ChartsProperty As PropertyInfo(Of ChartInfo) = RegisterProperty(Of ChartInfo)(Function(c) c.Charts)
        Public ReadOnly Property Charts() As ChartInfo
            Get
                If Not FieldManager.FieldExists(_ChartsProperty) Then
                    LoadProperty(_ChartsProperty, ChartInfo.GetObject(Me.Id))
                End If
                Return GetProperty(_ChartsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Offset uses the generic CalvefenGeneralBusinessBase factory, like the history objects,
        ''' and is cached the same way.
        ''' </summary>
        Private Shared ReadOnly _OffsetProperty As PropertyInfo(Of Offset) = RegisterProperty(Of Offset)(Function(c) c.Offset)
        Public ReadOnly Property Offset() As Offset
            Get
                If Not FieldManager.FieldExists(_OffsetProperty) Then
                    LoadProperty(_OffsetProperty, CalvefenGeneralBusinessBase(Of Offset).GetObject(Me.Id))
                End If
                Return GetProperty(_OffsetProperty)
            End Get
        End Property

        ''' <summary>
        ''' Extended property list keyed only by Id. No type filter is passed, unlike Reminders and
        ''' DocumentStore.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The reminder list type is written through its Common.Enquiry path here and in the
        ''' getter, so both places must change together if it moves.
        ''' </summary>
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of Common.Enquiry.ReminderInfoList) = RegisterProperty(Of Common.Enquiry.ReminderInfoList)(Function(c) c.Reminders)
        Public ReadOnly Property Reminders() As Common.Enquiry.ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' Reminders are filtered to the supplier reminder type. The same Id under
                    ' another ReminderType would belong to a different entity.
                    LoadProperty(_RemindersProperty, Common.Enquiry.ReminderInfoList.GetList(Me.Id, ReminderType.Supplier))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        ''' <summary>
        ''' ClearChangeLogHistory, ChangeLog and ChangeLogHistory all share this one field.
        ''' Whichever is read first loads the list, and the other two reuse it. Change notifications
        ''' for this field carry the name ChangeLogHistory, from the lambda.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        ' changelog history is not used on the inquiry screen so only build the string
        Public ReadOnly Property ClearChangeLogHistory As String
            Get
                ' This getter reads Id, while ChangeLog and ChangeLogHistory read Me.Id. Both
                ' forms give the same value, so any of the three getters can be the one that loads
                ' the shared list.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                ' Returns the ClearChangeLogHistory string of the cached list. The list itself
                ' stays in the field for the other two getters.
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        Public ReadOnly Property ChangeLog As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Me.Id))
                End If
                ' The log text is built in descending order on every read from the cached list.
                ' The list itself is not reloaded.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property

        ''' <summary>
        ''' Returns the shared list object itself rather than text built from it.
        ''' </summary>
        Public ReadOnly Property ChangeLogHistory As ChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property


        ''' <summary>
        ''' Saved transaction history, loaded once by Id through the generic factory.
        ''' </summary>
        Private Shared ReadOnly _SavedTransactionHistoryProperty As PropertyInfo(Of PurchaseSavedTransactionHistory) = RegisterProperty(Of PurchaseSavedTransactionHistory)(Function(c) c.SavedTransactionHistory)
        Public ReadOnly Property SavedTransactionHistory() As PurchaseSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionHistoryProperty) Then
                    LoadProperty(_SavedTransactionHistoryProperty, CalvefenGeneralBusinessBase(Of PurchaseSavedTransactionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_SavedTransactionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Test data history, loaded once by Id through the generic factory.
        ''' </summary>
        Private Shared ReadOnly _TestDataHistoryProperty As PropertyInfo(Of TestDataHistory) = RegisterProperty(Of TestDataHistory)(Function(c) c.TestDataHistory)
        Public ReadOnly Property TestDataHistory() As TestDataHistory
            Get
                If Not FieldManager.FieldExists(_TestDataHistoryProperty) Then
                    LoadProperty(_TestDataHistoryProperty, CalvefenGeneralBusinessBase(Of TestDataHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_TestDataHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' A separate list from Documents. It is looked up by Id and a type rather than by
        ''' DocumentFolder.
        ''' </summary>
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        Public ReadOnly Property DocumentStore() As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Platform.Creditors.Supplier is fully qualified because a bare Supplier here
                    ' resolves to this enquiry class. The document store is keyed by the
                    ' Platform.Creditors.Supplier type, not by this class.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Me.Id, GetType(Platform.Creditors.Supplier)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property


        ''' <summary>
        ''' Formatted code-and-description text from the AnalysisCodeCode and
        ''' AnalysisCodeDescription columns.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Formatted code-and-description text from the PurchaseLocation columns. The column and
        ''' property names differ.
        ''' </summary>
        Private Shared ReadOnly _DefaultPurchaseLocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultPurchaseLocation)
        Public ReadOnly Property DefaultPurchaseLocation() As String
            Get
                Return GetProperty(_DefaultPurchaseLocationProperty)
            End Get
        End Property

        ''' <summary>
        ''' ActivityHistory and CaseFileHistory follow the same generic-factory lazy pattern as the
        ''' purchase histories.
        ''' </summary>
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
        Public ReadOnly Property ActivityHistory As ActivityHistory
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    LoadProperty(_ActivityHistoryProperty, CalvefenGeneralBusinessBase(Of ActivityHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
        Public ReadOnly Property CaseFileHistory As CaseFileHistory
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, CalvefenGeneralBusinessBase(Of CaseFileHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered like the lazy fields, but DataPortal_Fetch is the only place that writes it.
        ''' </summary>
        Private Shared ReadOnly _SupplierBranchesProperty As PropertyInfo(Of SupplierBranchInfoList) = RegisterProperty(Of SupplierBranchInfoList)(Function(c) c.SupplierBranches)
        Public ReadOnly Property SupplierBranches As SupplierBranchInfoList
            Get
                ' There is no lazy load here. The branch list is filled eagerly at the end of
                ' DataPortal_Fetch, so reading this never queries the database.
                Return GetProperty(_SupplierBranchesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Delivery methods for this supplier, fetched by Id on first read.
        ''' </summary>
        Private Shared ReadOnly _DeliveryMethodsProperty As PropertyInfo(Of DeliveryMethodInfoList) = RegisterProperty(Of DeliveryMethodInfoList)(Function(c) c.DeliveryMethods)
        Public ReadOnly Property DeliveryMethods As DeliveryMethodInfoList
            Get
                If Not FieldManager.FieldExists(_DeliveryMethodsProperty) Then
                    LoadProperty(_DeliveryMethodsProperty, DeliveryMethodInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_DeliveryMethodsProperty)
            End Get
        End Property
#End Region

#Region " Methods "
        ''' <summary>
        ''' Replaces the cached Documents list with the async result whatever was there before. It
        ''' then raises PropertyChanged so bound views reread Documents. e.Object has to be a
        ''' DocumentInfoList for LoadProperty to accept it.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(ByVal sender As Object, ByVal e As DataPortalResult(Of T))
            ' Storing the result through LoadProperty makes FieldExists true for Documents, so the
            ' lazy getter will not issue its own fetch afterwards. The generic T lets this handler
            ' accept a DataPortalResult of any type.
            LoadProperty(_DocumentsProperty, e.Object)
            ' The name passed is the registered property name, Documents, which was taken from the
            ' lambda at registration.
            OnPropertyChanged(_DocumentsProperty.Name)
        End Sub


        ''' <summary>
        ''' Cache of custom view results for the life of this object, keyed only by the view's Name.
        ''' It is never cleared, so a second request with the same Name returns the first DataSet
        ''' unchanged.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

        ''' <summary>
        ''' Private, so outside code has to go through GetObject. The CSLA data portal can still
        ''' create the instance because it can call a non-public constructor.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' This is the only way to create an instance, because the constructor is private. A
        ''' missing supplier surfaces as an exception from the fetch, never as Nothing.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As Supplier
            ' The data portal creates the object and runs the DataPortal_Fetch whose parameter
            ' type matches this SingleCriteria. The Id reaches it as criteria.Value.
            Return DataPortal.Fetch(Of Supplier)(New SingleCriteria(Of Supplier, Integer)(Id))
        End Function

        ''' <summary>
        ''' Loads only the header fields in a single stored procedure call. The detail lists and
        ''' histories are left to their lazy getters, except supplier branches.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Supplier, Integer))

            ' Opens the Platform connection type. The nested Using blocks release the reader,
            ' command and context even when the not-found exception is thrown.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Every column name read below must exist in this procedure's result set, or
                    ' the matching getter on the reader fails.
                    cmd.CommandText = "[cr].[getSupplierEnquiry]"
                    ' criteria.Value is the Id passed to GetObject. AddWithValue infers the SQL
                    ' parameter type from the Integer.
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.Value)

                    ' The reader is wrapped so that columns can be read by name through typed
                    ' getters such as GetInteger, GetString, GetDecimal and GetDateTime.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first row is read. An unknown Id throws
                            ' DoesNotExistException instead of returning an empty supplier.
                            If Not .Read Then
                                ' Passing GetType(Supplier) tells the exception which object type
                                ' was not found.
                                Throw New DoesNotExistException(GetType(Supplier))
                            End If

                            ' Id is loaded first because the branch list at the end of this method
                            ' reads Me.Id. Moving this line later would fetch branches for Id 0.
                            LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                            ' Code, Name and TradingName are stored without any formatting in this
                            ' method.
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_NameProperty, .GetString("Name"))
                            LoadProperty(_TradingNameProperty, .GetString("TradingName"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            ' Loaded here because the Documents getter reads it as its key and
                            ' never loads it itself.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                            LoadProperty(_GroupIdProperty, .GetInteger("GroupId"))
                            ' Group, sort code, analysis code and purchase location hold display
                            ' text combining code and description. GroupId keeps the raw key
                            ' separately.
                            LoadProperty(_GroupProperty, CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription")))
                            ' Same FormatCodeAndDescription form as Group, so SortCode holds
                            ' display text rather than a key.
                            LoadProperty(_SortCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                            LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                            LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                            LoadProperty(_FaxProperty, .GetString("Fax"))
                            LoadProperty(_EmailProperty, .GetString("Email"))
                            ' Both addresses pass their parts in street, suburb, state, postcode,
                            ' country order, matching the parameter order of FormatAddress.
                            LoadProperty(_PhysicalAddressProperty, FormatAddress(.GetString("PhysicalStreet"), .GetString("PhysicalSuburb"), .GetString("PhysicalState"), .GetString("PhysicalPostCode"), .GetString("PhysicalCountry")))
                            LoadProperty(_PostalAddressProperty, FormatAddress(.GetString("PostalStreet"), .GetString("PostalSuburb"), .GetString("PostalState"), .GetString("PostalPostCode"), .GetString("PostalCountry")))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_WebsiteProperty, .GetString("Website"))

                            ' The withholding method is read as text, and the rate and thresholds
                            ' as Decimal, matching each field's registered type.
                            LoadProperty(_WithholdingTaxMethodProperty, .GetString("WithholdingMethod"))
                            LoadProperty(_WithholdingTaxRateProperty, .GetDecimal("WithholdingRate"))
                            LoadProperty(_WithholdingMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                            LoadProperty(_WithholdingMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))

                            ' The voluntary block mirrors the withholding block column for column.
                            LoadProperty(_VoluntaryUsedProperty, .GetBoolean("VoluntaryUsed"))
                            LoadProperty(_VoluntaryRateProperty, .GetDecimal("VoluntaryRate"))
                            LoadProperty(_VoluntaryMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                            LoadProperty(_VoluntaryMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                            LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))
                            ' AnalysisCode and DefaultPurchaseLocation are formatted with
                            ' FormatCodeAndDescription, in the same way as Group and SortCode.
                            LoadProperty(_AnalysisCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("AnalysisCodeCode"), .GetString("AnalysisCodeDescription")))
                            LoadProperty(_DefaultPurchaseLocationProperty, CommonCommands.FormatCodeAndDescription(.GetString("PurchaseLocationCode"), .GetString("PurchaseLocationDescription")))
                            LoadProperty(_HeadOfficeIdProperty, .GetInteger("HeadOfficeId"))
                            ' HeadOfficeId must already be loaded, because this line reads it
                            ' through the property. Zero means no head office, and then the text
                            ' stays empty instead of showing a blank code and name.
                            LoadProperty(_HeadOfficeProperty, If(HeadOfficeId = 0, String.Empty, CommonCommands.FormatCodeAndDescription(.GetString("HeadOfficeCode"), .GetString("HeadOfficeName"))))

                            ' CreatedOn and LastModifiedOn are display strings: the user name, " -
                            ' ", then the date in the current culture's short date pattern. The
                            ' time is dropped, and the strings do not sort as dates.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            ' Same format as CreatedOn. The {1:d} specifier renders the short date
                            ' only.
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                            ' Loaded inside the same connection scope as the main fetch, after Id
                            ' is set.
                            LoadProperty(_SupplierBranchesProperty, SupplierBranchInfoList.GetList(Me.Id))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Always produces three lines: street, then suburb/state/postcode, then country. A missing
        ''' street or postcode still ends its line, so the layout keeps its shape. Example: "1 Main
        ''' St", "Northside", "NS", "1234", "Country" gives "1 Main St", "Northside NS 1234" and
        ''' "Country" on separate lines.
        ''' </summary>
        Private Function FormatAddress(street As String, suburb As String, state As String, postCode As String, country As String) As String
            ' A single builder collects all three lines. AppendLine writes Environment.NewLine, so
            ' the separators follow the platform's line ending.
            Dim address As New StringBuilder

            ' An empty or whitespace street still emits a line break, so the locality always
            ' starts on the second line.
            If Not String.IsNullOrWhiteSpace(street) Then address.AppendLine(street) Else address.AppendLine()
            ' Suburb and state each add a trailing space so the next part can follow directly.
            ' Suburb "Northside" with no state gives "Northside " before the postcode.
            If Not String.IsNullOrWhiteSpace(suburb) Then address.Append(String.Format("{0} ", suburb))
            If Not String.IsNullOrWhiteSpace(state) Then address.Append(String.Format("{0} ", state))
            ' Without a postcode the middle line keeps the trailing space after suburb or state,
            ' e.g. "Northside NS ". With every part empty the result is two line breaks, not an
            ' empty string.
            If Not String.IsNullOrWhiteSpace(postCode) Then address.AppendLine(postCode) Else address.AppendLine()
            ' Country is appended with no line break, so when a country is given the result does
            ' not end with a newline.
            If Not String.IsNullOrWhiteSpace(country) Then address.Append(country)

            ' With only country "Country" filled in, the result is two line breaks followed by
            ' "Country".
            Return address.ToString
        End Function

        ''' <summary>
        ''' Implementing ICustomViewData lets callers ask for view data through the interface
        ''' without knowing the object is a supplier. The supplier Id is the key passed to
        ''' CustomView.
        ''' </summary>
        Public Function GetCustomViewData(ByVal info As ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            ' Only the first call for a given info.Name queries CustomView. Later calls with the
            ' same Name return the cached DataSet even if other settings on info differ. A Nothing
            ' result is cached and returned the same way.
            If Not _customViewData.ContainsKey(info.Name) Then _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Me.Id))
            ' The dictionary uses the default string comparer, so names that differ only in case
            ' are cached as separate entries.
            Return _customViewData(info.Name)
        End Function

#End Region

    End Class
End Namespace
