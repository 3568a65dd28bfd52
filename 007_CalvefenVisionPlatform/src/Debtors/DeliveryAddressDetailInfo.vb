' Read-only snapshot of one delivery address, with the owning customer's id.
' DeliveryAddressDetailInfoList creates it from a query row through GetObject and Child_Fetch.
' Values are set only by LoadProperty during that fetch and are exposed through read-only
' properties. ToString joins the address parts into one display string.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Debtors
 <Serializable()> _
Public NotInheritable Class DeliveryAddressDetailInfo
    Inherits CalvefenReadOnlyBase(Of DeliveryAddressDetailInfo)


#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id", "Id"))
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Customer holds the integer CustomerId from the row, not a customer object.
    ''' </summary>
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Customer", "Customer"))
    Public ReadOnly Property Customer() As Integer
        Get
            Return GetProperty(_CustomerProperty)
        End Get
    End Property

    Private Shared ReadOnly _DeliveryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("DeliveryCode", "Delivery Code"))
    Public ReadOnly Property DeliveryCode() As String
        Get
            Return GetProperty(_DeliveryCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded from IsPrimary; DeliveryAddressDetailInfoList.DefaultAddress returns the first item
    ''' where this is True.
    ''' </summary>
    Private Shared ReadOnly _PrimaryAddressProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("PrimaryAddress", "Primary Address"))
    Public ReadOnly Property PrimaryAddress() As Boolean
        Get
            Return GetProperty(_PrimaryAddressProperty)
        End Get
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Street", "Street"))
    Public ReadOnly Property Street() As String
        Get
            Return GetProperty(_StreetProperty)
        End Get
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Suburb", "Suburb"))
    Public ReadOnly Property Suburb() As String
        Get
            Return GetProperty(_SuburbProperty)
        End Get
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("State", "State"))
    Public ReadOnly Property State() As String
        Get
            Return GetProperty(_StateProperty)
        End Get
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PostCode", "PostCode"))
    Public ReadOnly Property PostCode() As String
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Country", "Country"))
    Public ReadOnly Property Country() As String
        Get
            Return GetProperty(_CountryProperty)
        End Get
    End Property

    ''' <summary>
    ''' Always Delivery, whatever address type the fetched row carries.
    ''' </summary>
    Public ReadOnly Property AddressType() As Enumerations.AddressType
        Get
            Return Enumerations.AddressType.Delivery
        End Get
    End Property

    ''' <summary>
    ''' Only the five address parts go to CommonCommands.FormatAddress; the delivery code and
    ''' primary flag are not part of the text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CommonCommands.FormatAddress(Street, Suburb, State, PostCode, Country)
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the reader's current row; the caller advances the reader and owns its lifetime.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DeliveryAddressDetailInfo
        Return DataPortal.FetchChild(Of DeliveryAddressDetailInfo)(dr)
    End Function

    ''' <summary>
    ''' Column names must match those returned by the list's SELECT *, which reads the same address
    ''' table that DeliveryAddress saves into.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("AddressId"))
            LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
            LoadProperty(_StreetProperty, .GetString("Street"))
            LoadProperty(_SuburbProperty, .GetString("Suburb"))
            LoadProperty(_StateProperty, .GetString("State"))
            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
            LoadProperty(_CountryProperty, .GetString("Country"))
            LoadProperty(_DeliveryCodeProperty, .GetString("DeliveryCode"))
            LoadProperty(_PrimaryAddressProperty, .GetBoolean("IsPrimary"))
        End With
    End Sub
#End Region

End Class
End Namespace
