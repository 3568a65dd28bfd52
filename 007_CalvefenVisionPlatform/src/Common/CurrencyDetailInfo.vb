' Loads one currency record as a read-only object, found by id, by code, or by its base-currency
' flag, and adds the rate, formatting and cash-rounding helpers built from it. Every factory ends
' in DataPortal_Fetch, which reads one row and fills the registered properties. The four gain and
' loss account ids are kept in plain fields, and each account object is fetched only when its
' property is first read. If no row matches, the fetch loads id 1 instead, switches to the current
' culture's number format and leaves IsValid false.
Imports System.Data.SqlClient
Imports System.Reflection

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Csla

Namespace Common

    <Serializable()> _
    Public NotInheritable Class CurrencyDetailInfo
        Inherits CalvefenReadOnlyBase(Of CurrencyDetailInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SymbolProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Symbol)
        ''' <summary>
        ''' Symbol
        ''' </summary>
        Public ReadOnly Property Symbol() As String
            Get
                Return GetProperty(_SymbolProperty)
            End Get
        End Property


        Private Shared ReadOnly _DecimalsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Decimals)
        ''' <summary>
        ''' Number of decimals
        ''' </summary>
        Public ReadOnly Property Decimals() As Integer
            Get
                Return GetProperty(_DecimalsProperty)
            End Get
        End Property

        Private Shared ReadOnly _MajorUnitProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MajorUnit)
        ''' <summary>
        ''' Major Unit
        ''' </summary>
        Public ReadOnly Property MajorUnit() As String
            Get
                Return GetProperty(_MajorUnitProperty)
            End Get
        End Property

        Private Shared ReadOnly _MinorUnitProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MinorUnit)
        ''' <summary>
        ''' Minor Unit
        ''' </summary>
        Public ReadOnly Property MinorUnit() As String
            Get
                Return GetProperty(_MinorUnitProperty)
            End Get
        End Property

        Private Shared ReadOnly _DecimalSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DecimalSeparator)
        ''' <summary>
        ''' Decimal separator
        ''' </summary>
        Public ReadOnly Property DecimalSeparator() As String
            Get
                Return GetProperty(_DecimalSeparatorProperty)
            End Get
        End Property

        Private Shared ReadOnly _ThousandSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ThousandSeparator)
        ''' <summary>
        ''' Thousand separator
        ''' </summary>
        Public ReadOnly Property ThousandSeparator() As String
            Get
                Return GetProperty(_ThousandSeparatorProperty)
            End Get
        End Property


        ''' <summary>
        ''' Filled only by DataPortal_Fetch and used only to load UnrealisedGainAccount on demand.
        ''' The same pattern holds for the three account id fields below.
        ''' </summary>
        Private _UnrealisedGainAccountId As Integer
        ''' <summary>
        ''' Unrealised gain muster role account
        ''' </summary>
        Private Shared ReadOnly _UnrealisedGainAccountProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.UnrealisedGainAccount)
        Public ReadOnly Property UnrealisedGainAccount() As AccountDetailInfo
            Get
                ' The account is fetched on the first read only; after LoadProperty the field
                ' exists, so later reads return the cached object without another query.
                If Not FieldManager.FieldExists(_UnrealisedGainAccountProperty) Then
                    LoadProperty(_UnrealisedGainAccountProperty, AccountDetailInfo.GetObject(_UnrealisedGainAccountId))
                End If
                Return GetProperty(_UnrealisedGainAccountProperty)
            End Get
        End Property

        Private _UnrealisedLossAccountId As Integer
        ''' <summary>
        ''' Unrealised loss muster role account
        ''' </summary>
        Private Shared ReadOnly _UnrealisedLossAccountProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.UnrealisedLossAccount)
        Public ReadOnly Property UnrealisedLossAccount() As AccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_UnrealisedLossAccountProperty) Then
                    LoadProperty(_UnrealisedLossAccountProperty, AccountDetailInfo.GetObject(_UnrealisedLossAccountId))
                End If
                Return GetProperty(_UnrealisedLossAccountProperty)
            End Get
        End Property

        Private _RealisedGainAccountId As Integer
        ''' <summary>
        ''' Realised gain muster role account
        ''' </summary>
        Private Shared ReadOnly _RealisedGainAccountProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.RealisedGainAccount)
        Public ReadOnly Property RealisedGainAccount() As AccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_RealisedGainAccountProperty) Then
                    LoadProperty(_RealisedGainAccountProperty, AccountDetailInfo.GetObject(_RealisedGainAccountId))
                End If
                Return GetProperty(_RealisedGainAccountProperty)
            End Get
        End Property

        Private _RealisedLossAccountId As Integer
        ''' <summary>
        ''' Realised loss muster role account
        ''' </summary>
        Private Shared ReadOnly _RealisedLossAccountProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.RealisedLossAccount)
        Public ReadOnly Property RealisedLossAccount() As AccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_RealisedLossAccountProperty) Then
                    LoadProperty(_RealisedLossAccountProperty, AccountDetailInfo.GetObject(_RealisedLossAccountId))
                End If
                Return GetProperty(_RealisedLossAccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsBaseCurrencyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBaseCurrency)
        Public ReadOnly Property IsBaseCurrency() As Boolean
            Get
                Return GetProperty(_IsBaseCurrencyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Plain field rather than a registered property. It becomes true only when the requested
        ''' id was found, and is reset to false after the fallback fetch.
        ''' </summary>
        Dim _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Shared ReadOnly _NumberFormatProperty As PropertyInfo(Of Globalization.NumberFormatInfo) = RegisterProperty(Of Globalization.NumberFormatInfo)(Function(c) c.NumberFormat)
        Public ReadOnly Property NumberFormat() As Globalization.NumberFormatInfo
            Get
                Return GetProperty(_NumberFormatProperty)
            End Get
        End Property

        Private Shared ReadOnly _BuyRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BuyRate)
        Public ReadOnly Property BuyRate() As Decimal
            Get
                Return GetProperty(_BuyRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _SellRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SellRate)
        Public ReadOnly Property SellRate() As Decimal
            Get
                Return GetProperty(_SellRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read and not stored. For a base currency both rates are forced to 1, so
        ''' this returns 1.
        ''' </summary>
        Public ReadOnly Property AverageRate() As Decimal
            Get
                ' Midpoint of the two rates, kept to 8 places with halves rounded away from zero.
                ' For example, buy 1.2 and sell 1.3 give 1.25.
                Return Decimal.Round((BuyRate + SellRate) / 2, 8, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Private Shared ReadOnly _CashRoundingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CashRounding)
        Public ReadOnly Property CashRounding() As Decimal
            Get
                Return GetProperty(_CashRoundingProperty)
            End Get
        End Property

        ''' <summary>
        ''' Turnover Ratio
        ''' </summary>
        Private Shared ReadOnly _TurnoverRatioProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TurnoverRatio)
        Public ReadOnly Property TurnoverRatio() As Decimal
            Get
                Return GetProperty(_TurnoverRatioProperty)
            End Get
        End Property


        ''' <summary>
        ''' Rounds an amount to the nearest multiple of CashRounding by working in thousandths; a
        ''' remainder of half a step or more rounds up in magnitude. For example, CashRounding 0.05
        ''' gives rounding 50, and 12.37 gives 12370: 12370 \ 50 = 247 and remainder 20 / 50 = 0.4,
        ''' which rounds to 0, so the result is 247 * 50 / 1000 = 12.35. With 12.38 the remainder is
        ''' 30, 0.6 rounds to 1, and the result is 12.4. Negative amounts mirror this, so -12.38
        ''' gives -12.4.
        ''' </summary>
        Public Function GetRoundedValue(ByVal value As Decimal) As Decimal
            ' The assignment to Integer rounds the product, so a CashRounding below 0.0005, such
            ' as 0.0004, becomes 0 here.
            Dim rounding As Integer = CashRounding * 1000
            ' A zero step means no cash rounding, so the amount is returned unchanged.
            If rounding = 0 Then Return value
            Return ((((Convert.ToInt64(Decimal.Truncate(value * 1000)) \ rounding) + Decimal.Round(((value * 1000) Mod rounding) / rounding, 0, MidpointRounding.AwayFromZero)) * rounding) / 1000)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the shared factories through the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
        End Sub

        Public Shared Function GetObject(ByVal Id As Integer) As CurrencyDetailInfo
            Return DataPortal.Fetch(Of CurrencyDetailInfo)(New SingleCriteria(Of CurrencyDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Resolves the code to an id with a parameterized scalar query. An unknown code returns
        ''' Nothing, which becomes 0, and the id overload is then fetched with 0. If no row has that
        ''' id, the fallback in DataPortal_Fetch applies.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As CurrencyDetailInfo
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CurrencyId", "[gl].[Currency]", "Code"), _
                                            "@Code", code).GetValueOrDefault(0))
        End Function

        ''' <summary>
        ''' Selects the id of the row whose IsBase column is 1 and fetches it the same way the id
        ''' overload does.
        ''' </summary>
        Public Shared Function GetBaseCurrency() As CurrencyDetailInfo
            Return DataPortal.Fetch(Of CurrencyDetailInfo) _
            (New SingleCriteria(Of CurrencyDetailInfo, Integer) _
             (ScalarCommand.Execute(Of Integer)(String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "CurrencyId", "[gl].[Currency]", "IsBase"))))
        End Function

#End Region

#Region " Data Access Portal "

        ''' <summary>
        ''' Runs on the platform company connection. It reads the row with the criteria id, or falls
        ''' back to id 1 when none is found.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CurrencyDetailInfo, Integer))

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CurrencyId", "[gl].[Currency]", "CurrencyId")
                    cmd.Parameters.AddWithValue("@CurrencyId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        With dr
                            If .Read Then

                                ' Set before the properties load. The fallback branch has to clear
                                ' it again after its own nested fetch, which sets it again.
                                _isValid = True

                                ' Only the ids are read here. The account objects are loaded on
                                ' demand by the four account properties.
                                _UnrealisedGainAccountId = .GetInteger("UnrealisedGainAccountId")
                                _UnrealisedLossAccountId = .GetInteger("UnrealisedLossAccountId")
                                _RealisedGainAccountId = .GetInteger("RealisedGainAccountId")
                                _RealisedLossAccountId = .GetInteger("RealisedLossAccountId")

                                LoadProperty(_IdProperty, .GetInteger("CurrencyId"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_SymbolProperty, .GetString("Symbol"))
                                LoadProperty(_DecimalsProperty, .GetInteger("Decimals"))
                                LoadProperty(_MajorUnitProperty, .GetString("MajorUnit"))
                                LoadProperty(_MinorUnitProperty, .GetString("MinorUnit"))
                                LoadProperty(_DecimalSeparatorProperty, .GetString("DecimalSeparator"))
                                LoadProperty(_ThousandSeparatorProperty, .GetString("ThousandSeparator"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_IsBaseCurrencyProperty, .GetBoolean("IsBase"))
                                ' Depends on IsBase having been loaded on the line above. A base
                                ' currency always gets rate 1, whatever is stored in the row.
                                LoadProperty(_BuyRateProperty, If(IsBaseCurrency = True, Decimal.One, .GetDecimal("BuyRate")))
                                LoadProperty(_SellRateProperty, If(IsBaseCurrency = True, Decimal.One, .GetDecimal("SellRate")))
                                LoadProperty(_CashRoundingProperty, .GetDecimal("CashRounding"))
                                ' Takes the ratio from the entry in
                                ' Core.Primitive.CurrencyInfoList whose code matches the code
                                ' loaded above. First throws InvalidOperationException if no entry
                                ' has that code.
                                LoadProperty(_TurnoverRatioProperty, Core.Primitive.CurrencyInfoList.GetList.First(Function(obj) obj.Code = ReadProperty(_CodeProperty)).TurnoverRatio)
                                ' Built from properties that are already loaded, so these lines
                                ' must stay after those LoadProperty calls. Currency and plain
                                ' number formatting share the same digits and separators.
                                Dim nbfi As New Globalization.NumberFormatInfo

                                nbfi.CurrencyDecimalDigits = ReadProperty(_DecimalsProperty)
                                nbfi.CurrencyDecimalSeparator = ReadProperty(_DecimalSeparatorProperty)
                                nbfi.CurrencyGroupSeparator = ReadProperty(_ThousandSeparatorProperty)
                                nbfi.CurrencySymbol = ReadProperty(_SymbolProperty)
                                nbfi.NumberDecimalDigits = ReadProperty(_DecimalsProperty)
                                nbfi.NumberDecimalSeparator = ReadProperty(_DecimalSeparatorProperty)
                                nbfi.NumberGroupSeparator = ReadProperty(_ThousandSeparatorProperty)

                                ' Wrapped read-only so that code holding NumberFormat cannot
                                ' change the shared format.
                                LoadProperty(_NumberFormatProperty, System.Globalization.NumberFormatInfo.ReadOnly(nbfi))

                            Else
                                ' The nested call reloads every property from the row with id 1
                                ' and builds that row's format. The next two lines then override
                                ' the format and the validity flag, so their order after this call
                                ' matters.
                                DataPortal_Fetch(New SingleCriteria(Of CurrencyDetailInfo, Integer)(1))
                                LoadProperty(_NumberFormatProperty, System.Globalization.CultureInfo.CurrentCulture.NumberFormat)
                                _isValid = False
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
