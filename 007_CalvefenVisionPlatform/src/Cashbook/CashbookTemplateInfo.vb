Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Cashbook

  ''' <summary>
  ''' Read-only summary of a template for lists. It has no lines and no bank account.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CashbookTemplateInfo
    Inherits CalvefenReadOnlyBase(Of CashbookTemplateInfo)

#Region "Business Properties"

    ''' <summary>
    ''' These fields are written only in Child_Fetch and have no setters, so an instance keeps the
    ''' values of the row it was read from.
    ''' </summary>
    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _isActive As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code() As String
      Get
        Return _code
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _description
      End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
      Get
        Return _isActive
      End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The private constructor means instances come only through GetObject and the data portal
    ''' child fetch.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' The caller must have the reader positioned on a row; DataPortal.FetchChild creates the
    ''' object and passes this same reader to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CashbookTemplateInfo

      Return DataPortal.FetchChild(Of CashbookTemplateInfo)(edr)

    End Function

    ''' <summary>
    ''' Reads the current row only and never advances the reader, so the caller's loop keeps control
    ''' of row movement.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr

        ' These column names must match the SELECT in CashbookTemplateInfoList.
        _Id = .GetInteger("CashbookTemplateId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _isActive = .GetBoolean("IsActive")

      End With

    End Sub

#End Region

  End Class

End Namespace
