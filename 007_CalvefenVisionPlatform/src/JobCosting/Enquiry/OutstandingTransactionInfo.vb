' Builds a read-only snapshot of one job-costing transaction row, including the money amount still
' outstanding on it. OutstandingTransactionInfoList.Child_Fetch advances a shared
' ExtendedSafeDataReader and calls GetObject once per row. GetObject passes the reader to the CSLA
' data portal, whose child fetch runs Child_Fetch below to copy the current row's columns into the
' registered properties. The reader must already sit on a row, because this class never advances
' it. Total is debit minus credit, and Outstanding scales that total by the outstanding share of
' the row's quantity, rounded to the user's currency precision.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class OutstandingTransactionInfo
        Inherits CalvefenReadOnlyBase(Of OutstandingTransactionInfo)

#Region " Business Properties "

        ''' <summary>
        ''' Each registration ties a backing slot to its property through the lambda. Getters read
        ''' through GetProperty, and values are written only by LoadProperty in Child_Fetch, so
        ''' callers cannot change them.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Private Shared ReadOnly _ParentSourceTransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.ParentSourceTransactionType)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        ''' <summary>
        ''' Outstanding holds a money amount derived from the row's outstanding quantity, not the
        ''' quantity itself.
        ''' </summary>
        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' Despite its name, this holds a JobLineType value, loaded from the JobLineTypeId column.
        ''' </summary>
        Private Shared ReadOnly _AccountTypeIdProperty As PropertyInfo(Of JobLineType) = RegisterProperty(Of JobLineType)(Function(c) c.AccountTypeId)
        Private Shared ReadOnly _ActualCostProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActualCost)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property ParentSourceTransactionType() As TransactionType
            Get
                Return GetProperty(_ParentSourceTransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property


        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Public ReadOnly Property AccountTypeId() As JobLineType
            Get
                Return GetProperty(_AccountTypeIdProperty)
            End Get
        End Property

        Public ReadOnly Property ActualCost() As Boolean
            Get
                Return GetProperty(_ActualCostProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As OutstandingTransactionInfo
            ' The data portal creates the instance and runs Child_Fetch against whatever row the
            ' reader is currently on.
            Return DataPortal.FetchChild(Of OutstandingTransactionInfo)(dr)
        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Loads OutstandingTransactionInfo properties from the database.
        ''' </summary>
        ''' <param name="dr">The data reader from which to load properties.</param>
        ''' <remarks>
        ''' Columns Expected:<para/>
        ''' TransactionId, SourceId, ParentSourceId, TransactionDate, TransactionTypeId, ParentSourceTransactionTypeId, Reference, ExternalReference,
        ''' IsActualCost, Debit, Credit, JobLineTypeId, Quantity, Outstanding, AuditNo
        ''' </remarks>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The stored integer id is converted to the TransactionType enum as it is loaded.
                LoadPropertyConvert(Of TransactionType, Integer)(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadPropertyConvert(Of TransactionType, Integer)(_ParentSourceTransactionTypeProperty, .GetInteger("ParentSourceTransactionTypeId"))
                ' Column and property names differ here: TransactionNumber comes from the
                ' Reference column, and Reference comes from ExternalReference.
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_ActualCostProperty, .GetBoolean("IsActualCost"))
                ' Credits make Total negative, for example Debit 0 and Credit 50 give -50.
                LoadProperty(_TotalProperty, (.GetDecimal("Debit") - .GetDecimal("Credit")))
                LoadProperty(_AccountTypeIdProperty, .GetEnum(Of JobLineType)("JobLineTypeId"))
                ' Decimal division by a zero Quantity would throw. On such rows Outstanding is
                ' skipped and keeps its default value.
                If (.GetDecimal("Quantity") <> 0) Then
                    ' Unit value times outstanding quantity, rounded to the currency's decimal
                    ' count with midpoints away from zero. For example, Debit 120, Credit 20,
                    ' Quantity 4 and Outstanding 3 give (100 / 4) * 3 = 75. Debit 10, Quantity 3
                    ' and Outstanding 1 give 3.333..., which becomes 3.33 with two decimals.
                    LoadProperty(_OutstandingProperty, Math.Round(((((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity")) * .GetDecimal("Outstanding"))), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
                End If

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            End With
        End Sub

#End Region

    End Class

End Namespace
