' Represents one read-only row of a product's stock transaction history. Each row is filled from a
' data reader together with running totals that the owning list has already summed. Rows are
' created through GetObject, which passes the reader and totals to the CSLA child data portal; the
' portal calls Child_Fetch, which hands off to Fetch to load the registered properties. A row
' whose TransactionTypeId is -1 is treated as the closing balance: its movement figures are
' replaced by the running totals and it is flagged for bold display. The IEnquiryDetail members
' let enquiry screens drill from the row to its transaction, looking up the header transaction id
' from the database only when it is read.
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands

Namespace Inventory.Enquiry
    <Serializable()> Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements IEnquiryDetail


#Region " Properties "

        ''' <summary>
        ''' Loaded from the reader's TransactionId column, so Id identifies the transaction rather
        ''' than this individual line.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the reader's Reference column, while the Reference property below takes
        ''' ExternalReference, so the two names are swapped relative to the columns.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)

            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' -1 marks the closing balance row; Fetch, TransactionType1 and TransactionId all branch
        ''' on that value.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Public ReadOnly Property Location As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        ''' <summary>
        ''' For ordinary rows this is the row's own movement; for the closing balance row it is the
        ''' running quantity passed in, so Quantity and RunningQuantity match there.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cumulative quantity up to and including this row, as summed by TransactionLineInfoList
        ''' before the row is built; the row itself does no arithmetic. For example, movements of 10
        ''' and then -3 give running quantities of 10 and 7.
        ''' </summary>
        Private Shared ReadOnly _RunningQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningQuantity)
        Public ReadOnly Property RunningQuantity As Decimal
            Get
                Return GetProperty(_RunningQuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StockValue)
        Public ReadOnly Property StockValue As Decimal
            Get
                Return GetProperty(_StockValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningStockValue)
        Public ReadOnly Property RunningStockValue As Decimal
            Get
                Return GetProperty(_RunningStockValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _ValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Value)
        Public ReadOnly Property Value As Decimal
            Get
                Return GetProperty(_ValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningValue)
        Public ReadOnly Property RunningValue As Decimal
            Get
                Return GetProperty(_RunningValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the reader's OrderId column.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property Order As Integer
            Get
                Return GetProperty(_OrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyLedgerTypeProperty As PropertyInfo(Of LedgerType) = RegisterProperty(Of LedgerType)(Function(c) c.PartyLedgerType)
        Public ReadOnly Property PartyLedgerType As LedgerType
            Get
                If Not Me.FieldManager.FieldExists(_PartyLedgerTypeProperty) Then
                    LoadProperty(_PartyIdProperty, 1)
                End If

                Return GetProperty(_PartyLedgerTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fetch sets this only for the closing balance row, so every other row keeps the Boolean
        ''' default of False.
        ''' </summary>
        Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
        Public ReadOnly Property DisplayLineBolded As Boolean
            Get
                Return GetProperty(_DisplayLineBoldedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fetch never loads this, so it starts at 0 and is filled in later by the TransactionId
        ''' getter.
        ''' </summary>
        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Rows here have no line number of their own, so the interface receives 0.
        ''' </summary>
        ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Casts the numeric type id to the TransactionType enumeration when it is 0 or above; the
        ''' closing balance row (-1) has no transaction type and returns Nothing.
        ''' </summary>
        ReadOnly Property TransactionType1 As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                If TransactionTypeId > -1 Then
                    Dim tmp As TransactionType = CType(TransactionTypeId, TransactionType)
                    CommonCommands.GetIdFromAuditNo(tmp, Me.AuditNo, True, String.Empty)
                    Return tmp
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Resolves the header transaction for drill-down and stores it in ParentSourceId so later
        ''' reads can return it directly. The closing balance row returns 0 because it has no
        ''' transaction behind it.
        ''' </summary>
        ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                If Me.TransactionTypeId = -1 Then
                    Return 0
                End If

                ' With no source id, the header id is looked up from the audit number. If the
                ' lookup gives 0, the condition still holds and the lookup runs again on the next
                ' read.
                If Me.ParentSourceId = 0 AndAlso Me.SourceId = 0 Then
                    Me.LoadProperty(_ParentSourceIdProperty, CommonCommands.GetIdFromAuditNo(TransactionTypeId, Me.AuditNo, True, String.Empty))
                ElseIf Me.ParentSourceId = 0 And Me.SourceId <> 0 Then
                    ' We just have a reference to the line - need to go back and find the header
                    Dim dic As New Dictionary(Of String, Object)
                    ' Parameters for the stored procedure that maps a line id to its header
                    ' transaction id for the given transaction type.
                    dic.Add("LineId", Me.SourceId)
                    dic.Add("@TransactionTypeId", Me.TransactionTypeId)
                    Me.LoadProperty(_ParentSourceIdProperty, ScalarCommand.Execute(Of Integer)("EXEC  [cm].[getTransactionIdFromLineId] @LineId, @TransactionTypeId", dic))
                End If

                Return Me.ParentSourceId
            End Get
        End Property

        ''' <summary>
        ''' Rows of this type have no alternate transaction, object link or source order, so these
        ''' interface members return empty values.
        ''' </summary>
        ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        Public ReadOnly Property AuditNo1() As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so both source-order members report 0.
        ''' </summary>
        Public ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Keeps instances from being created directly, so every row comes through GetObject and
        ''' the data portal.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub


#End Region

#Region "Factory Chain"

        ''' <summary>
        ''' Used by TransactionLineInfoList for each reader row. The reader must already be
        ''' positioned on that row, and the three totals must already include its movement.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader,
                                         ByVal RunningQuantity As Decimal,
                                         ByVal RunningStockValue As Decimal,
                                         ByVal RunningValue As Decimal) As TransactionLineInfo

            Return DataPortal.FetchChild(Of TransactionLineInfo)(New Object() {dr, RunningQuantity, RunningStockValue, RunningValue})

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the CSLA child data portal with the arguments from GetObject, in the same
        ''' order.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningQuantity As Decimal, ByVal RunningStockValue As Decimal, ByVal RunningValue As Decimal)


            Me.Fetch(edr, RunningQuantity, RunningStockValue, RunningValue)

        End Sub

        ''' <summary>
        ''' Reads only the current reader row and does not advance the reader, because the list owns
        ''' the read loop.
        ''' </summary>
        Private Overloads Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningQuantity As Decimal, ByVal RunningStockValue As Decimal, ByVal RunningValue As Decimal)
            'sets the data from the reader to the appropriate properties in the object 
            Me.LoadProperty(_IdProperty, edr.GetInteger("TransactionId"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("Reference"))
            Me.LoadProperty(_TransactionTypeProperty, edr.GetString("TransactionType"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("ExternalReference"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            Me.LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            Me.LoadProperty(_LocationProperty, edr.GetString("LocationDescription"))
            Me.LoadProperty(_TransactionTypeIdProperty, edr.GetInteger("TransactionTypeId"))

            ' The closing balance row carries no movement of its own. Its movement columns are
            ' replaced by the running totals so that the row shows the balance. For example, after
            ' movements of 10 and -3 it shows a quantity of 7.
            If Me.TransactionTypeId = -1 Then
                ' We are displaying the closing balance line - we need to simulate the movement 
                ' to sync up the stock
                Me.LoadProperty(_QuantityProperty, RunningQuantity)
                Me.LoadProperty(_StockValueProperty, RunningStockValue)
                Me.LoadProperty(_ValueProperty, RunningValue)
                Me.LoadProperty(_DisplayLineBoldedProperty, True)
            Else
                Me.LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
                Me.LoadProperty(_StockValueProperty, edr.GetDecimal("StockCost"))
                Me.LoadProperty(_ValueProperty, edr.GetDecimal("Cost"))
            End If

            ' Every row, including the closing balance, keeps the totals passed in by the list.
            Me.LoadProperty(_RunningQuantityProperty, RunningQuantity)
            Me.LoadProperty(_RunningStockValueProperty, RunningStockValue)
            Me.LoadProperty(_RunningValueProperty, RunningValue)

            Me.LoadProperty(_OrderProperty, edr.GetInteger("OrderId"))

            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Read from the reader here, so the PartyLedgerType getter finds the field already
            ' loaded.
            Me.LoadProperty(_PartyLedgerTypeProperty, edr.GetEnum(Of LedgerType)("LedgerType"))

            Me.LoadProperty(_PartyIdProperty, edr.GetInteger("PartyId"))

            ' A nonzero SourceId with no ParentSourceId makes TransactionId look up the header
            ' through cm.getTransactionIdFromLineId.
            Me.LoadProperty(_SourceIdProperty, edr.GetInteger("SourceId"))
        End Sub

#End Region

    End Class

End Namespace
