' Holds the display and rounding settings of one currency as a serializable CSLA read-only object.
' Values enter only through the Friend factory GetObject, which passes them unchanged to the
' private constructor. Every property returns its stored field and none has a setter, so an
' instance never changes after it is created.
Imports System.Data.SqlClient
Imports Csla.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Data

Namespace Core.Primitive

    ''' <summary>
    ''' Serializable lets the object be serialized, as CSLA does when it moves business objects
    ''' between tiers; every field is a String, Integer or Decimal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CurrencyInfo
        Inherits Csla.ReadOnlyBase(Of CurrencyInfo)

#Region " Member Variables "

        ' Fields

        Private _code As String
        ''' <summary>
        ''' Field order here differs from the parameter order of GetObject and the constructor,
        ''' where Description comes before Symbol.
        ''' </summary>
        Private _symbol As String
        Private _description As String
        Private _decimals As Integer
        Private _decimalSeparator As String
        Private _thousandSeparator As String
        Private _majorUnit As String
        Private _minorUnit As String
        Private _cashRounding As Decimal
        Private _turnoverRatio As Decimal

#End Region

#Region " Public Properties "


        Public ReadOnly Property Code() As String
            Get
                Return Me._code
            End Get
        End Property

        Public ReadOnly Property Symbol() As String
            Get
                Return Me._symbol
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

        Public ReadOnly Property Decimals() As Integer
            Get
                Return Me._decimals
            End Get
        End Property

        Public ReadOnly Property DecimalSeparator() As String
            Get
                Return Me._decimalSeparator
            End Get
        End Property

        Public ReadOnly Property ThousandSeparator() As String
            Get
                Return Me._thousandSeparator
            End Get
        End Property

        Public ReadOnly Property MajorUnit() As String
            Get
                Return Me._majorUnit
            End Get
        End Property

        Public ReadOnly Property MinorUnit() As String
            Get
                Return Me._minorUnit
            End Get
        End Property

        Public ReadOnly Property CashRounding() As Decimal
            Get
                Return Me._cashRounding
            End Get
        End Property

        Public ReadOnly Property TurnoverRatio() As Decimal
            Get
                Return Me._turnoverRatio
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in the same assembly can create instances. Code, Description and
        ''' Symbol are adjacent String parameters, so swapping two of them still compiles, and
        ''' callers must keep this exact order.
        ''' </summary>
        Friend Shared Function GetObject(ByVal Code As String, _
                                        ByVal Description As String, _
                                        ByVal Symbol As String, _
                                        ByVal Decimals As Integer, _
                                        ByVal DecimalSeparator As String, _
                                        ByVal ThousandSeparator As String, _
                                        ByVal MajorUnit As String, _
                                        ByVal MinorUnit As String, _
                                        ByVal CashRounding As Decimal, _
                                        ByVal TurnoverRatio As Decimal) As CurrencyInfo

            Return New CurrencyInfo(Code, Description, Symbol, Decimals, DecimalSeparator, ThousandSeparator, MajorUnit, MinorUnit, CashRounding, TurnoverRatio)

        End Function

        ''' <summary>
        ''' Private, leaving GetObject as the only way to build an instance. Each argument is copied
        ''' into its field without checks, so Nothing strings, a negative Decimals or any
        ''' CashRounding and TurnoverRatio values are stored exactly as given.
        ''' </summary>
        Private Sub New(ByVal Code As String, _
                                        ByVal Description As String, _
                                        ByVal Symbol As String, _
                                        ByVal Decimals As Integer, _
                                        ByVal DecimalSeparator As String, _
                                        ByVal ThousandSeparator As String, _
                                        ByVal MajorUnit As String, _
                                        ByVal MinorUnit As String, _
                                        ByVal CashRounding As Decimal, _
                                        ByVal TurnoverRatio As Decimal)

            Me._code = Code
            Me._description = Description
            Me._symbol = Symbol
            Me._decimals = Decimals
            Me._decimalSeparator = DecimalSeparator
            Me._thousandSeparator = ThousandSeparator
            Me._majorUnit = MajorUnit
            Me._minorUnit = MinorUnit
            Me._cashRounding = CashRounding
            Me._turnoverRatio = TurnoverRatio
        End Sub

#End Region

    End Class

End Namespace
