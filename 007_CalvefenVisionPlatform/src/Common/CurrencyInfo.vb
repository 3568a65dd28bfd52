' Holds a lightweight, read-only copy of one currency row for list display, filled as a child
' object from a data reader the caller has already positioned. Child_Fetch copies nine columns
' into private fields that the getters return unchanged. Unlike CurrencyDetailInfo, stored rates
' are kept as read even for the base currency, and there are no account lookups, number format or
' validity flag.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Csla

Namespace Common
    ''' <summary>
    ''' CurrencyInfo is a read only item that can be used to 
    ''' facilitate the fast list needs of the UI. The full
    ''' usage of the currency object will be available in the
    ''' currency detail struct.
    ''' </summary>

    <Serializable()> _
    Public NotInheritable Class CurrencyInfo

        Inherits CalvefenReadOnlyBase(Of CurrencyInfo)

#Region "Business Methods"

        Private _id As Integer
        Private _code As String
        Private _description As String
        Private _symbol As String
        Private _decimals As Integer
        Private _active As Boolean
        Private _buyRate As Decimal
        Private _sellRate As Decimal
        Private _cashRounding As Decimal

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _id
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

        Public ReadOnly Property Symbol() As String
            Get
                Return _symbol
            End Get
        End Property

        Public ReadOnly Property Decimals() As Integer
            Get
                Return _decimals
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property

        Public ReadOnly Property BuyRate() As Decimal
            Get
                Return _buyRate
            End Get
        End Property

        Public ReadOnly Property SellRate() As Decimal
            Get
                Return _sellRate
            End Get
        End Property

        Public ReadOnly Property CashRounding() As Decimal
            Get
                Return _cashRounding
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Friend, so only code in the same assembly, such as a list loader, can create items.
        ''' FetchChild passes the reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CurrencyInfo
            Return DataPortal.FetchChild(Of CurrencyInfo)(dr)
        End Function

#End Region

#Region "Child Data Portal"

        ''' <summary>
        ''' Private so that items are created only through the data portal child fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' Reads the reader's current row and does not advance it; moving to the next row is left
        ''' to the caller. The column names match those read by CurrencyDetailInfo's fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _id = .GetInteger("CurrencyId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _symbol = .GetString("Symbol")
                _decimals = .GetInteger("Decimals")
                _active = .GetBoolean("IsActive")
                _buyRate = .GetDecimal("BuyRate")
                _sellRate = .GetDecimal("SellRate")
                _cashRounding = .GetDecimal("CashRounding")

            End With

        End Sub

#End Region

    End Class

End Namespace
