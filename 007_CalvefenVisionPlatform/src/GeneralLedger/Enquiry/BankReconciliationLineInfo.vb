' Holds one read-only bank reconciliation line as a general ledger transaction, filled from the
' current row of a data reader. BankReconciliationLineInfoList calls GetObject for each row, and
' the CSLA data portal passes the reader on to Child_Fetch and Fetch, which load every property
' once. Each line carries its reconciliation's id and statement reference next to the transaction
' amounts. That lets a line be matched to a BankReconciliationHeaderInfo through
' BankReconciliationId, which both types expose.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry
    ''' <summary>Used to show the BankReconciliationLines impacting on the General Ledger
    ''' Returned by the BankReconciliationLineInfoList class</summary>
    <Serializable()>
    Public Class BankReconciliationLineInfo
        Inherits CalvefenReadOnlyBase(Of BankReconciliationLineInfo)

        ''' <summary>
        ''' Keyed by the transaction, not the reconciliation: Id comes from the TransactionId
        ''' column. Two lines of one reconciliation therefore have different Ids but the same
        ''' BankReconciliationId.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the row's BankReconciliationId column, the same value that is compared to
        ''' compute CanCorrect.
        ''' </summary>
        Protected Shared ReadOnly _BankReconciliationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankReconciliationId)
        Public ReadOnly Property BankReconciliationId As Integer
            Get
                Return GetProperty(_BankReconciliationIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _BankStatementReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankStatementReference)
        Public ReadOnly Property BankStatementReference As String
            Get
                Return GetProperty(_BankStatementReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)
        Public ReadOnly Property GroupReference As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PresentedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Presented)
        Public ReadOnly Property Presented As Boolean
            Get
                Return GetProperty(_PresentedProperty)
            End Get
        End Property

        ''' <summary>
        ''' The enum form of the transaction type, converted from an integer column; TransactionType
        ''' below holds the text form from its own column.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Debit and Credit come from separate columns and are kept apart; nothing here nets them.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Follows the same rule as the header: set only for lines of the account's latest
        ''' processed reconciliation.
        ''' </summary>
        Private Shared ReadOnly _CanCorrectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanCorrect)
        Public ReadOnly Property CanCorrect() As Boolean
            Get
                Return GetProperty(_CanCorrectProperty)
            End Get
        End Property

        ''' <summary>
        ''' Protected so that creation goes through GetObject.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub
        ''' <summary>
        ''' Reads only the current row and does not call Read, so the list's loop controls when the
        ''' reader advances.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As BankReconciliationLineInfo
            Return DataPortal.FetchChild(Of BankReconciliationLineInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            Fetch(edr)
        End Sub

        ''' <summary>
        ''' The stored procedure that the list calls must return every column named here. That
        ''' includes LastProcessedForBankBankReconciliationId, which is used only to compute
        ''' CanCorrect.
        ''' </summary>
        Private Sub Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_GroupReferenceProperty, .GetString("GroupReference"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                ' LoadPropertyConvert turns the integer column into the TransactionType enum that
                ' this property holds.
                LoadPropertyConvert(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                LoadProperty(_PresentedProperty, .GetBoolean("Presented"))
                LoadProperty(_BankStatementReferenceProperty, .GetString("BankStatementReference"))
                ' For example, a line of reconciliation 9, when the account's last processed
                ' reconciliation is 12, compares 9 to 12 and gets False.
                LoadProperty(_CanCorrectProperty, .GetInteger("BankReconciliationId") = .GetInteger("LastProcessedForBankBankReconciliationId"))
                LoadProperty(_BankReconciliationIdProperty, .GetInteger("BankReconciliationId"))
            End With

        End Sub

    End Class
End Namespace
