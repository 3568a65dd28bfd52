' Builds one row of the account enquiry from a data reader that is already positioned, copying the
' values into plain fields rather than managed properties. AccountInfoList calls the Friend
' GetObject once per row, and the data portal's FetchChild passes that call on to Child_Fetch.
' Besides IDs and flags, Child_Fetch composes "code (description)" display strings for the sort
' code, the analysis code and up to five segments. When ExtendedPropertyInfoList.CanAccess allows
' it, Child_Fetch also loads the account's custom fields from the same reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.GeneralLedger.Enquiry
Imports Calvefen.Vision.Platform.Core.Cache
Namespace GeneralLedger

  ''' <summary>
  ''' Read-only object representing the details 
  ''' of an account
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class AccountInfo
    Inherits CalvefenReadOnlyBase(Of AccountInfo)
    Implements IExtendedPropertyInfoList

#Region "Properties"

    ''' <summary>
    ''' All fields are set only by Child_Fetch. Segment 1 is a plain Integer, while segments 2 to 5
    ''' are nullable, matching the GetInteger and GetNullableInteger calls there.
    ''' </summary>
    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _AccountTypeId As Integer
    Private _accountType As String
    Private _SortCodeId As Integer
    Private _sortCode As String
    Private _AnalysisCodeId As Integer
    Private _analysisCode As String
    Private _Active As Boolean
    Private _segment1Id As Integer
    Private _segment1 As String
    Private _segment2Id As Nullable(Of Integer)
    Private _segment2 As String
    Private _segment3Id As Nullable(Of Integer)
    Private _segment3 As String
    Private _segment4Id As Nullable(Of Integer)
    Private _segment4 As String
    Private _segment5Id As Nullable(Of Integer)
    Private _segment5 As String
    ''' <summary>
    ''' Stays Nothing when ExtendedPropertyInfoList.CanAccess is False during the fetch, so
    ''' ExtendedProperties then returns Nothing.
    ''' </summary>
    Private _extendedProperties As CustomFields(Of AccountInfo)


    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code() As String
      Get
        Return _Code
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Public ReadOnly Property AccountTypeId() As Integer
      Get
        Return _AccountTypeId
      End Get
    End Property

    Public ReadOnly Property AccountType() As String
      Get
        Return _accountType
      End Get
    End Property

    Public ReadOnly Property SortCodeId As Integer
      Get
        Return _SortCodeId
      End Get
    End Property

    Public ReadOnly Property SortCode() As String
      Get
        Return _sortCode
      End Get
    End Property

    Public ReadOnly Property AnalysisCodeId As Integer
      Get
        Return _AnalysisCodeId
      End Get
    End Property

    Public ReadOnly Property AnalysisCode As String
      Get
        Return _analysisCode
      End Get
    End Property

    Public ReadOnly Property Active As Boolean
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property Segment1Id As Integer
      Get
        Return _segment1Id
      End Get
    End Property

    Public ReadOnly Property Segment1 As String
      Get
        Return _segment1
      End Get
    End Property

    Public ReadOnly Property Segment2Id As Integer?
      Get
        Return _segment2Id
      End Get
    End Property

    Public ReadOnly Property Segment2 As String
      Get
        Return _segment2
      End Get
    End Property

    Public ReadOnly Property Segment3Id As Integer?
      Get
        Return _segment3Id
      End Get
    End Property

    Public ReadOnly Property Segment3 As String
      Get
        Return _segment3
      End Get
    End Property

    Public ReadOnly Property Segment4Id As Integer?
      Get
        Return _segment4Id
      End Get
    End Property

    Public ReadOnly Property Segment4 As String
      Get
        Return _segment4
      End Get
    End Property

    Public ReadOnly Property Segment5Id As Integer?
      Get
        Return _segment5Id
      End Get
    End Property

    Public ReadOnly Property Segment5 As String
      Get
        Return _segment5
      End Get
    End Property

    ''' <summary>
    ''' Typed as the interface to satisfy IExtendedPropertyInfoList, while the field keeps the
    ''' concrete CustomFields type.
    ''' </summary>
    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
      Get
        Return Me._extendedProperties
      End Get
    End Property


#End Region


#Region "Constructors"

    ''' <summary>
    ''' Private, so rows are built only through GetObject and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The reader must already sit on the row to copy, because nothing here advances it.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AccountInfo
      Return DataPortal.FetchChild(Of AccountInfo)(dr)
    End Function

#End Region

#Region "DataAccess"
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("AccountId")
        _Code = .GetString("AccountCode")
        _AccountTypeId = .GetInteger("AccountTypeId")
        _accountType = .GetString("AccountTypeName")
        _Description = .GetString("Description")
        _SortCodeId = .GetInteger("SortCodeId")
        ' Reads SortCodeId, which is assigned on the line above, so that order must stay. An ID of
        ' 0 or less gives an empty string; otherwise code "SC1" with description "North" becomes
        ' "SC1 (North)". The analysis code follows the same rule.
        _sortCode = If(SortCodeId > 0, String.Format("{0} ({1})", .GetString("SortCodeCode"), .GetString("SortCodeDescription")), String.Empty)
        _AnalysisCodeId = .GetInteger("AnalysisCodeId")
        _analysisCode = If(AnalysisCodeId > 0, String.Format("{0} ({1})", .GetString("AnalysisCode"), .GetString("AnalysisCodeDescription")), String.Empty)
        _Active = .GetBoolean("IsActive")
        _segment1Id = .GetInteger("Segment1")
        ' Segment 1 is formatted without a check, whereas segments 2 to 5 give an empty string
        ' when their ID column is null.
        _segment1 = String.Format("{0} ({1})", .GetString("Segment1Code"), .GetString("Segment1Description"))
        _segment2Id = .GetNullableInteger("Segment2")
        _segment2 = If(Segment2Id.HasValue, String.Format("{0} ({1})", .GetString("Segment2Code"), .GetString("Segment2Description")), String.Empty)
        _segment3Id = .GetNullableInteger("Segment3")
        _segment3 = If(Segment3Id.HasValue, String.Format("{0} ({1})", .GetString("Segment3Code"), .GetString("Segment3Description")), String.Empty)
        _segment4Id = .GetNullableInteger("Segment4")
        _segment4 = If(Segment4Id.HasValue, String.Format("{0} ({1})", .GetString("Segment4Code"), .GetString("Segment4Description")), String.Empty)
        _segment5Id = .GetNullableInteger("Segment5")
        _segment5 = If(Segment5Id.HasValue, String.Format("{0} ({1})", .GetString("Segment5Code"), .GetString("Segment5Description")), String.Empty)
        ' Custom fields are read from the same reader row and keyed by _Id, which is why _Id is
        ' assigned at the start.
        If ExtendedPropertyInfoList.CanAccess Then
          Me._extendedProperties = DataPortal.FetchChild(Of CustomFields(Of AccountInfo))(_Id, edr)
        End If
      End With
    End Sub

#End Region


  End Class
End Namespace
