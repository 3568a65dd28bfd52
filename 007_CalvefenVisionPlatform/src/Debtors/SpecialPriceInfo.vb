' Read-only summary of one special price, filled column by column from the current row of a data
' reader through the data portal's child fetch. Start and end dates are held as nullable values
' and are reported as Nothing when they carry the Date.MinValue or Date.MaxValue sentinel, so
' callers see either a real date or none.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Debtors

<Serializable()> _
Public NotInheritable Class SpecialPriceInfo
    Inherits CalvefenReadOnlyBase(Of SpecialPriceInfo)

#Region "Properties"

    Private _Id As Integer
    Private _Title As String
    Private _Description As String
    Private _isActive As Boolean
    Private _TableType As Enumerations.SpecialPriceTableType
    Private _StartDate As Date?
    Private _EndDate As Date?
    Private _LedgerTableType As Integer

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return Me._Id
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return Me._Title
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me._Description
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return Me._isActive
        End Get
    End Property

    Public ReadOnly Property TableType() As Enumerations.SpecialPriceTableType
        Get
            Return Me._TableType
        End Get
    End Property

    Public ReadOnly Property StartDate() As Date?
        Get
            ' Date.MinValue or Date.MaxValue reads as Nothing. A null field also stays Nothing,
            ' because the comparison yields Nothing and If then returns the field itself.
            Return If(Me._StartDate = Date.MinValue OrElse
                      Me._StartDate = Date.MaxValue, Nothing, Me._StartDate)
        End Get
    End Property

    Public ReadOnly Property EndDate() As Date?
        Get
            Return If(Me._EndDate = Date.MinValue OrElse
                      Me._EndDate = Date.MaxValue, Nothing, Me._EndDate)
        End Get
    End Property

    Public ReadOnly Property LedgerTableType() As Integer
        Get
            Return Me._LedgerTableType
        End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()
        'Not Public
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Reads only the reader's current row; the caller moves the reader and must pass it positioned
    ''' on a record.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As SpecialPriceInfo
        Return DataPortal.FetchChild(Of SpecialPriceInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

        With edr
            Me._Id = .GetInteger("SpecialPriceId")
            Me._Title = .GetString("Title")
            Me._Description = .GetString("Description")
            Me._isActive = .GetBoolean("IsActive")
            ' The integer type id is converted to the table type enum.
            Me._TableType = .GetInteger("SpecialPriceTypeId")
            Me._StartDate = .GetDateTime("StartDate")
            Me._EndDate = .GetDateTime("EndDate")
        End With

    End Sub

#End Region

End Class

End Namespace
