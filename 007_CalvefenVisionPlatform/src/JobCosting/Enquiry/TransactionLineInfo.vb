' Holds one read-only line of a job-costing transaction enquiry, filled from the current row of a
' data reader and exposed both through public properties and through the IEnquiryDetail interface.
' A list loader calls GetObject once per row and passes in running charge, cost and cost-offset
' totals it has already accumulated; the data portal then routes those values through Child_Fetch
' to Fetch, which copies the row's columns and those totals into the registered properties. Rows
' whose transaction type column is null keep zero amounts and are shown bolded. Several values are
' derived in getters rather than stored, and the interface members give a view that differs in
' places from the public properties.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Report.Framework
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Csla

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Serializable so the CSLA data portal can move the object between tiers; it is read-only, so
    ''' every value comes from Fetch and none can be set afterwards.
    ''' </summary>
    <Serializable()> _
    Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements IEnquiryDetail

#Region " Business Methods "
        ''' <summary>
        ''' Each registered PropertyInfo is the backing store for one property; Fetch fills it with
        ''' LoadProperty and the getter reads it back with GetProperty. Id holds the TransactionId
        ''' column.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber is loaded from the reader's Reference column, while the Reference
        ''' property below is loaded from ExternalReference, so the two names do not match their
        ''' columns.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(Of String)(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(Of String)(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(Of DateTime)(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType As String
            Get
                Return GetProperty(Of String)(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing when the row's TransactionTypeId column is DBNull; that null both
        ''' suppresses loading of the amounts in Fetch and makes DisplayLineBolded true.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Nullable(Of TransactionType)) = RegisterProperty(Of Nullable(Of TransactionType))(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId As Nullable(Of TransactionType)
            Get
                Return GetProperty(Of Nullable(Of TransactionType))(_TransactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Charge, Cost and CostOffset are loaded only when the row has a transaction type, so a
        ''' row without one reports zero for all three.
        ''' </summary>
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(Of Decimal)(_ChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The running figures are not read from the row; they are whatever the caller of GetObject
        ''' passed in, so their correctness depends on the order in which the caller accumulates
        ''' rows.
        ''' </summary>
        Private Shared ReadOnly _RunningChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCharge)
        Public ReadOnly Property RunningCharge As Decimal
            Get
                Return GetProperty(Of Decimal)(_RunningChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public ReadOnly Property Cost As Decimal
            Get
                Return GetProperty(Of Decimal)(_CostProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCost)
        Public ReadOnly Property RunningCost As Decimal
            Get
                Return GetProperty(Of Decimal)(_RunningCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostOffset)
        Public ReadOnly Property CostOffset As Decimal
            Get
                Return GetProperty(Of Decimal)(_CostOffsetProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningCostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCostOffset)
        Public ReadOnly Property RunningCostOffset As Decimal
            Get
                Return GetProperty(Of Decimal)(_RunningCostOffsetProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from the two running totals and not stored; for example running
        ''' charge 500 and running cost 320 give 180. RunningCostOffset plays no part in it.
        ''' </summary>
        Public ReadOnly Property RunningTotal As Decimal
            Get
                Return Me.RunningCharge - Me.RunningCost
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the OrderId column.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property Order As Integer
            Get
                Return GetProperty(Of Integer)(_OrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(Of String)(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(Of Integer)(_PartyIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(Of String)(_PartyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyDescription)
        Public ReadOnly Property PartyDescription As String
            Get
                Return GetProperty(Of String)(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the LedgerType column and used by the ObjectType getter to choose what kind
        ''' of party the line refers to.
        ''' </summary>
        Protected Shared ReadOnly _PartyLedgerTypeProperty As PropertyInfo(Of LedgerType) = RegisterProperty(Of LedgerType)(Function(c) c.PartyLedgerType)
        Public ReadOnly Property PartyLedgerType As LedgerType
            Get
                Return GetProperty(Of LedgerType)(_PartyLedgerTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId As Integer
            Get
                Return GetProperty(Of Integer)(_SourceIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Public ReadOnly Property ObjectId As Integer
            Get
                Return GetProperty(Of Integer)(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived from the party ledger type each time it is read rather than from its own
        ''' registered value: general ledger maps to Account, creditor ledger to Supplier and debtor
        ''' ledger to Customer.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Select Case GetProperty(Of LedgerType)(_PartyLedgerTypeProperty)
                    Case LedgerType.GeneralLedger
                        Return ObjectType.Account
                    Case LedgerType.CreditorLedger
                        Return ObjectType.Supplier
                    Case LedgerType.DebtorLedger
                        Return ObjectType.Customer
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Derived, not loaded: true exactly when TransactionTypeId has no value, which is also
        ''' when Charge, Cost and CostOffset were left at zero.
        ''' </summary>
        Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
        Public ReadOnly Property DisplayLineBolded As Boolean
            Get
                Return Not Me.TransactionTypeId.HasValue
            End Get
        End Property

        Protected Shared ReadOnly _ParentSourceTransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentSourceTransactionType)
        Public ReadOnly Property ParentSourceTransactionType As String
            Get
                Return GetProperty(Of String)(_ParentSourceTransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The parent source type and id feed the interface's AlternateTransactionType and
        ''' AlternateTransactionId members.
        ''' </summary>
        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of Nullable(Of TransactionType)) = RegisterProperty(Of Nullable(Of TransactionType))(Function(c) c.ParentSourceTransactionTypeId)
        Public ReadOnly Property ParentSourceTransactionTypeId As Nullable(Of TransactionType)
            Get
                Return GetProperty(Of Nullable(Of TransactionType))(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceIdIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId As Integer
            Get
                Return GetProperty(Of Integer)(_ParentSourceIdIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations, so they are reachable
        ''' only through an IEnquiryDetail reference; LineNumber is 0 for every line.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Through the interface the transaction type is TransactionTypeId, so it is Nothing for
        ''' the bolded lines.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionTypeId
            End Get
        End Property

        ''' <summary>
        ''' Through the interface TransactionId returns SourceId, not Id, so interface callers get
        ''' the SourceId column rather than the TransactionId column.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.SourceId
            End Get
        End Property

        ''' <summary>
        ''' The alternate pair is the parent source's type and id; the type is Nothing when the
        ''' parent type column was null.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Me.ParentSourceTransactionTypeId
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Me.ParentSourceId
            End Get
        End Property

        ''' <summary>
        ''' Through the interface ObjectId is 0 and ObjectType is None, whereas the public
        ''' ObjectType is derived from the ledger type, so the answer depends on which reference a
        ''' caller holds.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Both order identifiers are 0 through the interface for every line.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Protected so outside code cannot construct a line directly; the data portal creates
        ''' instances, and other code in the assembly goes through GetObject.
        ''' </summary>
        Protected Sub New()
            ' just inhibit
        End Sub

        ''' <summary>
        ''' Called once for each reader row by the owning list, which passes the running totals
        ''' including this row. FetchChild creates the instance, marks it as a child and invokes
        ''' Child_Fetch with the same four arguments.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal) As TransactionLineInfo
            Return DataPortal.FetchChild(Of TransactionLineInfo)(dr, RunningCharge, RunningCost, RunningCostOffset)
        End Function

        ''' <summary>
        ''' Data portal entry point for a child fetch; it hands its arguments straight to Fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal)
            Me.Fetch(edr, RunningCharge, RunningCost, RunningCostOffset)
        End Sub

        ''' <summary>
        ''' Reads the row the reader is currently positioned on, so the caller must have advanced it
        ''' first; every named column must be present in the result set.
        ''' </summary>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                Me.LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                ' Checked before reading so that a DBNull type leaves the property as Nothing,
                ' which later steps and DisplayLineBolded rely on.
                If Not .IsDBNull("TransactionTypeId") Then
                    Me.LoadProperty(_TransactionTypeIdProperty, .GetNullableEnum(Of TransactionType)("TransactionTypeId"))
                End If
                Me.LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                ' Depends on the TransactionTypeId load above having run first; rows without a
                ' type skip the amount columns entirely.
                If Me.TransactionTypeId.HasValue Then
                    Me.LoadProperty(_CostProperty, .GetDecimal("Cost"))
                    Me.LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                    Me.LoadProperty(_CostOffsetProperty, .GetDecimal("CostOffset"))
                End If
                ' Stored exactly as passed; Fetch does no arithmetic on the running totals.
                Me.LoadProperty(_RunningChargeProperty, RunningCharge)
                Me.LoadProperty(_RunningCostProperty, RunningCost)
                Me.LoadProperty(_RunningCostOffsetProperty, RunningCostOffset)
                Me.LoadProperty(_OrderProperty, .GetInteger("OrderId"))
                Me.LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' Must be loaded for the ObjectType getter to return one of its three mapped
                ' values.
                Me.LoadProperty(_PartyLedgerTypeProperty, .GetEnum(Of LedgerType)("LedgerType"))
                Me.LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
                Me.LoadProperty(_PartyDescriptionProperty, .GetString("PartyName"))
                Me.LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))

                ' Same null handling as the transaction type: a missing parent type leaves
                ' AlternateTransactionType and ParentSourceTransactionType as Nothing. The parent
                ' type's name is made from its id.
                If Not .IsDBNull("ParentSourceTransactionTypeId") Then
                    Me.LoadProperty(_ParentSourceTransactionTypeIdProperty, .GetNullableEnum(Of TransactionType)("ParentSourceTransactionTypeId"))
                    Me.LoadProperty(_ParentSourceTransactionTypeProperty, Extensions.StringExtensions.ToFriendlyName(Me.ParentSourceTransactionTypeId.ToString))
                End If
                ' Loaded outside the null guard, so the parent source id is read whether or not
                ' the parent type column is null.
                Me.LoadProperty(_ParentSourceIdIdProperty, .GetInteger("ParentSourceId"))
            End With
        End Sub

#End Region

    End Class

End Namespace
