' Holds one customer group row as a lightweight read-only child built from an already positioned
' data reader, with its currency shown as formatted text. The list creates one instance per row
' through GetObject, and Child_Fetch copies the columns into plain fields without moving the
' reader.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Debtors
<Serializable()> _
Public Class CustomerGroupInfo
    Inherits CalvefenReadOnlyBase(Of CustomerGroupInfo)

#Region "Business Methods"


#Region "Properties"
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property
    Private _description As String
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property
    Private _currencyId As Integer
    Public ReadOnly Property CurrencyId() As Integer
        Get
            Return _currencyId
        End Get
    End Property
    Private _currency As String
    Public ReadOnly Property Currency() As String
        Get
            Return _currency
        End Get
    End Property
    Private _active As Boolean
    Public ReadOnly Property Active() As Boolean
        Get
            Return _active
        End Get
    End Property


#End Region

#Region "Factory Methods"
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Friend, so only code in this assembly, such as CustomerGroupInfoList, creates instances.
        ''' FetchChild runs Child_Fetch on the reader's current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerGroupInfo
            Return DataPortal.FetchChild(Of CustomerGroupInfo)(dr)
        End Function

#End Region

#Region "Data Access"
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("CustomerGroupId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _currencyId = .GetInteger("CurrencyId")
                ' The currency columns are read only when CurrencyId is positive. For example, id
                ' 3 with code "EUR" and description "Euro" gives "EUR (Euro)", while id 0 gives an
                ' empty string.
                _currency = If(_currencyId > 0, String.Format("{0} ({1})", .GetString("CurrencyCode"), .GetString("CurrencyDescription")), String.Empty)
                _active = .GetBoolean("IsActive")
            End With
        End Sub


#End Region

#End Region
End Class
End Namespace
