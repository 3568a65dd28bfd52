' Represents one read-only line of a fixed asset transaction enquiry, filled from a single data
' reader row. GetObject sends the reader and a running total computed by the caller through the
' CSLA child data portal to Child_Fetch, which delegates to Fetch to copy the columns into
' registered properties. Rows whose TransactionTypeId is -1 are kept as display lines: they have
' no debit or credit, are shown bolded, and give no drill-down id. The private IEnquiryDetail
' members let enquiry screens reach the source transaction by resolving the audit number against
' the transaction type; the members this line holds no data for return fixed zero or None values.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements IEnquiryDetail

#Region " Business Properties "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As TransactionLineInfo) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As TransactionLineInfo) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Kept as the raw integer so that -1 can flag a display line; the IEnquiryDetail members
        ''' cast it to the TransactionType enumeration only after excluding -1.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As TransactionLineInfo) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the row's TransactionType text column, separate from the numeric
        ''' TransactionTypeId.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As TransactionLineInfo) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return CDec(GetProperty(_DebitProperty))
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As TransactionLineInfo) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return CDec(GetProperty(_CreditProperty))
            End Get
        End Property

        ''' <summary>
        ''' Not read from the row; it holds whatever total the caller passed to GetObject.
        ''' </summary>
        Private Shared ReadOnly _RunningTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As TransactionLineInfo) c.RunningTotal)
        Public ReadOnly Property RunningTotal() As Decimal
            Get
                Return CDec(GetProperty(_RunningTotalProperty))
            End Get
        End Property

        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As TransactionLineInfo) c.Order)
        Public ReadOnly Property Order() As Integer
            Get
                Return CInt(GetProperty(_OrderProperty))
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As TransactionLineInfo) c.SourceId)
        Public ReadOnly Property SourceId() As Integer
            Get
                Return CInt(GetProperty(_SourceIdProperty))
            End Get
        End Property


        Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.DepreciationBook)
        Public ReadOnly Property DepreciationBook() As String
            Get
                Return GetProperty(_DepreciationBookProperty)
            End Get
        End Property
        Private Shared ReadOnly _MethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As TransactionLineInfo) c.Method)
        Public ReadOnly Property Method() As String
            Get
                Return GetProperty(_MethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to True only for rows with TransactionTypeId -1; every other row keeps the Boolean
        ''' default of False.
        ''' </summary>
        Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As TransactionLineInfo) c.DisplayLineBolded)
        Public ReadOnly Property DisplayLineBolded() As Boolean
            Get
                Return CBool(GetProperty(_DisplayLineBoldedProperty))
            End Get
        End Property

        ''' <summary>
        ''' Implemented privately, so these members can be reached only through an IEnquiryDetail
        ''' reference; a line has no line number of its own and reports 0.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property


        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of TransactionType) Implements Core.IEnquiryDetail.TransactionType
            Get
                ' Any negative id, not only -1, yields Nothing here, so callers see no transaction
                ' type for display lines.
                If Me.TransactionTypeId > -1 Then
                    Dim type As TransactionType = CType(TransactionTypeId, TransactionType)
                    CommonCommands.GetIdFromAuditNo(type, AuditNo, True, String.Empty)
                    Return type
                End If
                Return Nothing
            End Get
        End Property


        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                ' Display lines report 0 as their transaction id; for other rows the id is the
                ' result of CommonCommands.GetIdFromAuditNo for the cast type and this line's
                ' AuditNo.
                If Me.TransactionTypeId = -1 Then Return 0
                Dim type As TransactionType = CType(TransactionTypeId, TransactionType)
                Return CommonCommands.GetIdFromAuditNo(type, AuditNo, True, String.Empty)
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType() As System.Nullable(Of Enumerations.TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                ' Nothing converts to 0 for an Integer, so this always returns 0.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Lines are not tied to any object, so ObjectId is 0 and ObjectType is None.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectType() As Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' This class carries no source order, so both source order members return 0.
        ''' </summary>
        Private ReadOnly Property SourceOrderId() As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected rather than private so derived classes can construct it; the child data portal
        ''' also relies on it to create instances for FetchChild.
        ''' </summary>
        Protected Sub New()
            'constructor is marked protected so that it may be called from derived classes

        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader, ByVal RunningTotal As Decimal) As TransactionLineInfo

            ' The reader and the running total travel as one Object array, which the data portal
            ' matches to the two parameters of Child_Fetch; the reader must already be positioned
            ' on the row to load.
            Return DataPortal.FetchChild(Of TransactionLineInfo)(New Object() {dr, RunningTotal})

        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)
            ' Child_Fetch is the data portal's entry point and holds no logic of its own; all of
            ' the column mapping is in Fetch.
            Me.Fetch(edr, RunningTotal)
        End Sub

        Private Overloads Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' In this mapping, TransactionNumber comes from the Reference column, while
                ' Reference comes from ExternalReference.
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_MethodProperty, .GetString("FixedAssetPostingMethod"))
                ' DepreciationBook is one display string built from the book's code and
                ' description columns rather than from either column alone.
                LoadProperty(_DepreciationBookProperty, CommonCommands.FormatCodeAndDescription( _
                             .GetString("DepreciationBookCode"), .GetString("DepreciationBookDescription")))
                LoadProperty(_OrderProperty, .GetInteger("OrderId"))
                LoadProperty(_RunningTotalProperty, RunningTotal)
                ' This test reads the property loaded above, so TransactionTypeId must be loaded
                ' first. For example, a row with TransactionTypeId -1 gets a Debit and Credit of
                ' zero and DisplayLineBolded True without the Debit and Credit columns being read;
                ' a row with id 3 reads both amounts and stays unbolded.
                If TransactionTypeId = -1 Then
                    LoadProperty(_DebitProperty, Decimal.Zero)
                    LoadProperty(_CreditProperty, Decimal.Zero)
                    LoadProperty(_DisplayLineBoldedProperty, True)
                Else
                    LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                    LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                End If

            End With
        End Sub

#End Region

    End Class

End Namespace
