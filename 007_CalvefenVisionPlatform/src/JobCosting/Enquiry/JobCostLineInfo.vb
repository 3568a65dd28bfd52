' Represents one job cost transaction line as a read-only child object filled from a row of a data
' reader. Child_Fetch, reached through GetObject, copies the row's columns into registered
' properties. It also derives Outstanding from the row's cost, quantity and outstanding quantity.
' The public properties serve the transaction line viewer interface, while private explicit
' members answer the enquiry detail interface. Those members map the line to its own transaction,
' to AccountId as the object id, and to an object type chosen from the line type. The alternate
' transaction and source order members return fixed empty values.
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports sg = Calvefen.Vision.Platform.General
Imports sc = Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class JobCostLineInfo
        Inherits CalvefenReadOnlyBase(Of JobCostLineInfo)
        Implements ITransactionLineViewerInfo, Core.IEnquiryDetail

#Region " Business Methods "

        Private Shared ReadOnly _idProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Doubles as the viewer's transaction line id. Child_Fetch fills it from the same SourceId
        ''' column as TransactionId, so the two hold the same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_idProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobId)
        Public ReadOnly Property JobId() As Integer
            Get
                Return GetProperty(_JobIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the row's Reference column, whereas the Reference property is filled from
        ''' ExternalReference.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' A zero quantity makes Child_Fetch skip the Outstanding calculation, since it divides by
        ''' this value.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a direct column copy. Child_Fetch computes it as a rounded amount from the
        ''' outstanding quantity and leaves it unloaded when Quantity is zero.
        ''' </summary>
        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

        Private Shared ReadOnly _EstimatedChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedCharge)
        Public ReadOnly Property EstimatedCharge() As Decimal
            Get
                Return GetProperty(_EstimatedChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreCode)
        Public ReadOnly Property CostCentreCode() As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreDescription)
        Public ReadOnly Property CostCentreDescription() As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageCode)
        Public ReadOnly Property StageCode() As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageDescription)
        Public ReadOnly Property StageDescription() As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryCode)
        Public ReadOnly Property CostCategoryCode() As String
            Get
                Return GetProperty(_CostCategoryCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryDescription)
        Public ReadOnly Property CostCategoryDescription() As String
            Get
                Return GetProperty(_CostCategoryDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Also reported to enquiries through EnquiryTransactionType and shown by name through
        ''' TransactionTypeName.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Core.Enumerations.TransactionType) = RegisterProperty(Of Core.Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As Core.Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _batchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNo)
        Public ReadOnly Property BatchNo() As Integer
            Get
                Return GetProperty(_batchNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _sequenceNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SequenceNo)
        Public ReadOnly Property SequenceNo() As Integer
            Get
                Return GetProperty(_sequenceNoProperty)
            End Get
        End Property


        ''' <summary>
        ''' Implemented directly as a public member, so the enquiry interface and callers of this
        ''' class read the same value.
        ''' </summary>
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the row's JobLineTypeId rather than an account id. ObjectType uses it to decide
        ''' what kind of object AccountId refers to.
        ''' </summary>
        Private Shared ReadOnly _accountTypeIdProperty As PropertyInfo(Of Core.Enumerations.JobLineType) = RegisterProperty(Of Core.Enumerations.JobLineType)(Function(c) c.AccountTypeId)
        Public ReadOnly Property AccountTypeId() As Core.Enumerations.JobLineType
            Get
                Return GetProperty(_accountTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _accountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        Public ReadOnly Property AccountId() As Integer
            Get
                Return GetProperty(_accountIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _accountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_accountCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides being displayed, Cost is divided by Quantity in Child_Fetch to price the
        ''' outstanding quantity.
        ''' </summary>
        Private Shared ReadOnly _costProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public ReadOnly Property Cost() As Decimal
            Get
                Return GetProperty(_costProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_notesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Declared Protected, so derived classes can also read or load the line number field.
        ''' </summary>
        Protected Shared ReadOnly _lineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)

        ''' <summary>
        ''' The enum member's name passed through the ToFriendlyName extension for display.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer
            Get
                Return GetProperty(_lineNoProperty)
            End Get
        End Property

#End Region

#Region " PortalCode "


        ''' <summary>
        ''' The enquiry detail members are Private explicit implementations, so they are reachable
        ''' only through the Core.IEnquiryDetail interface.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return LineNo
            End Get
        End Property

        ''' <summary>
        ''' Wraps the non-nullable TransactionType in the interface's nullable type, so for this
        ''' class the value is never Nothing.
        ''' </summary>
        Private ReadOnly Property EnquiryTransactionType() As Core.Enumerations.TransactionType? Implements Core.IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Points the enquiry at this line's own transaction, the same SourceId value as Id.
        ''' </summary>
        Private ReadOnly Property EnquiryTransactionId() As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction is given: the type is Nothing here and the id below is 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Core.Enumerations.TransactionType? Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Uses AccountId for every line type, including LB lines whose ObjectType is None.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return AccountId
            End Get
        End Property

        ''' <summary>
        ''' GL and CB lines point to an account, IC and CR lines to a product, and LB lines to no
        ''' object. Any other line type matches no case, and the getter ends without a Return,
        ''' giving the enum's default value.
        ''' </summary>
        Private ReadOnly Property ObjectType() As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Select Case GetProperty(_accountTypeIdProperty)
                    Case Core.Enumerations.JobLineType.GL, Core.Enumerations.JobLineType.CB
                        Return Core.Enumerations.ObjectType.Account
                    Case Core.Enumerations.JobLineType.LB
                        Return Core.Enumerations.ObjectType.None
                    Case Core.Enumerations.JobLineType.IC, Core.Enumerations.JobLineType.CR
                        Return Core.Enumerations.ObjectType.Product
                End Select
            End Get
        End Property

        ''' <summary>
        ''' This class reports no source order, so both source order members return 0.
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

        ''' <summary>
        ''' Protected, so derived classes can construct instances; other code in the assembly gets
        ''' them through GetObject.
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Reads the reader's current row without advancing it; the list's loop owns the Read
        ''' calls.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As JobCostLineInfo
            Return DataPortal.FetchChild(Of JobCostLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Runs when the data portal handles FetchChild. It reads each value by column name from
        ''' the current row. Each LoadProperty bypasses authorization and rules, which is how the
        ''' read-only properties get set.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
            LoadProperty(_idProperty, edr.GetInteger("SourceId"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("SourceId"))
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of Core.Enumerations.TransactionType)("TransactionTypeId"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_JobIdProperty, edr.GetInteger("JobId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("Reference"))
            LoadProperty(_ReferenceProperty, edr.GetString("ExternalReference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_EstimatedChargeProperty, edr.GetDecimal("EstimatedCharge"))
            LoadProperty(_CostCentreCodeProperty, edr.GetString("CostCentreCode"))
            LoadProperty(_CostCentreDescriptionProperty, edr.GetString("CostCentreDescription"))
            LoadProperty(_StageCodeProperty, edr.GetString("StageCode"))
            LoadProperty(_StageDescriptionProperty, edr.GetString("StageDescription"))
            LoadProperty(_CostCategoryCodeProperty, edr.GetString("CostCategoryCode"))
            LoadProperty(_CostCategoryDescriptionProperty, edr.GetString("CostCategoryDescription"))
            LoadProperty(_AccountTypeIdProperty, edr.GetEnum(Of Core.Enumerations.JobLineType)("JobLineTypeId"))
            LoadProperty(_AccountIdProperty, edr.GetInteger("AccountId"))
            LoadProperty(_AccountCodeProperty, edr.GetString("AccountCode"))
            LoadProperty(_AccountDescriptionProperty, edr.GetString("AccountDescription"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            LoadProperty(_BatchNoProperty, edr.GetInteger("BatchNo"))
            LoadProperty(_SequenceNoProperty, edr.GetInteger("SequenceNo"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LineNoProperty, edr.GetInteger("LineNo"))
            ' Cost and Quantity are loaded above because this step reads them through their
            ' properties. When Quantity is zero the division is skipped, and Outstanding keeps its
            ' default.
            If Not Me.Quantity = 0 Then
                ' Unit cost times the outstanding quantity, rounded to the currency's Decimals
                ' setting with midpoints away from zero. For example, Cost 10, Quantity 3 and
                ' Outstanding 1 give 3.333…, which rounds to 3.33 with two decimals. A raw result
                ' of 2.345 would round to 2.35.
                LoadProperty(_OutstandingProperty, Math.Round((Cost / Quantity) * edr.GetDecimal("Outstanding"), sc.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End If
        End Sub

#End Region

    End Class

End Namespace
