' Holds one read-only summary row of a bank reconciliation for a general ledger enquiry, built
' from the current row of a data reader. BankReconciliationHeaderInfoList.GetList walks the rows
' and calls GetObject for each. GetObject goes through the CSLA data portal to Child_Fetch and
' then Fetch, which loads every property once, and nothing sets them afterwards. CanCorrect needs
' the row to carry LastProcessedForBankBankReconciliationId, a column that the list's query adds
' to each row.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry


    <Serializable()> _
    Public Class BankReconciliationHeaderInfo
        Inherits CalvefenReadOnlyBase(Of BankReconciliationHeaderInfo)

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Another name for Id, matching the BankReconciliationId property that
        ''' BankReconciliationLineInfo exposes, so headers and lines can be matched on the same
        ''' name.
        ''' </summary>
        Public ReadOnly Property BankReconciliationId As Integer
            Get
                Return Id
            End Get
        End Property

        Protected Shared ReadOnly _BankStatementReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankStatementReference)
        Public ReadOnly Property BankStatementReference() As String
            Get
                Return GetProperty(_BankStatementReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProcessedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Processed)
        Public ReadOnly Property Processed() As Boolean
            Get
                Return GetProperty(_ProcessedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public ReadOnly Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanCorrectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanCorrect)
        Public ReadOnly Property CanCorrect() As Boolean
            Get
                Return GetProperty(_CanCorrectProperty)
            End Get
        End Property

        ''' <summary>
        ''' Protected so that instances come from GetObject rather than from New.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub
        ''' <summary>
        ''' Does not call Read itself, so the caller must already have positioned the reader on a
        ''' row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As BankReconciliationHeaderInfo
            Return DataPortal.FetchChild(Of BankReconciliationHeaderInfo)(dr)
        End Function

        ''' <summary>
        ''' The data portal calls this from FetchChild and passes on the same reader that GetObject
        ''' received.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            Fetch(edr)
        End Sub

        Private Sub Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("BankReconciliationId"))
                LoadProperty(_BankStatementReferenceProperty, .GetString("BankStatementReference"))
                LoadProperty(_ProcessedProperty, .GetBoolean("Processed"))
                ' Not read from the row: every header is tagged with the bank reconciliation
                ' transaction type.
                LoadProperty(_TransactionTypeIdProperty, Enumerations.TransactionType.BankReconciliation)
                LoadProperty(_StartDateProperty, .GetDateTime("BankStatementStartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("BankStatementEndDate"))
                ' True only when this row is the highest-numbered processed reconciliation for the
                ' account. For example, with processed ids 7, 9 and 12, only id 12 can be
                ' corrected. If 12 falls outside the enquiry dates, no returned row can be
                ' corrected.
                LoadProperty(_CanCorrectProperty, .GetInteger("BankReconciliationId") = .GetInteger("LastProcessedForBankBankReconciliationId"))
            End With

        End Sub

    End Class
End Namespace
