Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Cache
Imports System.Data.SqlClient

Namespace Common

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' represents a company's details
    ''' </summary>
    ''' <hidden>True</hidden>
    <Serializable()> _
    Public Class CompanyInfo
        Inherits CalvefenReadOnlyBase(Of CompanyInfo)

#Region " State Fields "

        ''' <summary>
        ''' Set when the instance is constructed. InvalidateCache passes it to the "CompanyDetails"
        ''' refresh check to judge whether the cached copy is out of date.
        ''' </summary>
        Private _retrievedOn As DateTime = DateTime.Now

        Private _Id As Integer
        Private _CompanyName As String
        Private _TradingName As String
        Private _CompanyNumber As String
        Private _TaxNumber As String

        Private _Telephone1 As String
        Private _Telephone2 As String
        Private _FaxNumber As String

        Private _EmailAddress As String
        Private _WebSite As String

        'Company Currency
        Private _Currency As Integer
        Private _Decimals As Integer
        Private _DecimalSeparator As String
        Private _ThousandSeparator As String
        Private _CurrencyCode As String
        Private _CurrencySymbol As String
        Private _CurrencyDescription As String

        Private _PhysicalAddress As CompanyAddressInfo
        Private _PostalAddress As CompanyAddressInfo
        Private _DeliveryAddress As CompanyAddressInfo

        Private _MajorUnit As String
        Private _MinorUnit As String
        Private _DefaultPalette As String

#End Region

#Region " Properties "

        ''' <summary>
        ''' Key of the object
        ''' </summary>
        ''' <hidden>True</hidden>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's name.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property CompanyName() As String
            Get
                Return _CompanyName
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's trading name.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property TradingName() As String
            Get
                Return _TradingName
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's number.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property CompanyNumber() As String
            Get
                Return _CompanyNumber
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's tax number
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property TaxNumber() As String
            Get
                Return _TaxNumber
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's telephone number 1.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property Telephone1() As String
            Get
                Return _Telephone1
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's telephone number 2.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property Telephone2() As String
            Get
                Return _Telephone2
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's fax number.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property FaxNumber() As String
            Get
                Return _FaxNumber
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's email address.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property EmailAddress() As String
            Get
                Return _EmailAddress
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's web site address.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property WebSite() As String
            Get
                Return _WebSite
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's home currency
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property Currency() As Integer
            Get
                Return _Currency
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's decimal places.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property Decimals() As Integer
            Get
                Return _Decimals
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's decimal separator.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property DecimalSeparator() As String
            Get
                Return _DecimalSeparator
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's thousand separator.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property ThousandSeparator() As String
            Get
                Return _ThousandSeparator
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's code.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property CurrencyCode() As String
            Get
                Return _CurrencyCode
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's symbol.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property CurrencySymbol() As String
            Get
                Return _CurrencySymbol
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's currency's description.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return _CurrencyDescription
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's physical address.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property PhysicalAddress() As CompanyAddressInfo
            Get
                Return _PhysicalAddress
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's postal address.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property PostalAddress() As CompanyAddressInfo
            Get
                Return _PostalAddress
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's delivery address.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property DeliveryAddress() As CompanyAddressInfo
            Get
                Return _DeliveryAddress
            End Get
        End Property

        ''' <summary>
        ''' Gets the major unit of the company's currency.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property MajorUnit() As String
            Get
                Return _MajorUnit
            End Get
        End Property

        ''' <summary>
        ''' Minor unit of the companies currency.
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property MinorUnit() As String
            Get
                Return _MinorUnit
            End Get
        End Property

        ''' <summary>
        ''' Gets the company's default palette
        ''' </summary>
        ''' <hidden>True</hidden>
        Public ReadOnly Property DefaultPalette() As String
            Get
                Return _DefaultPalette
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' A private constructor to prevent direct creation of this object and thus
        ''' enforce the use of the factory methods, which are housed within this class
        ''' </summary>
        ''' <hidden>True</hidden>
        ''' ----------------------------------------------------------------------------
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A single shared copy is used for all callers of GetObject in the application domain
        ''' until InvalidateCache clears it.
        ''' </summary>
        Shared cachedObject As CompanyInfo = Nothing

        ''' <summary>
        ''' Fetch an object by populating it with data from the database.
        ''' </summary>
        Public Shared Function GetObject() As CompanyInfo

            ' Staleness is checked on every call before the cached copy is returned. A stale copy
            ' is dropped here, and the fetch below replaces it.
            InvalidateCache()

            If cachedObject Is Nothing Then
                ' The database is queried only when there is no cached copy, either on first use
                ' or just after InvalidateCache has cleared it.
                cachedObject = DataPortal.Fetch(Of CompanyInfo)()
            End If

            Return cachedObject

        End Function

#End Region

#Region " Caching Helpers "

        ''' <summary>
        ''' The cached copy is cleared only when one exists and either Force is set or CacheHelper
        ''' reports that "CompanyDetails" needs a refresh since its retrieval time. The next GetObject then
        ''' fetches anew.
        ''' </summary>
        Public Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)

            If cachedObject IsNot Nothing Then
                If Force OrElse CacheHelper.RefreshRequired("CompanyDetails", _
                                               cachedObject._retrievedOn) Then

                    cachedObject = Nothing

                End If
            End If

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetch an object by populating it with data from the database.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' Both queries below run on the one connection taken from the connection manager. Each
            ' reader is disposed before the next command runs.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'Get Company details from main Record.
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    ' Only the first row of this view is read. Any further rows are ignored.
                    Dim sql = String.Format("SELECT * FROM {0}", "[cm].[CompanyExpanded]")

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = sql

                        'Get company details.
                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)

                            ' With no company row, the fetch fails with DoesNotExistException for
                            ' Company instead of returning an empty object.
                            If dr.Read Then
                                With dr

                                    _Id = .GetInteger("CompanyId")
                                    _CompanyName = .GetString("CompanyName")
                                    _TradingName = .GetString("TradingName")
                                    _CompanyNumber = .GetString("CompanyNumber")
                                    _TaxNumber = .GetString("TaxNumber")

                                    _Telephone1 = .GetString("Telephone1")
                                    _Telephone2 = .GetString("Telephone2")
                                    _FaxNumber = .GetString("FaxNumber")

                                    _EmailAddress = .GetString("Email")
                                    _WebSite = .GetString("Website")

                                    _Currency = .GetInteger("CurrencyId")

                                    ' The three addresses are built from the same row as the
                                    ' company fields, using the Physical, Postal and Delivery
                                    ' column prefixes. The reader must not be moved between these
                                    ' calls.
                                    _PhysicalAddress = CompanyAddressInfo.GetObject(AddressType.Physical, dr)
                                    _PostalAddress = CompanyAddressInfo.GetObject(AddressType.Postal, dr)
                                    _DeliveryAddress = CompanyAddressInfo.GetObject(AddressType.Delivery, dr)

                                    ' Currency details are read from the same company row as
                                    ' CurrencyId, so they describe that currency.
                                    _CurrencyCode = .GetString("Code")
                                    _CurrencyDescription = .GetString("Description")
                                    _CurrencySymbol = .GetString("Symbol")
                                    _Decimals = .GetInteger("Decimals")
                                    _MajorUnit = .GetString("MajorUnit")
                                    _MinorUnit = .GetString("MinorUnit")

                                    _DecimalSeparator = .GetString("DecimalSeparator")
                                    _ThousandSeparator = .GetString("ThousandSeparator")

                                End With


                            Else
                                Throw New DoesNotExistException(GetType(Company))
                            End If

                        End Using

                    End With
                End Using

                ' Palette defaults come from a separate view, read only after the company reader
                ' above has been disposed.
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    Dim sql = String.Format("SELECT {0} FROM {1}", _
                                            "DefaultSkin", _
                                            "[cm].[DefaultsExpanded]")

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = sql

                        'Get Company Default Details
                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)

                            ' If the defaults view returns no row, DefaultPalette stays Nothing
                            ' and no error is raised, unlike the company row above.
                            If dr.Read Then
                                With dr
                                    _DefaultPalette = .GetString("DefaultSkin")
                                End With
                            End If

                        End Using
                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
