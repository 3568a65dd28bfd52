' Holds one read-only customer row for enquiry lists. Child_Fetch copies columns from the current
' reader row into private fields, and each public property returns its field unchanged. GetObject
' hands the reader to DataPortal.FetchChild, which creates the instance through the private
' constructor and runs Child_Fetch, so the reader must already be positioned on a row. Linked
' records such as sort code, group, territory, industry, price scale and head office are kept both
' as an Id and as a display string built by CommonCommands.FormatCodeAndDescription from a code
' column and a description column. Custom field values are loaded last, and only when
' ExtendedPropertyInfoList.CanAccess allows it.
Option Strict On
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Logging
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Commands

Namespace Debtors


    ''' <summary>
    ''' Read-only and serializable; the parameterless constructor is private, so outside code
    ''' obtains instances through GetObject.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustomerInfo
        Inherits CalvefenReadOnlyBase(Of CustomerInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Customer key taken from the CustomerId column; it is assigned first in Child_Fetch
        ''' because the custom field fetch at the end of that method is given this value.
        ''' </summary>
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

        Private _name As String
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Private _telephone1 As String
        Public ReadOnly Property Telephone1() As String
            Get
                Return _telephone1
            End Get
        End Property

        Private _telephone2 As String
        Public ReadOnly Property Telephone2() As String
            Get
                Return _telephone2
            End Get
        End Property

        ''' <summary>
        ''' Sort code Id; a value of zero or less means SortCode is left as String.Empty instead of
        ''' being formatted.
        ''' </summary>
        Private _sortCodeId As Integer
        Public ReadOnly Property SortCodeId() As Integer
            Get
                Return _sortCodeId
            End Get
        End Property
        ''' <summary>
        ''' Built from the SortCode and SortDescription columns by FormatCodeAndDescription, or
        ''' String.Empty when SortCodeId is zero or less.
        ''' </summary>
        Private _sortCode As String
        Public ReadOnly Property SortCode() As String
            Get
                Return _sortCode
            End Get
        End Property

        ''' <summary>
        ''' Group Id; unlike sort code, territory, industry and head office, the Group text is
        ''' formatted whatever this value is.
        ''' </summary>
        Private _groupId As Integer

        Public ReadOnly Property GroupId() As Integer
            Get
                Return _groupId
            End Get
        End Property

        ''' <summary>
        ''' Built from the GroupCode and GroupDescription columns.
        ''' </summary>
        Private _group As String
        Public ReadOnly Property Group() As String
            Get
                Return _group
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property

        Private _isProspective As Boolean
        Public ReadOnly Property IsProspective() As Boolean
            Get
                Return _isProspective
            End Get
        End Property

        Private _webSite As String
        Public ReadOnly Property WebSite() As String
            Get
                Return _webSite
            End Get
        End Property

        ''' <summary>
        ''' Territory Id; zero or less leaves Territory empty.
        ''' </summary>
        Private _territoryId As Integer
        Public ReadOnly Property TerritoryId() As Integer
            Get
                Return _territoryId
            End Get
        End Property
        ''' <summary>
        ''' Built from TerritoryCode and TerritoryDescription when TerritoryId is above zero.
        ''' </summary>
        Private _territory As String
        Public ReadOnly Property Territory() As String
            Get
                Return _territory
            End Get
        End Property

        ''' <summary>
        ''' Industry Id; zero or less leaves Industry empty.
        ''' </summary>
        Private _industryId As Integer
        Public ReadOnly Property IndustryId() As Integer
            Get
                Return _industryId
            End Get
        End Property
        ''' <summary>
        ''' Built from IndustryCode and IndustryDescription when IndustryId is above zero.
        ''' </summary>
        Private _industry As String
        Public ReadOnly Property Industry() As String
            Get
                Return _industry
            End Get
        End Property

        Private _tradingName As String
        Public ReadOnly Property TradingName() As String
            Get
                Return _tradingName
            End Get
        End Property

        Private _fax As String
        Public ReadOnly Property Fax() As String
            Get
                Return _fax
            End Get
        End Property

        Private _email As String
        Public ReadOnly Property Email() As String
            Get
                Return _email
            End Get
        End Property

        Private _TradingTermId As Integer
        Public ReadOnly Property TradingTermId() As Integer
            Get
                Return _TradingTermId
            End Get
        End Property
        ''' <summary>
        ''' Read directly from the TradingTerm column rather than built from a code and description
        ''' pair.
        ''' </summary>
        Private _tradingTerm As String
        Public ReadOnly Property TradingTerm() As String
            Get
                Return _tradingTerm
            End Get
        End Property

        Private _priceScaleId As Integer
        Public ReadOnly Property PriceScaleId() As Integer
            Get
                Return _priceScaleId
            End Get
        End Property
        ''' <summary>
        ''' Built from PriceScaleCode and PriceScaleDescription, formatted whatever PriceScaleId
        ''' holds.
        ''' </summary>
        Private _priceScale As String
        Public ReadOnly Property PriceScale() As String
            Get
                Return _priceScale
            End Get
        End Property

        ''' <summary>
        ''' Filled from the TaxStatus column.
        ''' </summary>
        Private _customerTaxStatus As String
        Public ReadOnly Property CustomerTaxStatus() As String
            Get
                Return _customerTaxStatus
            End Get
        End Property

        ''' <summary>
        ''' The physical address parts come from the Suburb, State, PostCode and Country columns;
        ''' CustomerInfoList asks the stored procedure for the physical address type.
        ''' </summary>
        Private _physicalSuburb As String
        Public ReadOnly Property PhysicalSuburb() As String
            Get
                Return _physicalSuburb
            End Get
        End Property

        Private _physicalState As String
        Public ReadOnly Property PhysicalState() As String
            Get
                Return _physicalState
            End Get
        End Property

        Private _physicalPostcode As String
        Public ReadOnly Property PhysicalPostcode() As String
            Get
                Return _physicalPostcode
            End Get
        End Property

        Private _physicalCountry As String
        Public ReadOnly Property PhysicalCountry() As String
            Get
                Return _physicalCountry
            End Get
        End Property

        ''' <summary>
        ''' Each stop flag is read from the Boolean column of the same name.
        ''' </summary>
        Private _stopOrders As Boolean
        Public ReadOnly Property StopOrders() As Boolean
            Get
                Return _stopOrders
            End Get
        End Property

        Private _stopDeliveries As Boolean
        Public ReadOnly Property StopDeliveries() As Boolean
            Get
                Return _stopDeliveries
            End Get
        End Property

        Private _stopInvoices As Boolean
        Public ReadOnly Property StopInvoices As Boolean
            Get
                Return _stopInvoices
            End Get
        End Property

        Private _stopJobs As Boolean
        Public ReadOnly Property StopJobs As Boolean
            Get
                Return _stopJobs
            End Get
        End Property

        Private _stopService As Boolean
        Public ReadOnly Property StopService As Boolean
            Get
                Return _stopService
            End Get
        End Property

        ''' <summary>
        ''' Free text from the CreditHoldReason column, read alongside the stop flags.
        ''' </summary>
        Private _creditHoldReason As String
        Public ReadOnly Property CreditHoldReason As String
            Get
                Return _creditHoldReason
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing when CanAccess is False at fetch time, so ExtendedProperties then returns
        ''' Nothing and callers must allow for that.
        ''' </summary>
        Private _extendedProperties As CustomFields(Of CustomerInfo)

#End Region

#End Region


#Region " Data Access "

        ''' <summary>
        ''' Factory method. Loads a <see cref="CustomerInfo" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader</param>
        ''' <returns>A <see cref="CustomerInfo" /> object</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerInfo
             ' FetchChild creates the object through the private constructor and calls Child_Fetch
             ' with this same reader; the reader is not advanced here, so the caller drives Read.
             Return DataPortal.FetchChild(Of CustomerInfo)(dr)
        End Function

        ''' <summary>
        ''' Kept private so instances are created only by the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Loads the object from the database, based on given SafeDataReader.
        ''' </summary>
        ''' <param name="edr">The SafeDataReader.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("CustomerId")
                _code = .GetString("Code")
                _name = .GetString("Name")
                _telephone1 = .GetString("Telephone1")
                _telephone2 = .GetString("Telephone2")
                _sortCodeId = .GetInteger("SortCodeId")
                ' Example: with SortCodeId 0 the SortCode and SortDescription columns are not read
                ' and the text is empty; with SortCodeId 5 the code and description are combined
                ' by FormatCodeAndDescription.
                _sortCode = If(_sortCodeId <= 0, _
                                    String.Empty, _
                                    CommonCommands.FormatCodeAndDescription(.GetString("SortCode"), _
                                                                            .GetString("SortDescription")))
                _groupId = .GetInteger("GroupId")
                ' No Id guard here, so the group text is always formatted from whatever the two
                ' columns return.
                _group = CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), _
                                                                        .GetString("GroupDescription"))
                _isActive = .GetBoolean("IsActive")
                _isProspective = .GetBoolean("IsProspective")
                _webSite = .GetString("Website")
                _territoryId = .GetInteger("TerritoryId")
                ' Same guard as sort code: a TerritoryId of zero or less gives String.Empty.
                _territory = If(_territoryId <= 0, _
                                            String.Empty, _
                                            CommonCommands.FormatCodeAndDescription(.GetString("TerritoryCode"), _
                                                                                    .GetString("TerritoryDescription")))
                _industryId = .GetInteger("IndustryId")
                ' Same guard again for industry.
                _industry = If(_industryId <= 0, _
                                        String.Empty, _
                                        CommonCommands.FormatCodeAndDescription(.GetString("IndustryCode"), _
                                                                                    .GetString("IndustryDescription")))
                _tradingName = .GetString("TradingName")

                _fax = .GetString("Fax")
                _email = .GetString("Email")
                _TradingTermId = .GetInteger("TradingTermId")
                ' Stored as returned, with no formatting.
                _tradingTerm = .GetString("TradingTerm")
                _priceScaleId = .GetInteger("PriceScaleId")
                ' Formatted without an Id guard, like the group.
                _priceScale = CommonCommands.FormatCodeAndDescription(.GetString("PriceScaleCode"), _
                                                                       .GetString("PriceScaleDescription"))
                _customerTaxStatus = .GetString("TaxStatus")
                _physicalSuburb = .GetString("Suburb")
                _physicalState = .GetString("State")
                _physicalPostcode = .GetString("PostCode")
                _physicalCountry = .GetString("Country")

                _stopDeliveries = .GetBoolean("StopDeliveries")
                _stopInvoices = .GetBoolean("StopInvoices")
                _stopOrders = .GetBoolean("StopOrders")
                _stopJobs = .GetBoolean("StopJobs")
                _stopService = .GetBoolean("StopService")
                _creditHoldReason = .GetString("CreditHoldReason")
                ' Head office Id and text are filled here, although their fields are declared
                ' after this method.
                _HeadOfficeId = .GetInteger("HeadOfficeId")
                ' A HeadOfficeId of zero or less leaves HeadOffice empty; otherwise the text joins
                ' HeadOfficeCode with HeadOfficeName rather than with a description column.
                _HeadOffice = If(_HeadOfficeId <= 0, _
                                            String.Empty, _
                                            CommonCommands.FormatCodeAndDescription(.GetString("HeadOfficeCode"), _
                                                                                    .GetString("HeadOfficeName")))

                ' Without access the method ends here, leaving _extendedProperties as Nothing;
                ' every scalar field above is already filled by this point.
                If Not Enquiry.ExtendedPropertyInfoList.CanAccess Then Exit Sub

                ' Passes the customer Id and the same reader, so _Id must be assigned before this
                ' call.
                _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of CustomerInfo))(_Id, edr)
            End With
        End Sub

        ''' <summary>
        ''' Exposed through IExtendedPropertyInfoList; it returns Nothing when access was denied
        ''' during the fetch.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property


        ''' <summary>
        ''' Head office Id; zero or less means HeadOffice is empty.
        ''' </summary>
        Private _HeadOfficeId As Integer
        Public ReadOnly Property HeadOfficeId As Integer
            Get
                Return _HeadOfficeId
            End Get
        End Property

        ''' <summary>
        ''' Code and name of the head office, formatted in Child_Fetch.
        ''' </summary>
        Private _HeadOffice As String
        Public ReadOnly Property HeadOffice As String
            Get
                Return _HeadOffice
            End Get
        End Property

#End Region


    End Class

End Namespace
