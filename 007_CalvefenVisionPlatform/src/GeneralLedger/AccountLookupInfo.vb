' Holds a compact read-only view of one account for lookups and checked combo lists, serving
' ILookupInfo and IComboCheckedList from the same ID, code and description. Instances come either
' from a reader row or from the public constructor. The reader path runs through the Friend
' GetObject and Child_Fetch, which fill the posting flags, base account type, bank flag and
' account type ID. The public constructor sets only the ID, code, description, active flag and
' bank flag and leaves every other member at its default.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reporting
Namespace GeneralLedger

	''' <summary>
	''' Read-only object representing the essential details of 
	''' an Account.  This object is used in list retrievals 
	''' and by the parent list.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class AccountLookupInfo
    Inherits CalvefenReadOnlyBase(Of AccountLookupInfo)
    Implements ILookupInfo, IComboCheckedList

#Region "Properties"

    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _BaseAccountType As Integer
    Private _Active As Boolean
    Private _allowJournal As Boolean
    Private _allowAutoPosting As Boolean
    Private _allowSales As Boolean
    Private _allowJobs As Boolean
    Private _allowService As Boolean
    Private _allowPurhases As Boolean
    Private _sortCode As Integer
    Private _analysisCode As Integer
    Private _IsBank As Boolean

    Private _AccountTypeId As Integer

    ''' <summary>
    ''' One property satisfies the Id members of both interfaces, so lookup and combo consumers see
    ''' the same value; Code and Description are mapped the same way.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id, ILookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code, ILookupInfo.Code
      Get
        Return _Code
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description, ILookupInfo.Description
      Get
        Return _Description
      End Get
    End Property

    ''' <summary>
    ''' Read from the BaseAccountTypeId column, separate from the AccountTypeId value below.
    ''' </summary>
    Public ReadOnly Property BaseAccountType() As Integer
      Get
        Return _BaseAccountType
      End Get
    End Property

    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property AllowJournal() As Boolean
      Get
        Return Me._allowJournal
      End Get
    End Property

    Public ReadOnly Property AllowAutoPosting() As Boolean
      Get
        Return Me._allowAutoPosting
      End Get
    End Property

    Public ReadOnly Property AllowSales() As Boolean
      Get
        Return Me._allowSales
      End Get
    End Property

    Public ReadOnly Property AllowJobs() As Boolean
      Get
        Return Me._allowJobs
      End Get
    End Property

    Public ReadOnly Property AllowService() As Boolean
      Get
        Return Me._allowService
      End Get
    End Property

    Public ReadOnly Property AllowPurchases() As Boolean
      Get
        Return Me._allowPurhases
      End Get
    End Property

    Public ReadOnly Property SortCode() As Integer
      Get
        Return Me._sortCode
      End Get
    End Property

    Public ReadOnly Property AnalysisCode() As Integer
      Get
        Return Me._analysisCode
      End Get
    End Property


    Public ReadOnly Property IsBank() As Boolean
      Get
        Return Me._IsBank
      End Get
    End Property

    Public ReadOnly Property AccountTypeId As Integer
      Get
        Return Me._AccountTypeId
      End Get
    End Property

#End Region


#Region "Constructors"

    ''' <summary>
    ''' The parameterless constructor is the one the data portal's FetchChild uses before it calls
    ''' Child_Fetch.
    ''' </summary>
    Private Sub New()
      'Prevent direct creation of this object type.
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on the row, because FetchChild only creates the
    ''' instance and passes the reader to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AccountLookupInfo
      Return DataPortal.FetchChild(Of AccountLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' Builds an entry without a database row. The flags other than active and bank stay False and
    ''' the integer members stay 0, so New(5, "1200", "Bank", True, True) gives AllowJournal False
    ''' and AccountTypeId 0.
    ''' </summary>
    Public Sub New(id As Integer, code As String, description As String, active As Boolean, isBank As Boolean)
      _Id = id
      _Code = code
      _Description = description
      _Active = active
      _IsBank = isBank
    End Sub

#End Region

#Region "DataAccess"

    ''' <summary>
    ''' Copies columns by name from the current row without advancing the reader; moving to the next
    ''' row is left to the code that called GetObject.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("AccountId")
        _Code = .GetString("AccountCode")
        _BaseAccountType = .GetInteger("BaseAccountTypeId")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
        _allowJournal = .GetBoolean("AllowJournal")
        _allowAutoPosting = .GetBoolean("AllowAutoPosting")
        _allowSales = .GetBoolean("AllowSales")
        _allowPurhases = .GetBoolean("AllowPurchases")
        _allowJobs = .GetBoolean("AllowJobs")
        _allowService = .GetBoolean("AllowService")
        _IsBank = .GetBoolean("IsBank")
        _AccountTypeId = .GetInteger("AccountTypeId")
      End With
    End Sub

#End Region

  End Class
End Namespace
