' Represents one read-only general ledger transaction line, filled from a single row of a data
' reader. The owning list calls GetObject for each row, and the data portal runs Child_Fetch to
' copy the columns into registered properties. The line also implements IEnquiryDetail and
' presents itself as pointing at its account: ObjectId gives the account id and ObjectType is
' always Account. The transaction type and audit number pass straight through, while the other
' members return zero or Nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class GeneralLedgerLineInfo
    Inherits CalvefenReadOnlyBase(Of GeneralLedgerLineInfo)
    Implements Core.IEnquiryDetail

#Region " Business Properties "

    ''' <summary>
    ''' Holds the row's TransactionId column, so lines of the same transaction can share this value.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As GeneralLedgerLineInfo) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c As GeneralLedgerLineInfo) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As GeneralLedgerLineInfo) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Protected Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As GeneralLedgerLineInfo) c.BatchNo)
    Public ReadOnly Property BatchNo() As Integer
      Get
        Return GetProperty(_BatchNoProperty)
      End Get
    End Property

    Protected Shared ReadOnly _SequenceNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As GeneralLedgerLineInfo) c.SequenceNo)
    Public ReadOnly Property SequenceNo() As Integer
      Get
        Return GetProperty(_SequenceNoProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.AuditNo)
    Public ReadOnly Property AuditNo() As String
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.Reference)
    Public ReadOnly Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.Description)
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    ''' <summary>
    ''' Debit and Credit are separate columns loaded as given; no netting or sign change is done
    ''' here.
    ''' </summary>
    Protected Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As GeneralLedgerLineInfo) c.Debit)
    Public ReadOnly Property Debit() As Decimal
      Get
        Return GetProperty(_DebitProperty)
      End Get
    End Property

    Protected Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As GeneralLedgerLineInfo) c.Credit)
    Public ReadOnly Property Credit() As Decimal
      Get
        Return GetProperty(_CreditProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As GeneralLedgerLineInfo) c.AccountId)
    Public ReadOnly Property AccountId() As Integer
      Get
        Return GetProperty(_AccountIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.AccountCode)
    Public ReadOnly Property AccountCode() As String
      Get
        Return GetProperty(_AccountCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As GeneralLedgerLineInfo) c.AccountDescription)
    Public ReadOnly Property AccountDescription() As String
      Get
        Return GetProperty(_AccountDescriptionProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer)

    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType)


    ''' <summary>
    ''' Built from the enum member's name run through the ToFriendlyName extension, so renaming a
    ''' TransactionType member changes the text shown.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName As String
      Get
        Return TransactionType.ToString.ToFriendlyName()
      End Get
    End Property

#End Region

#Region " IEnquiryDetail "


    ''' <summary>
    ''' Maps the enquiry object to the line's account, which matches ObjectType returning Account.
    ''' </summary>
    Private ReadOnly Property ObjectId As Integer Implements Core.IEnquiryDetail.ObjectId
      Get
        Return GetProperty(_AccountIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' This class has no line number, transaction id, alternate transaction or source order to
    ''' report, so those members return 0 or Nothing.
    ''' </summary>
    Private ReadOnly Property LineNumber As Integer Implements Core.IEnquiryDetail.LineNumber
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Widens the non-nullable TransactionType to the interface's nullable type; from this class it
    ''' never yields Nothing.
    ''' </summary>
    Private ReadOnly Property EnquiryTransactionType As System.Nullable(Of TransactionType) Implements Core.IEnquiryDetail.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Private ReadOnly Property TransactionId As Integer Implements Core.IEnquiryDetail.TransactionId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property AlternateTransactionType As System.Nullable(Of TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property AlternateTransactionId As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ObjectType As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
      Get
        Return Core.Enumerations.ObjectType.Account
      End Get
    End Property

    ''' <summary>
    ''' Implements the interface's AuditNo under a separate name beside the public AuditNo property;
    ''' both return the same stored value.
    ''' </summary>
    Private ReadOnly Property AuditNo1 As String Implements Core.IEnquiryDetail.AuditNo
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property

    Private ReadOnly Property SourceOrderId As Integer Implements Core.IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property SourceOrderLineId As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property

#End Region

    ''' <summary>
    ''' The constructor is Protected, so derived classes can call it; the data portal creates
    ''' instances through GetObject.
    ''' </summary>
    Protected Sub New()
      ' require use of factory methods.
    End Sub

    ''' <summary>
    ''' Expects the reader to be positioned on a row already; FetchChild creates the object and
    ''' calls Child_Fetch with that same reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As GeneralLedgerLineInfo
      Return DataPortal.FetchChild(Of GeneralLedgerLineInfo)(edr)
    End Function

    ''' <summary>
    ''' Columns are read by name, so the procedure's result must supply each of them;
    ''' TransactionTypeId is converted to the TransactionType enum through GetEnum.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, .GetInteger("TransactionId"))
        LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
        LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        ' The Reference column feeds TransactionNumber and ExternalReference feeds Reference, so
        ' these property names do not match their source columns.
        LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
        LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_DebitProperty, .GetDecimal("Debit"))
        LoadProperty(_CreditProperty, .GetDecimal("Credit"))
        LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
      End With

    End Sub

  End Class

End Namespace
