' Read-only summary of one supplier group, built as a child from a reader row that
' SupplierGroupInfoList has already positioned. Child_Fetch copies the row into plain fields and
' joins the currency columns into one display string.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Creditors

<Serializable()> _
Public Class SupplierGroupInfo : Inherits CalvefenReadOnlyBase(Of SupplierGroupInfo)

#Region " Properties "

    Private _id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    Private _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Private _CurrencyId As Integer
    Public Property CurrencyId() As Integer
        Get
            Return _CurrencyId
        End Get
        Set(value As Integer)
            _CurrencyId = value
        End Set
    End Property

    Private _Currency As String
    Public Property Currency() As String
        Get
            Return _Currency
        End Get
        Set(value As String)
            _Currency = value
        End Set
    End Property


    Private _Active As Boolean
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
        End Set
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list fetch, creates it. Child_Fetch
    ''' receives the same reader and never calls Read on it.
    ''' </summary>
    Friend Overloads Shared Function GetObject(dr As ExtendedSafeDataReader) As SupplierGroupInfo
        Return DataPortal.FetchChild(Of SupplierGroupInfo)(dr)
    End Function


    ''' <summary>
    ''' Expects the CurrencyCode and CurrencyDescription aliases that the list query's currency join
    ''' produces.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
        With dr
            _id = .GetInteger("SupplierGroupId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _CurrencyId = .GetInteger("CurrencyId")
            ' The text is built only for a positive CurrencyId, and a CurrencyId of 0 gives an
            ' empty string. For example, CurrencyId 3 with code EUR and description Euro gives
            ' "EUR (Euro)".
            _Currency = If(_CurrencyId > 0,
                            String.Format("{0} ({1})", .GetString("CurrencyCode"), .GetString("CurrencyDescription")),
                            String.Empty)
            _Active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region


End Class
End Namespace
