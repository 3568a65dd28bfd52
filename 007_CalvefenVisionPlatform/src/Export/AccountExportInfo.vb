' Holds one general-ledger account as a flat, read-only row for export, filled from the current
' row of an ExtendedSafeDataReader. A caller in the same assembly calls GetObject; CSLA's child
' data portal then creates the object and runs Child_Fetch, which copies each column into a
' registered property. Flag columns are read as Booleans but stored in String properties, so the
' export sees text. Custom fields are added only when the enquiry access check passes, and they
' are read from the same reader row after the Id has been loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Export
    ''' <summary>
    ''' Serializable lets the CSLA data portal move the object between tiers, and the
    ''' type-descriptor provider is the route component-model tools use to discover its properties.
    ''' </summary>
    <Serializable()>
    <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of AccountExportInfo)))>
    Public Class AccountExportInfo
        Inherits CalvefenReadOnlyBase(Of AccountExportInfo)
        Implements IExtendedPropertyInfoList

        ''' <summary>
        ''' Each registration pairs a backing PropertyInfo with the public property named in the
        ''' lambda. A new field needs both a registration and a LoadProperty call in Child_Fetch, or
        ''' its getter returns the type's default value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypeName)
        Private Shared ReadOnly _BaseAccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BaseAccountTypeName)
        Private Shared ReadOnly _AlternativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AlternativeCode)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)
        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        ''' <summary>
        ''' Active and the Allow* flags are typed String even though their columns are Boolean. VB
        ''' converts the Boolean on load, so a True column is held as the text "True".
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Active)
        Private Shared ReadOnly _AllowJournalProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowJournal)
        Private Shared ReadOnly _AllowAutoPostingProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowAutoPosting)
        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowPurchases)
        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowSales)
        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowJobs)
        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AllowService)
        ''' <summary>
        ''' The five segment properties hold segment descriptions rather than segment codes:
        ''' Child_Fetch reads Segment1Description through Segment5Description into them.
        ''' </summary>
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        ''' <summary>
        ''' The BankAccount-prefixed properties carry bank details taken from the same reader row as
        ''' the account, under shorter column names such as BankName and IBAN.
        ''' </summary>
        Private Shared ReadOnly _BankAccountBankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankName)
        Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBranchName)
        Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)
        Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountName)
        Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)
        Private Shared ReadOnly _BankAccountBankShortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankShortCode)
        Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountIBAN)
        Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountSWIFT)
        Private Shared ReadOnly _BankAccountCurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountCurrencyCode)
        Private Shared ReadOnly _BankAccountForeignCurrencyValuationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountForeignCurrencyValuation)
        Private Shared ReadOnly _BankAccountBankUserNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankUserNumber)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)

        ''' <summary>
        ''' Overrides the base class Id and is loaded from the AccountId column. Child_Fetch also
        ''' passes it as the parent key when it fetches custom fields.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return ReadProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return ReadProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property AccountTypeName As String
            Get
                Return ReadProperty(_AccountTypeNameProperty)
            End Get
        End Property

        Public ReadOnly Property BaseAccountTypeName As String
            Get
                Return ReadProperty(_BaseAccountTypeNameProperty)
            End Get
        End Property

        Public ReadOnly Property AlternativeCode As String
            Get
                Return ReadProperty(_AlternativeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCode As String
            Get
                Return ReadProperty(_TaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return ReadProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Active As String
            Get
                Return ReadProperty(_ActiveProperty)
            End Get
        End Property

        Public ReadOnly Property AllowJournal As String
            Get
                Return ReadProperty(_AllowJournalProperty)
            End Get
        End Property

        Public ReadOnly Property AllowAutoPosting As String
            Get
                Return ReadProperty(_AllowAutoPostingProperty)
            End Get
        End Property

        Public ReadOnly Property AllowPurchases As String
            Get
                Return ReadProperty(_AllowPurchasesProperty)
            End Get
        End Property

        Public ReadOnly Property AllowSales As String
            Get
                Return ReadProperty(_AllowSalesProperty)
            End Get
        End Property

        Public ReadOnly Property AllowJobs As String
            Get
                Return ReadProperty(_AllowJobsProperty)
            End Get
        End Property

        Public ReadOnly Property AllowService As String
            Get
                Return ReadProperty(_AllowServiceProperty)
            End Get
        End Property

        Public ReadOnly Property Segment1 As String
            Get
                Return ReadProperty(_Segment1Property)
            End Get
        End Property

        Public ReadOnly Property Segment2 As String
            Get
                Return ReadProperty(_Segment2Property)
            End Get
        End Property

        Public ReadOnly Property Segment3 As String
            Get
                Return ReadProperty(_Segment3Property)
            End Get
        End Property

        Public ReadOnly Property Segment4 As String
            Get
                Return ReadProperty(_Segment4Property)
            End Get
        End Property

        Public ReadOnly Property Segment5 As String
            Get
                Return ReadProperty(_Segment5Property)
            End Get
        End Property

        Public ReadOnly Property DocumentFolder As String
            Get
                Return ReadProperty(_DocumentFolderProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountBankName As String
            Get
                Return ReadProperty(_BankAccountBankNameProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountBranchName As String
            Get
                Return ReadProperty(_BankAccountBranchNameProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountBankBranchNumber As String
            Get
                Return ReadProperty(_BankAccountBankBranchNumberProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountAccountName As String
            Get
                Return ReadProperty(_BankAccountAccountNameProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountAccountNumber As String
            Get
                Return ReadProperty(_BankAccountAccountNumberProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountBankShortCode As String
            Get
                Return ReadProperty(_BankAccountBankShortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' IBAN and SWIFT are read with GetProperty rather than ReadProperty, so CSLA's
        ''' per-property read authorization applies to them. If a rule denies the read, the getter
        ''' returns the default value instead of the stored text.
        ''' </summary>
        Public ReadOnly Property BankAccountIBAN As String
            Get
                Return GetProperty(_BankAccountIBANProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountSWIFT As String
            Get
                Return GetProperty(_BankAccountSWIFTProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountCurrencyCode As String
            Get
                Return ReadProperty(_BankAccountCurrencyCodeProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountForeignCurrencyValuation As String
            Get
                Return ReadProperty(_BankAccountForeignCurrencyValuationProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountBankUserNumber As String
            Get
                Return ReadProperty(_BankAccountBankUserNumberProperty)
            End Get
        End Property

        Public ReadOnly Property SortCode As String
            Get
                Return ReadProperty(_SortCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SortCodeDescription As String
            Get
                Return ReadProperty(_SortCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode As String
            Get
                Return ReadProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return ReadProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ' Custom Fields
        Private _extendedProperties As CustomFields(Of AccountInfo)
        ''' <summary>
        ''' The attribute tags this member as the account's extended-property object. The getter
        ''' returns Nothing when Child_Fetch skipped the custom-field fetch because the access check
        ''' failed.
        ''' </summary>
        <ExtendedPropertyObject("Account")>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                ' Returned through the ICustomFields interface so generic extended-property
                ' consumers need not know the account-specific generic type.
                Return _extendedProperties
            End Get
        End Property

        ''' <summary>
        ''' Notes is registered apart from the main block but follows the same register, load and
        ''' read pattern as the other string fields.
        ''' </summary>
        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        Public ReadOnly Property Notes As String
            Get
                Return ReadProperty(_notesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Friend scope keeps creation inside the assembly. The reader must already be positioned
        ''' on a row, because every field is read from that single current row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As AccountExportInfo
            ' FetchChild builds the instance as a child object and routes the reader to the
            ' matching Child_Fetch overload, with no separate root fetch.
            Return DataPortal.FetchChild(Of AccountExportInfo)(edr)
        End Function

        ''' <summary>
        ''' Runs once per row through the child data portal. It only copies column values, and
        ''' GetString or GetBoolean on a missing column fails the whole fetch.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' Id must be loaded before the custom-field fetch at the end of this method,
                ' because that fetch reads Id as its key.
                Me.LoadProperty(_IdProperty, .GetInteger("AccountId"))
                Me.LoadProperty(_CodeProperty, .GetString("AccountCode"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_AccountTypeNameProperty, .GetString("AccountTypeName"))
                Me.LoadProperty(_BaseAccountTypeNameProperty, .GetString("BaseAccountTypeName"))
                Me.LoadProperty(_AlternativeCodeProperty, .GetString("AlternativeCode"))
                Me.LoadProperty(_TaxCodeProperty, .GetString("TaxCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                ' IsActive maps to Active. Each flag column name is either the property name or an
                ' Is-prefixed form of it.
                Me.LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                Me.LoadProperty(_AllowJournalProperty, .GetBoolean("AllowJournal"))
                Me.LoadProperty(_AllowAutoPostingProperty, .GetBoolean("AllowAutoPosting"))
                Me.LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                Me.LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                ' The column name differs from the property name, for example Segment1Description
                ' maps to Segment1, so renaming either side needs the other kept in step.
                Me.LoadProperty(_Segment1Property, .GetString("Segment1Description"))
                Me.LoadProperty(_Segment2Property, .GetString("Segment2Description"))
                Me.LoadProperty(_Segment3Property, .GetString("Segment3Description"))
                Me.LoadProperty(_Segment4Property, .GetString("Segment4Description"))
                Me.LoadProperty(_Segment5Property, .GetString("Segment5Description"))
                Me.LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))

                ' The bank columns have generic names such as AccountName and AccountNumber. These
                ' are loaded into the BankAccount-prefixed properties and are separate from the
                ' account's own Code and Description.
                Me.LoadProperty(_BankAccountBankNameProperty, .GetString("BankName"))
                Me.LoadProperty(_BankAccountBranchNameProperty, .GetString("BranchName"))
                Me.LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankBranchNumber"))
                Me.LoadProperty(_BankAccountAccountNameProperty, .GetString("AccountName"))
                Me.LoadProperty(_BankAccountAccountNumberProperty, .GetString("AccountNumber"))
                Me.LoadProperty(_BankAccountBankShortCodeProperty, .GetString("BankShortCode"))
                Me.LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                Me.LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))
                Me.LoadProperty(_BankAccountCurrencyCodeProperty, .GetString("CurrencyCode"))
                ' The CurrencyValuationMethod column feeds BankAccountForeignCurrencyValuation.
                ' This is another case where the property and column names do not match.
                Me.LoadProperty(_BankAccountForeignCurrencyValuationProperty, .GetString("CurrencyValuationMethod"))
                Me.LoadProperty(_BankAccountBankUserNumberProperty, .GetString("BankUserNumber"))
                Me.LoadProperty(_SortCodeProperty, .GetString("SortCode"))
                Me.LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                ' AllowPurchases and AllowSales are loaded after the bank block rather than with
                ' the other flags. Load order does not matter for these fields, since none depends
                ' on another.
                Me.LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                Me.LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))

                ' A null Notes column comes back as whatever the reader's GetString returns for
                ' nulls, and it is stored unchanged.
                Me.LoadProperty(_notesProperty, .GetString("Notes"))

                ' The custom fields are gated on the general-ledger enquiry access check. When the
                ' check fails, _extendedProperties keeps its default of Nothing instead of holding
                ' an empty collection.
                If GeneralLedger.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
                    ' The fetch passes the already-loaded Id and the same reader, so the
                    ' custom-field values come from the current row or keyed lookups for this
                    ' account. The result is typed for AccountInfo, not for this export class.
                    _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of AccountInfo))(Id, edr)
                End If

            End With

        End Sub

    End Class

End Namespace
