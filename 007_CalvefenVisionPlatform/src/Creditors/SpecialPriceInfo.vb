' Holds a read-only summary of one special price, read from a single data reader row.
' SpecialPriceInfoList calls GetObject for each row it reads, and the data portal routes that call
' to Child_Fetch. The properties only return what Child_Fetch stored, except that the two dates
' are screened for boundary values.
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors
<Serializable()> _
Public Class SpecialPriceInfo
    Inherits CalvefenReadOnlyBase(Of SpecialPriceInfo)

#Region " Attributes "

    Private _Id As Integer
    Private _Title As String
    Private _Description As String
    Private _isActive As Boolean
    ''' <summary>
    ''' Holds display text for the price type, not the enum value.
    ''' </summary>
    Private _TableType As String

    Private _StartDate As Nullable(Of Date)
    Private _EndDate As Nullable(Of Date)
    Private _LedgerTableType As Integer

#End Region

#Region " Exposed Properties "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return _Title
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property

    Public ReadOnly Property TableType() As String
        Get
            Return _TableType
        End Get
    End Property

    Public ReadOnly Property StartDate() As Nullable(Of Date)
        Get
            ' Date.MinValue and Date.MaxValue are read as no date and returned as Nothing. A
            ' stored Nothing makes the comparisons Nothing, which If treats as False, so it is
            ' returned unchanged.
            If _StartDate = Date.MinValue OrElse _StartDate = Date.MaxValue Then
                Return Nothing
            Else
                Return _StartDate
            End If
        End Get
    End Property

    Public ReadOnly Property EndDate() As Nullable(Of Date)
        Get
            If _EndDate = Date.MinValue OrElse _EndDate = Date.MaxValue Then
                Return Nothing
            Else
                Return _EndDate
            End If
        End Get
    End Property

    Public ReadOnly Property LedgerTableType() As Integer
        Get
            Return _LedgerTableType
        End Get
    End Property

#End Region

#Region " Business methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SpecialPriceInfo
        Return DataPortal.FetchChild(Of SpecialPriceInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal Edr As ExtendedSafeDataReader)
        With Edr
            _Id = .GetInteger("SpecialPriceId")
            _Title = .GetString("Title")
            _Description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
            ' The type column is read as a SpecialPriceTableType, turned into its name and passed
            ' through ToFriendlyName, so only the resulting text is kept.
            _TableType = .GetEnum(Of SpecialPriceTableType)("SpecialPriceTypeId").ToString.ToFriendlyName
            _StartDate = .GetDateTime("StartDate")
            _EndDate = .GetDateTime("EndDate")
        End With
    End Sub

#End Region

End Class
End Namespace
