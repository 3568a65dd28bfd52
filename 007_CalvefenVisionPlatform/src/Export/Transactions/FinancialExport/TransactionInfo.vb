' Holds one read-only row of the financial transaction export, filled from a data reader that the
' list fetch has already moved onto a row. Each value is a registered CSLA managed property whose
' getter only returns what was loaded. GetObject is the only way in: it goes through the data
' portal's child fetch, which calls Child_Fetch with the same reader. Child_Fetch copies the
' current row's columns into the properties with LoadProperty. The caller must call Read on the
' reader before each GetObject, or there is no current row to copy.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace Export.Transactions.FinancialExport

    <Serializable()> _
    Public NotInheritable Class TransactionInfo
        Inherits CalvefenReadOnlyBase(Of TransactionInfo)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExternalReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExternalReference)
        Public ReadOnly Property ExternalReference() As String
            Get
                Return GetProperty(_ExternalReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExternalAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExternalAccountNumber)
        Public ReadOnly Property ExternalAccountNumber() As String
            Get
                Return GetProperty(_ExternalAccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property is registered as DateTime and exposed as Date; in Visual Basic these are
        ''' the same type, so no conversion takes place.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _DebitAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DebitAmount)
        ''' <summary>
        ''' Debits and credits are kept as two separate amounts, each loaded from its own column,
        ''' rather than as one signed value.
        ''' </summary>
        <PositiveRange()> _
        Public ReadOnly Property DebitAmount() As Decimal
            Get
                Return GetProperty(_DebitAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditAmount)
        <PositiveRange()> _
        Public ReadOnly Property CreditAmount() As Decimal
            Get
                Return GetProperty(_CreditAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor means instances come only from the data portal, through
        ''' GetObject.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend scope limits creation to this assembly, where TransactionInfoList calls this once
        ''' for each row it reads.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As TransactionInfo

            Return DataPortal.FetchChild(Of TransactionInfo)(edr)

        End Function

        ''' <summary>
        ''' The data portal calls this when FetchChild runs. Columns are read by name, so the stored
        ''' procedure's result set must carry every name used below.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' LoadProperty sets the value directly, which is how read-only properties get
                ' their data.
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_ExternalReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                ' The source column names differ from the property names: AccountCode feeds
                ' AccountNumber, and AlternativeCode feeds ExternalAccountNumber.
                LoadProperty(_AccountNumberProperty, .GetString("AccountCode"))
                LoadProperty(_ExternalAccountNumberProperty, .GetString("AlternativeCode"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DebitAmountProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditAmountProperty, .GetDecimal("Credit"))

            End With
        End Sub


#End Region

    End Class

End Namespace
