' Defines a fixed set of country records and a shared, sorted list of them. Each shared
' CountryInfo instance adds itself to the values dictionary from its constructor while
' CountryInfo's shared fields initialize, so the dictionary is complete once any shared member has
' been touched. CountryInfoList copies those registered instances once, sorts them through
' CompareTo, and answers lookups by code, enum value or currency code. The financial-year
' properties combine each country's start day and month with today's date.
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Primitive

    Public Class CountryInfo
        Implements IComparable(Of CountryInfo)

        ''' <summary>
        ''' This must stay declared above the shared instances, because shared fields initialize in
        ''' textual order and each constructor adds itself here; declared below them, it would still
        ''' be Nothing at the first Add. Reusing a DatabaseCountry value makes Add throw during type
        ''' initialization.
        ''' </summary>
        Public Shared ReadOnly values As New Dictionary(Of DatabaseCountry, CountryInfo)

        ''' <summary>
        ''' After the currency code come the tax-manager flag, the number of periods, the
        ''' financial-year start day and start month, and an optional tax invoice threshold; NON
        ''' omits the threshold, so it gets Decimal.MaxValue.
        ''' </summary>
        Public Shared ReadOnly NON As New CountryInfo(DatabaseCountry.NotSpecified, "NON", "NS", "", False, 12, 1, 1)
        ''' <summary>
        ''' Start day 1 and month 7 give a 1 July financial year start; NZL, ZAF and GBR pass month
        ''' 4, for 1 April.
        ''' </summary>
        Public Shared ReadOnly AUS As New CountryInfo(DatabaseCountry.Australia, "AUS", "AU", "AUD", True, 12, 1, 7, 1000)
        Public Shared ReadOnly FJI As New CountryInfo(DatabaseCountry.Fiji, "FJI", "FJ", "FJD", False, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly IRL As New CountryInfo(DatabaseCountry.Ireland, "IRL", "IE", "EUR", True, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly NZL As New CountryInfo(DatabaseCountry.NewZealand, "NZL", "NZ", "NZD", True, 12, 1, 4, 1000)
        Public Shared ReadOnly PNG As New CountryInfo(DatabaseCountry.PapuaNewGuinea, "PNG", "PG", "PGK", True, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly ZAF As New CountryInfo(DatabaseCountry.SouthAfrica, "ZAF", "ZA", "ZAR", False, 12, 1, 4, Decimal.MaxValue)
        Public Shared ReadOnly GBR As New CountryInfo(DatabaseCountry.UnitedKingdom, "GBR", "GB", "GBP", True, 12, 1, 4, Decimal.MaxValue)
        Public Shared ReadOnly SGP As New CountryInfo(DatabaseCountry.Singapore, "SGP", "SG", "SGD", True, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly MLS As New CountryInfo(DatabaseCountry.Malaysia, "MYS", "MY", "MYR", True, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly ARE As New CountryInfo(DatabaseCountry.UnitedArabEmirates, "ARE", "AE", "AED", False, 12, 1, 1, Decimal.MaxValue)

        Public Shared ReadOnly KWT As New CountryInfo(DatabaseCountry.Kuwait, "KWT", "KW", "KWD", False, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly BHR As New CountryInfo(DatabaseCountry.Bahrain, "BHR", "BH", "BHD", False, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly OMN As New CountryInfo(DatabaseCountry.Oman, "OMN", "OM", "OMR", False, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly QAT As New CountryInfo(DatabaseCountry.Qatar, "QAT", "QA", "QAR", False, 12, 1, 1, Decimal.MaxValue)
        Public Shared ReadOnly SAU As New CountryInfo(DatabaseCountry.SaudiArabia, "SAU", "SA", "SAR", False, 12, 1, 1, Decimal.MaxValue)


        Private _code As String
        Private _dbCountry As DatabaseCountry
        Private _shortCode As String
        Private _description As String
        Private _defaultCurrencyCode As String
        Private _taxManagerEnabled As Boolean = False
        Private _noPeriods As Integer = 12
        Private _financialYearStartDay As Integer = 1
        Private _financialYearStartMonth As Integer = 1
        Private _taxInvoiceDetailsReqdMinValue As Decimal = Decimal.MaxValue

        ''' <summary>
        ''' The constructor is private, so the shared fields above are the only instances, and its
        ''' last step registers each one in values.
        ''' </summary>
        Private Sub New(ByVal DbCountry As DatabaseCountry, ByVal Code As String, ByVal ShortCode As String, ByVal DefaultCurrencyCode As String, ByVal TaxManagerEnabled As Boolean, ByVal noPeriods As Integer, ByVal financialYearStartDay As Integer, ByVal financialYearStartMonth As Integer, Optional ByVal taxInvoiceDetailsReqdMinValue As Decimal = Decimal.MaxValue)

            Me._dbCountry = DbCountry
            Me._code = Code
            Me._shortCode = ShortCode
            Me._description = DbCountry.ToString.ToFriendlyName
            Me._defaultCurrencyCode = DefaultCurrencyCode
            Me._taxManagerEnabled = TaxManagerEnabled
            Me._noPeriods = noPeriods
            Me._financialYearStartDay = financialYearStartDay
            Me._financialYearStartMonth = financialYearStartMonth
            Me._taxInvoiceDetailsReqdMinValue = taxInvoiceDetailsReqdMinValue

            'Add this instance to the values dictionary
            values.Add(DbCountry, Me)
        End Sub

        Public ReadOnly Property Code() As String
            Get
                Return Me._code
            End Get
        End Property

        Public ReadOnly Property DatabaseCountry() As DatabaseCountry
            Get
                Return Me._dbCountry
            End Get
        End Property

        Public ReadOnly Property ShortCode() As String
            Get
                Return Me._shortCode
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

        Public ReadOnly Property DefaultCurrencyCode() As String
            Get
                Return Me._defaultCurrencyCode
            End Get
        End Property

        Public Overridable ReadOnly Property TaxManagerEnabled() As Boolean
            Get
                Return Me._taxManagerEnabled
            End Get
        End Property

        Public Overridable ReadOnly Property NoPeriods() As Integer
            Get
                Return Me._noPeriods
            End Get
        End Property

        Public Overridable ReadOnly Property FinancialYearStartDay() As Integer
            Get
                Return Me._financialYearStartDay
            End Get
        End Property

        Public Overridable ReadOnly Property FinancialYearStartMonth() As Integer
            Get
                Return Me._financialYearStartMonth
            End Get
        End Property

        Public ReadOnly Property FinancialYearStart() As DateTime
            Get
                ' Uses today's calendar year, or the year before while that start date is still ahead.
                Dim start As New DateTime(Today.Year, Me.FinancialYearStartMonth, Me.FinancialYearStartDay)
                ' With start month 7 and today in March of year Y, 1 July Y is still ahead, so 1
                ' July Y-1 is returned; from 1 July onward, 1 July Y is returned. The DateTime
                ' constructor throws if the day does not exist in that month.
                Return If(start > Today, start.AddYears(-1), start)
            End Get
        End Property

        Public ReadOnly Property YearName() As String
            Get
                ' A 1 January start keeps the financial year within one calendar year, so the name
                ' is a single year. Otherwise the second year is the year of the day before the
                ' next start: a 1 July Y start ends on 30 June Y+1, giving "Y-Y+1".
                If (Me.FinancialYearStartMonth = 1) And (Me.FinancialYearStartDay = 1) Then
                    Return String.Format("{0}", Me.FinancialYearStart.Year)
                Else
                    Return String.Format("{0}-{1}", Me.FinancialYearStart.Year, Me.FinancialYearStart.AddYears(1).AddDays(-1).Year)
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property TaxInvoiceDetailsReqdMinValue() As Decimal
            Get
                Return _taxInvoiceDetailsReqdMinValue
            End Get
        End Property

#Region " IComparable Implementation "

        ''' <summary>
        ''' NotSpecified sorts before every other country, and the rest sort by Description using
        ''' culture-sensitive String.Compare. Equals is not overridden here, so only the same
        ''' instance compares as 0. A Nothing argument returns -1 when Me is NotSpecified and
        ''' otherwise throws on other.DatabaseCountry.
        ''' </summary>
        Public Function CompareTo(ByVal other As CountryInfo) As Integer Implements System.IComparable(Of CountryInfo).CompareTo
            If Me.Equals(other) Then
                Return 0
            ElseIf Me.DatabaseCountry = DatabaseCountry.NotSpecified Then
                Return -1
            ElseIf other.DatabaseCountry = DatabaseCountry.NotSpecified Then
                Return 1
            Else
                Return String.Compare(Me.Description, other.Description)
            End If
        End Function

#End Region

    End Class

    Public NotInheritable Class CountryInfoList
        Inherits List(Of CountryInfo)


#Region " Constructor(s) "

        ''' <summary>
        ''' Reading CountryInfo.values in the private constructor first runs CountryInfo's shared
        ''' initializers, so every instance is registered before the copy and sort.
        ''' </summary>
        Private Shared actualList As New CountryInfoList

        ''' <summary>
        ''' Returns the shared list itself, not a copy, so an Add, Remove or Sort by one caller is
        ''' seen by every later lookup.
        ''' </summary>
        Public Shared Function GetList() As CountryInfoList
            Return actualList
        End Function

        ''' <summary>
        ''' First throws InvalidOperationException when no Code matches, and the catch turns that
        ''' into Nothing. This overload matches the three-letter Code, not ShortCode.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As CountryInfo
            Try
                Return GetList.First(Function(obj) obj.Code = code)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the dictionary rather than the list, so changes to the shared list do not affect
        ''' it; an enum value with no registered instance gives Nothing.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As DatabaseCountry) As CountryInfo
            If CountryInfo.values.ContainsKey(code) Then
                Return CountryInfo.values.Item(code)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first country in sort order whose DefaultCurrencyCode equals currency; for
        ''' example, "EUR" gives IRL. No match gives Nothing through the caught exception.
        ''' </summary>
        Public Shared Function GetByCurrency(ByVal currency As String) As CountryInfo
            Try
                Return GetList.First(Function(obj) obj.DefaultCurrencyCode = currency)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function

        Private Sub New()
            Me.AddRange(CountryInfo.values.Values)
            Me.Sort()
        End Sub

#End Region


    End Class

End Namespace
