' Wraps one ledger transaction row from a drill-down history enquiry as a read-only CSLA child
' object. GetObject hands the data reader to the CSLA data portal, which creates the object and
' calls Child_Fetch, which calls Fetch. Fetch copies columns of the reader's current row into the
' registered properties with LoadProperty. After that the object is only read, through getters
' that call GetProperty on the same shared PropertyInfo fields. Several properties hold a display
' name and the raw value side by side, both taken from one column.
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Extensions

Namespace Viewer.Enquiry

    ''' <summary>
    ''' Marked serializable so the CSLA data portal can move the object across a process or network
    ''' boundary.
    ''' </summary>
    <Serializable()>
    Public Class DrillDownHistoryLineInfo
        Inherits CalvefenReadOnlyBase(Of DrillDownHistoryLineInfo)

#Region " Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Each field is Shared, so it is registered once for the class. The lambda names the
        ''' property it belongs to. GetProperty and LoadProperty use the field as the key to the
        ''' stored value.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id. Fetch fills it from the TransactionId column, not from a column
        ''' named Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
        Public ReadOnly Property AccountName() As String
            Get
                Return GetProperty(_AccountNameProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds display text for the ledger type. LedgerTypeType keeps the enum value read from
        ''' the same LedgerType column.
        ''' </summary>
        Protected Shared ReadOnly _LedgerTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LedgerType)
        Public ReadOnly Property LedgerType() As String
            Get
                Return GetProperty(_LedgerTypeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LedgerTypeTypeProperty As PropertyInfo(Of LedgerType) = RegisterProperty(Of LedgerType)(Function(c) c.LedgerTypeType)

        Public ReadOnly Property LedgerTypeType() As LedgerType
            Get
                Return GetProperty(_LedgerTypeTypeProperty)
            End Get
        End Property


        ''' <summary>
        ''' Fetch fills this from the Reference column, the same column as Reference, so the two
        ''' properties hold equal values after a fetch.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ExternalReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExternalReference)

        Public ReadOnly Property ExternalReference() As String
            Get
                Return Me.GetProperty(_ExternalReferenceProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        Public ReadOnly Property Reference() As String
            Get
                Return Me.GetProperty(_ReferenceProperty)
            End Get
        End Property
        ''' <summary>
        ''' Declared Private, unlike most fields here, so only this class can read or load this
        ''' value through the field.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)

        ''' <summary>
        ''' Keeps the raw integer of the TransactionTypeId column. TransactionType keeps the enum's
        ''' display name for the same column.
        ''' </summary>
        Public ReadOnly Property TransactionTypeId() As Integer
            Get
                Return Me.GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)

        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Debit and Credit are loaded as separate decimals, exactly as read. Nothing in this class
        ''' nets or signs them.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

        Public ReadOnly Property Debit() As Decimal
            Get
                Return Me.GetProperty(_DebitProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

        Public ReadOnly Property Credit() As Decimal
            Get
                Return Me.GetProperty(_CreditProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)

        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)

        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceTransactionTypeId)
        Public ReadOnly Property ParentSourceTransactionTypeId As Integer
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)


        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        Public ReadOnly Property AccountId() As Integer
            Get
                Return Me.GetProperty(_AccountIdProperty)
            End Get
        End Property

#End Region


#End Region

#Region " Construction "

        ''' <summary>
        ''' Not public, so callers must go through GetObject. The CSLA data portal can still create
        ''' the instance through this non-public constructor.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Expects a reader already positioned on a row. FetchChild creates the object and passes
        ''' the same reader on to Child_Fetch. Fetch reads only the current row and never advances
        ''' the reader, so the caller drives the loop over rows.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DrillDownHistoryLineInfo
            Return DataPortal.FetchChild(Of DrillDownHistoryLineInfo)(dr)
        End Function

        ''' <summary>
        ''' The CSLA data portal finds this method by its name and parameter type, so renaming it or
        ''' changing its signature stops FetchChild from loading the object.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Fetch(edr)
        End Sub
        ''' <summary>
        ''' LoadProperty sets the stored values directly, without the authorization and rule checks
        ''' a setter would trigger, which is how a read-only object gets filled.
        ''' </summary>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                ' ToString("g") gives the enum member name, or the number as text when no member
                ' matches. ToFriendlyName then turns that into the text shown.
                LoadProperty(_LedgerTypeProperty, .GetEnum(Of LedgerType)("LedgerType").ToString("g").ToFriendlyName())
                LoadProperty(_LedgerTypeTypeProperty, .GetEnum(Of LedgerType)("LedgerType"))
                LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                LoadProperty(_AccountNameProperty, .GetString("AccountName"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                ' The TransactionTypeId column is read twice: here as the TransactionType enum for
                ' its display name, and on the next line as a plain integer.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId").ToString("g").ToFriendlyName())
                LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_ExternalReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))

            End With
        End Sub

#End Region

    End Class

End Namespace
