Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.GeneralLedger

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Messaging
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace RENBEVIK

    <Serializable()> _
    Public NotInheritable Class TransactionImport
        Inherits CalvefenGeneralBusinessBase(Of TransactionImport)

#Region " Business Properties and Methods "

#Region " Defaults "

        ''' <summary>
        ''' Reads the cached defaults on every access rather than holding its own copy.
        ''' </summary>
        Friend ReadOnly Property Defaults() As DefaultInfo
            Get
                Return DefaultInfo.GetCachedObject
            End Get
        End Property

#End Region

#Region " Default Tax Code Details "

        ''' <summary>
        ''' Loaded on first read only. FieldExists stops later reads from fetching again, so the
        ''' code is resolved from the defaults' TaxableTaxCode once per import object.
        ''' </summary>
        Friend ReadOnly Property TaxableTaxCodeDetails() As TaxCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_TaxableTaxCodeDetailsProperty) Then
                    LoadProperty(Of TaxCodeDetailInfo)(_TaxableTaxCodeDetailsProperty, Common.TaxCodeDetailInfo.GetObject(GeneralLedger.DefaultInfo.GetCachedObject().TaxableTaxCode))
                End If
                Return GetProperty(Of TaxCodeDetailInfo)(_TaxableTaxCodeDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxableTaxCodeDetailsProperty As PropertyInfo(Of TaxCodeDetailInfo) = RegisterProperty(Of TaxCodeDetailInfo)(Function(c) c.TaxableTaxCodeDetails())

        ''' <summary>
        ''' The same lazy, load-once pattern as TaxableTaxCodeDetails, using the defaults'
        ''' NonTaxableTaxCode.
        ''' </summary>
        Friend ReadOnly Property NonTaxableTaxCodeDetails() As TaxCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_NonTaxableTaxCodeDetailsProperty) Then
                    LoadProperty(Of TaxCodeDetailInfo)(_NonTaxableTaxCodeDetailsProperty, Common.TaxCodeDetailInfo.GetObject(GeneralLedger.DefaultInfo.GetCachedObject().NonTaxableTaxCode))
                End If
                Return GetProperty(Of TaxCodeDetailInfo)(_NonTaxableTaxCodeDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _NonTaxableTaxCodeDetailsProperty As PropertyInfo(Of TaxCodeDetailInfo) = RegisterProperty(Of TaxCodeDetailInfo)(Function(c) c.NonTaxableTaxCodeDetails())

#End Region

        ''' <summary>
        ''' Fixed at 1, so every instance reports the same Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 1
            End Get
        End Property

#Region " Properties Referencing Child Collections "

        ''' <summary>
        ''' Loaded before any child list in DataPortal_Create, because the lists read their source
        ''' files from here while fetching.
        ''' </summary>
        Public ReadOnly Property FilesToImport As FileList
            Get
                Return GetProperty(Of FileList)(_FilesToImportProperty)
            End Get
        End Property
        Private Shared ReadOnly _FilesToImportProperty As PropertyInfo(Of FileList) = _
                  RegisterProperty(Of FileList)(Function(c) c.FilesToImport)

        ''' <summary>
        ''' This and the other child lists are built in DataPortal_Create with this object as their
        ''' parent. They stay unloaded when no valid import files are found.
        ''' </summary>
        Public ReadOnly Property SalesJournals As SaleList
            Get
                Return GetProperty(_SalesJournalsProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesJournalsProperty As PropertyInfo(Of SaleList) = RegisterProperty(Of SaleList)(Function(x) x.SalesJournals)

        Public ReadOnly Property PettyCashJournals As PettyCashList
            Get
                Return GetProperty(_PettyCashJournalsProperty)
            End Get
        End Property
        Private Shared ReadOnly _PettyCashJournalsProperty As PropertyInfo(Of PettyCashList) = RegisterProperty(Of PettyCashList)(Function(x) x.PettyCashJournals)

        Public ReadOnly Property PurchaseTransactions As PurchaseList
            Get
                Return GetProperty(_PurchaseTransactionsProperty)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseTransactionsProperty As PropertyInfo(Of PurchaseList) = RegisterProperty(Of PurchaseList)(Function(x) x.PurchaseTransactions)

        Public ReadOnly Property BankDepositJournals As BankDepositList
            Get
                Return GetProperty(_BankDepositJournalsProperty)
            End Get
        End Property
        Private Shared ReadOnly _BankDepositJournalsProperty As PropertyInfo(Of BankDepositList) = RegisterProperty(Of BankDepositList)(Function(x) x.BankDepositJournals)

        Public ReadOnly Property MonthEndJournals As MonthEndList
            Get
                Return GetProperty(_MonthEndJournalsProperty)
            End Get
        End Property
        Private Shared ReadOnly _MonthEndJournalsProperty As PropertyInfo(Of MonthEndList) = RegisterProperty(Of MonthEndList)(Function(x) x.MonthEndJournals)


#End Region

        ''' <summary>
        ''' Reset to Nothing on create. Only code in the same assembly can change it.
        ''' </summary>
        Friend Property LastProcessedTransaction As ITransaction
            Get
                Return GetProperty(_LastProcessedTransactionProperty)
            End Get
            Set(value As ITransaction)
                SetProperty(_LastProcessedTransactionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LastProcessedTransactionProperty As PropertyInfo(Of ITransaction) = RegisterProperty(Of ITransaction)(Function(x) x.LastProcessedTransaction)

#Region " Public Collect Invalid Values And Dates "

        ''' <summary>
        ''' Computed once on first read and then cached through FieldExists, so later changes in the
        ''' child lists are not reflected. Union removes duplicates across lists, so a date invalid
        ''' in both sales and bank deposits appears once.
        ''' </summary>
        Public ReadOnly Property InvalidDates As List(Of String)
            Get
                If Not FieldManager.FieldExists(_InvalidDatesProperty) Then
                    LoadProperty(Of List(Of String))(_InvalidDatesProperty, 
                    SalesJournals.GetInvalidDates().
                    Union(BankDepositJournals.GetInvalidDates()).
                    Union(PettyCashJournals.GetInvalidDates()).
                    Union(MonthEndJournals.GetInvalidDates()).
                    Union(PurchaseTransactions.GetInvalidDates()).ToList())
                End If
                Return GetProperty(_InvalidDatesProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvalidDatesProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(x) x.InvalidDates)

        ''' <summary>
        ''' Unlike the other invalid-value lists, this one leaves out PurchaseTransactions.
        ''' Purchases report their numbers through InvalidTransactionNumbers instead.
        ''' </summary>
        Public ReadOnly Property InvalidJournalNumbers As List(Of String)
            Get
                If Not FieldManager.FieldExists(_InvalidJournalNumbersProperty) Then
                    LoadProperty(Of List(Of String))(_InvalidJournalNumbersProperty, 
                    SalesJournals.GetInvalidJournalNumbers().
                    Union(BankDepositJournals.GetInvalidJournalNumbers()).
                    Union(PettyCashJournals.GetInvalidJournalNumbers()).
                    Union(MonthEndJournals.GetInvalidJournalNumbers()).ToList())
                End If
                Return GetProperty(_InvalidJournalNumbersProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvalidJournalNumbersProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(x) x.InvalidJournalNumbers)

        ''' <summary>
        ''' Cached on first read, like InvalidDates; a union of invalid accounts from all five child
        ''' lists.
        ''' </summary>
        Public ReadOnly Property InvalidAccounts As List(Of String)
            Get
                If Not FieldManager.FieldExists(_InvalidAccountsProperty) Then
                    LoadProperty(Of List(Of String))(_InvalidAccountsProperty,
                    SalesJournals.GetInvalidAccounts().
                    Union(BankDepositJournals.GetInvalidAccounts()).
                    Union(PettyCashJournals.GetInvalidAccounts()).
                    Union(MonthEndJournals.GetInvalidAccounts()).
                    Union(PurchaseTransactions.GetInvalidAccounts()).ToList())
                End If
                Return GetProperty(_InvalidAccountsProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvalidAccountsProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(x) x.InvalidAccounts)

        ''' <summary>
        ''' Cached on first read; a de-duplicated union of invalid tax codes from all five child
        ''' lists.
        ''' </summary>
        Public ReadOnly Property InvalidTaxCodes As List(Of String)
            Get
                If Not FieldManager.FieldExists(_InvalidTaxCodesProperty) Then
                    LoadProperty(Of List(Of String))(_InvalidTaxCodesProperty,
                    SalesJournals.GetInvalidTaxCodes().
                    Union(BankDepositJournals.GetInvalidTaxCodes()).
                    Union(PettyCashJournals.GetInvalidTaxCodes()).
                    Union(MonthEndJournals.GetInvalidTaxCodes()).
                    Union(PurchaseTransactions.GetInvalidTaxCodes()).ToList())
                End If
                Return GetProperty(_InvalidTaxCodesProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvalidTaxCodesProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(x) x.InvalidTaxCodes)

        ''' <summary>
        ''' Only purchases contribute here, and the result is cached after the first read.
        ''' </summary>
        Public ReadOnly Property InvalidTransactionNumbers As List(Of String)
            Get
                If Not FieldManager.FieldExists(_InvalidTransactionNumbersProperty) Then
                    LoadProperty(Of List(Of String))(_InvalidTransactionNumbersProperty,
                    PurchaseTransactions.GetInvalidTransactionNumbers().ToList())
                End If
                Return GetProperty(_InvalidTransactionNumbersProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvalidTransactionNumbersProperty As PropertyInfo(Of List(Of String)) = RegisterProperty(Of List(Of String))(Function(x) x.InvalidTransactionNumbers)

#End Region

        ''' <summary>
        ''' A shared event belongs to the class, so one handler receives saves reported by any
        ''' TransactionImport instance.
        ''' </summary>
        Public Shared Event ChildRecordSaved(sender As Object, e As EventArgs)

        ''' <summary>
        ''' Passes the caller's sender through with empty event args, letting code in this assembly
        ''' report which record was saved.
        ''' </summary>
        Friend Sub OnChildRecordSaved(sender As Object)
            RaiseEvent ChildRecordSaved(sender, EventArgs.Empty)
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Uses Create rather than Fetch, so building the import runs DataPortal_Create, which
        ''' reads the files and builds every child list.
        ''' </summary>
        Public Shared Function GetObject() As TransactionImport
            Return DataPortal.Create(Of TransactionImport)()
        End Function

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' When there are no valid import files, nothing is loaded and no rules run, leaving every
        ''' child property unset.
        ''' </summary>
        Private Sub DataPortal_Create()
            If RENBEVIKHelper.HasValidImportFiles() Then

                LoadProperty(_LastProcessedTransactionProperty, CType(Nothing, ITransaction))

                ' Must come before the child lists: SaleList.GetList walks Import.FilesToImport
                ' while fetching.
                LoadProperty(_FilesToImportProperty, FileList.GetList)
                LoadProperty(_SalesJournalsProperty, SaleList.GetList(Me))
                LoadProperty(_BankDepositJournalsProperty, BankDepositList.GetList(Me))
                LoadProperty(_PettyCashJournalsProperty, PettyCashList.GetList(Me))
                LoadProperty(_MonthEndJournalsProperty, MonthEndList.GetList(Me))
                LoadProperty(_PurchaseTransactionsProperty, PurchaseList.GetList(Me))

                ' Rules run only after every child list is loaded, so they see the complete
                ' import.
                ValidationRules.CheckRules()
            End If

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate inside a transaction scope with a 300-second
        ''' timeout.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 300)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Children are saved inside one connection-manager scope so they share its connection.
        ''' Only then are the files archived, so an exception while saving leaves the source files
        ''' where they were.
        ''' </summary>
        Private Sub DoInsertUpdate()
            'Update Children
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                FieldManager.UpdateChildren(Me)
            End Using

            ' Each imported file is moved to the processed path, and overwrite is True, so an
            ' archived file with the same name is replaced.
            For Each importFile As File In FilesToImport
                'Archive FileName
                My.Computer.FileSystem.MoveFile(
                                  importFile.File,
                                  IO.Path.Combine(DefaultInfo.GetCachedObject.ImportOutputProcessedPath, IO.Path.GetFileName(importFile.File)), True)
            Next

            'Delete All Files older than number of days from the archive folder 
            For Each processedFile As IO.FileInfo In New IO.DirectoryInfo(DefaultInfo.GetCachedObject.ImportOutputProcessedPath).GetFiles

                ' TimeSpan.Days counts whole days and drops fractions. With a limit of 30, a file
                ' 30.9 days old gives 30 and is kept, while one 31 days old is deleted. A file
                ' moved in above keeps its own last write time, so it can be removed in this same
                ' pass.
                If (Now - processedFile.LastWriteTime).Days > DefaultInfo.GetCachedObject.ArchiveProcessedFilesOlderThanDays Then
                    processedFile.Delete()
                End If

            Next

        End Sub

#End Region

    End Class

End Namespace
