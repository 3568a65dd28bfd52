' Represents one posted journal line for an account as a read-only item, loaded from a single row
' of the journal query run by JournalLineInfoList. GetObject hands the reader to the data portal,
' whose Child_Fetch first stamps the transaction type as Journal and then copies the row's columns
' into registered properties. The line is exposed as a transaction line viewer item and, through
' private explicit members, as an enquiry detail. The enquiry view reports no related object, even
' though the line itself records its object type as Account.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Custom.Attributes
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' The Journal Line
    ''' </summary>
    <Serializable>
    Public Class JournalLineInfo : Inherits CalvefenReadOnlyBase(Of JournalLineInfo) : Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Business Properties & Methods "
        ''' <summary>
        ''' The Journal Line Id
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                ' Overrides the base Id, serves as the viewer's TransactionLineId, and is filled
                ' from the JournalLineId column.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' PropertyInfo fields are registered once per type; Child_Fetch writes them with
        ''' LoadProperty and the getters read them with GetProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The header transaction Id
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                ' Holds the journal header id, read from the JournalId column;
                ' IEnquiryDetail.TransactionId also returns this value.
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)

        ''' <summary>
        ''' The Account Id
        ''' </summary>
        Public ReadOnly Property AccountId As Integer
            Get
                ' The list query only returns lines whose AccountId matches the requested account,
                ' so within one list this value is the same for every item.
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)

        ''' <summary>
        ''' The Transaction Type
        ''' </summary>
        Public ReadOnly Property TransactionType As Vision.Platform.Core.Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' Never read from the row: Child_Fetch always sets it to Journal, so every item
                ' reports that type, and TransactionTypeName is derived from it.
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)

        ''' <summary>
        ''' The Journal Number
        ''' </summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                ' Filled from the JournalNumber column.
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        ''' <summary>
        ''' The Transaction Date
        ''' </summary>
        Public ReadOnly Property TransactionDate As Date
            Get
                ' The line date is the column the list filters on, with both the start and end
                ' bounds inclusive.
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        ''' <summary>
        ''' The Account Type
        ''' </summary>
        Public ReadOnly Property AccountType As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)

        ''' <summary>
        ''' The Line Number
        ''' </summary>
        Public ReadOnly Property LineNumber As Integer
            Get
                ' Read from the LineNo column and handed unchanged to IEnquiryDetail.LineNumber.
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)

        ''' <summary>
        ''' The Line Description
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                ' This is the line-level description; the header's description is exposed
                ' separately as JournalDescription.
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' The Description of Journal (Header level)
        ''' </summary>
        Public ReadOnly Property JournalDescription As String
            Get
                ' Filled from the JournalDescription alias that the list query gives to the
                ' header's Description column, so the line and header descriptions arrive under
                ' different names.
                Return GetProperty(_JournalDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalDescription)

        ''' <summary>
        ''' ColumnName: CreatedBy
        ''' </summary>
        Public ReadOnly Property CreatedBy As String
            Get
                ' Audit values are copied from the row's CreatedBy, CreatedOn, LastModifiedBy and
                ' LastModifiedOn columns.
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

        ''' <summary>
        ''' ColumnName: CreatedOn
        ''' </summary>
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

        ''' <summary>
        ''' ColumnName: LastModifiedBy
        ''' </summary>
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        ''' <summary>
        ''' ColumnName: LastModifiedOn
        ''' </summary>
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)

        ''' <summary>
        ''' The Project Id
        ''' </summary>
        Public ReadOnly Property Project As Integer
            Get
                ' Despite the name, this holds the numeric ProjectId; the text values live in
                ' ProjectCode and ProjectDescription.
                Return GetProperty(_ProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)

        ''' <summary>
        ''' The Reference Number
        ''' </summary>
        Public ReadOnly Property Reference As String
            Get
                ' Loaded from the Reference column; no other member of this class uses it.
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        ''' <summary>
        ''' The Type Name
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Computed on each read from the enum name through ToFriendlyName; because the
                ' type is fixed to Journal, it always yields the friendly form of Journal.
                Return Me.TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        ''' <summary>
        ''' The audit number
        ''' </summary>
        Public ReadOnly Property AuditNo As String
            Get
                ' Read from the AuditNo column and, unlike in the saved-line class, passed through
                ' to IEnquiryDetail.AuditNo.
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)


        ''' <summary>
        ''' ColumnName: AnalysisCodeId
        ''' </summary>
        Public ReadOnly Property AnalysisCode As Integer
            Get
                ' Holds the numeric AnalysisCodeId, not a code; the text code is AnalysisCodeCode.
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)

        ''' <summary>
        ''' ColumnName: AnalysisCodeCode
        ''' </summary>
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                ' Text code of the analysis code, read from the AnalysisCodeCode column.
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)

        ''' <summary>
        ''' ColumnName: AnalysisCodeDescription
        ''' </summary>
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)

        ''' <summary>
        ''' ColumnName: ProjectCode
        ''' </summary>
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)

        ''' <summary>
        ''' ColumnName: ProjectDescription
        ''' </summary>
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)

        ''' <summary>
        ''' The Line Notes
        ''' </summary>
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' The Object Type
        ''' </summary>
        Private ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                ' Private, and set to Account for every line by Child_Fetch; it is not what the
                ' enquiry detail reports, which is None.
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' ColumnName: Debit
        ''' </summary>
        Public ReadOnly Property Debit As Decimal
            Get
                ' Debit and Credit are separate columns rather than one combined amount, and both
                ' are read as non-nullable decimals.
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

        ''' <summary>
        ''' ColumnName: Credit
        ''' </summary>
        Public ReadOnly Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

        ''' <summary>
        ''' If the transaction has a document
        ''' </summary>
        Public ReadOnly Property HasDocument As Boolean
            Get
                ' Taken from the HasDocument column of the joined row.
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer)

#End Region

#Region " ITransactionLineViewer "

        ''' <summary>
        ''' Explicit, private IEnquiryDetail members, reachable only through the interface; values
        ''' this class has no source for come back as fixed defaults.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the always-Journal type to a nullable value, so it is never Nothing here.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Returns the journal header id held in TransactionId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Journal lines have no alternate transaction: the id is 0 here and the type below is
        ''' Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' An object id of 0 and, below, a type of None tell the enquiry that no related object is
        ''' linked, whatever the private ObjectType holds.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' Passes the row's audit number through; the saved-line class returns an empty string here
        ''' instead.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' No source order is carried, so both order ids read as 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Constructor "
        ''' <summary>
        ''' Constructs a <see cref="JournalLineInfo" /> object.
        ''' </summary>
        Protected Sub New()
            ' New View Info
        End Sub

#End Region

#Region " Data Access Portal "
        ''' <summary>
        ''' Called once per row by JournalLineInfoList; the reader must already be on the row to
        ''' copy.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JournalLineInfo
            Return DataPortal.FetchChild(Of JournalLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Copies the reader's current row without advancing it. Each name read here must match a
        ''' column of the list's SELECT, which returns all line and header columns plus the
        ''' JournalDescription alias.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' The transaction type is fixed here rather than read from the row, so every line
            ' reports Journal.
            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.Journal)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JournalLineId"))
                ' AccountId is loaded from the row even though the query has already filtered on
                ' it.
                LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' Analysis and project ids are kept alongside their code and description strings.
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                ' Both sides are loaded as given, even when one is zero; nothing here nets them.
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
                ' The header id and number come from the JournalId and JournalNumber columns.
                LoadProperty(_TransactionIdProperty, .GetInteger("JournalId"))
                LoadProperty(_TransactionNumberProperty, .GetString("JournalNumber"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' The object type is a constant, not a column.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

End Namespace
