' Loads read-only supplier data in two shapes. The first is a detailed SupplierInfo per supplier,
' collected by SupplierInfoList from the [cr].[getSupplierInfo] stored procedure. The second is a
' lighter SupplierLookupInfo, collected by SupplierLookupInfoList from a text query on
' [cr].[Supplier]. Each list's DataPortal_Fetch opens a Platform connection and walks an
' ExtendedSafeDataReader, passing each row to the item's GetObject, which routes through the CSLA
' child data portal to that item's Child_Fetch. Both lists take an optional date that narrows the
' read. Both unlock themselves and suspend list-change events while filling, then restore both
' afterwards.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands

Imports Csla
Imports Csla.Data
Imports Csla.Serialization
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq

Namespace Creditors

#Region "Supplier Info"

    ''' <summary>
    ''' Immutable snapshot of one supplier row. Beside the raw columns it holds display strings
    ''' built from joined code and description columns. When
    ''' Enquiry.ExtendedPropertyInfoList.CanAccess is true during the fetch, it also holds that
    ''' supplier's custom field values. Every field is assigned only in Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierInfo
        Inherits CalvefenReadOnlyBase(Of SupplierInfo)
        Implements Common.Enquiry.IExtendedPropertyInfoList

#Region "Business Methods"

        Private _Id As Integer
        Private _Code As String
        Private _Name As String
        Private _telephone1 As String
        Private _telephone2 As String
        Private _SortCodeId As Integer
        ''' <summary>
        ''' Derived display text rather than a raw column; Child_Fetch builds it from SortCodeId and
        ''' the sort code's code and description.
        ''' </summary>
        Private _sortCode As String
        Private _GroupId As Integer
        Private _group As String
        Private _IsActive As Boolean
        Private _Website As String
        Private _TradingName As String
        Private _FaxNumber As String
        Private _Email As String
        Private _TradingTermId As Integer
        Private _tradingTerm As String

        Private _supplierTaxStatus As String
        Private _physicalSuburb As String
        Private _physicalState As String
        Private _physicalPostcode As String
        Private _physicalCountry As String
        Private _HeadOfficeId As Integer
        ''' <summary>
        ''' Derived display text; it is empty when HeadOfficeId is zero or negative.
        ''' </summary>
        Private _HeadOffice As String
        ''' <summary>
        ''' Stays Nothing when CanAccess was false at fetch time, so ExtendedProperties can return
        ''' Nothing.
        ''' </summary>
        Private _extendedProperties As Common.Enquiry.CustomFields(Of SupplierInfo)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Telephone1() As String
            Get
                Return _telephone1
            End Get
        End Property
        Public ReadOnly Property Telephone2() As String
            Get
                Return _telephone2
            End Get
        End Property
        Public ReadOnly Property SortCodeId() As Integer
            Get
                Return _SortCodeId
            End Get
        End Property
        Public ReadOnly Property SortCode() As String
            Get
                Return _sortCode
            End Get
        End Property
        Public ReadOnly Property GroupId() As Integer
            Get
                Return _GroupId
            End Get
        End Property
        Public ReadOnly Property [Group]() As String
            Get
                Return _group
            End Get
        End Property
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _IsActive
            End Get
        End Property
        Public ReadOnly Property Website() As String
            Get
                Return _Website
            End Get
        End Property
        Public ReadOnly Property TradingName() As String
            Get
                Return _TradingName
            End Get
        End Property
        Public ReadOnly Property FaxNumber() As String
            Get
                Return _FaxNumber
            End Get
        End Property
        Public ReadOnly Property Email() As String
            Get
                Return _Email
            End Get
        End Property
        Public ReadOnly Property TradingTermId() As Integer
            Get
                Return _TradingTermId
            End Get
        End Property
        Public ReadOnly Property TradingTerm() As String
            Get
                Return _tradingTerm
            End Get
        End Property

        Public ReadOnly Property SupplierTaxStatus() As String
            Get
                Return _supplierTaxStatus
            End Get
        End Property
        Public ReadOnly Property PhysicalSuburb() As String
            Get
                Return _physicalSuburb
            End Get
        End Property
        Public ReadOnly Property PhysicalState() As String
            Get
                Return _physicalState
            End Get
        End Property
        Public ReadOnly Property PhysicalPostcode() As String
            Get
                Return _physicalPostcode
            End Get
        End Property
        Public ReadOnly Property PhysicalCountry() As String
            Get
                Return _physicalCountry
            End Get
        End Property
        Public ReadOnly Property HeadOfficeId As Integer
            Get
                Return _HeadOfficeId
            End Get
        End Property
        Public ReadOnly Property HeadOffice As String
            Get
                Return _HeadOffice
            End Get
        End Property

        ''' <summary>
        ''' Exposes the typed CustomFields(Of SupplierInfo) through the ICustomFields interface that
        ''' IExtendedPropertyInfoList requires.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Wraps the reader in an object array so the child data portal calls
        ''' Child_Fetch(ExtendedSafeDataReader). The caller's Read loop must already have positioned
        ''' the reader on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierInfo
            Return Csla.DataPortal.FetchChild(Of SupplierInfo)(New Object() {dr})
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Reads the current row of the supplier result set; each column name here must exist in
        ''' that result set of [cr].[getSupplierInfo].
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SupplierId")
                _Code = .GetString("Code")
                _Name = .GetString("Name")
                _telephone1 = .GetString("Telephone1")
                _telephone2 = .GetString("Telephone2")
                _SortCodeId = .GetInteger("SortCodeId")
                ' With SortCodeId 5, SortCodeCode "A1" and SortCodeDescription "Retail", the
                ' result is "A1 (Retail)". With SortCodeId 0 it is String.Empty, and the code and
                ' description columns are not read.
                _sortCode = If(_SortCodeId <= 0, String.Empty, String.Format("{0} ({1})", .GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                _GroupId = .GetInteger("GroupId")
                ' Unlike sort code and head office, the group text is formatted without checking
                ' GroupId first.
                _group = String.Format("{0} ({1})", .GetString("GroupCode"), .GetString("GroupDescription"))
                _IsActive = .GetBoolean("IsActive")
                _Website = .GetString("Website")
                _TradingName = .GetString("TradingName")
                _FaxNumber = .GetString("Fax")
                _Email = .GetString("Email")
                _TradingTermId = .GetInteger("TradingTermId")
                _tradingTerm = .GetString("TradingTermDescription")


                ' The list asks the procedure for the Physical address type, and these columns
                ' fill the physical* fields.
                _supplierTaxStatus = .GetString("TaxStatus")
                _physicalSuburb = .GetString("Suburb")
                _physicalState = .GetString("State")
                _physicalPostcode = .GetString("PostCode")
                _physicalCountry = .GetString("Country")
                _HeadOfficeId = .GetInteger("HeadOfficeId")
                ' Code and name are combined by CommonCommands.FormatCodeAndDescription only when
                ' HeadOfficeId is positive; otherwise the text is empty.
                _HeadOffice = If(_HeadOfficeId <= 0, String.Empty, CommonCommands.FormatCodeAndDescription(.GetString("HeadOfficeCode"), .GetString("HeadOfficeName")))

                ' Fetches this supplier's custom field values, keyed by _Id and read from the same
                ' reader row. The list calls InitFields on the first result set before any row
                ' reaches this point.
                If Enquiry.ExtendedPropertyInfoList.CanAccess Then _extendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of SupplierInfo))(_Id, edr)

            End With
        End Sub

#End Region

    End Class

#End Region

#Region "Supplier Info List"

    ''' <summary>
    ''' Read-only list of SupplierInfo rows. It also carries a list-level CustomFields object that
    ''' is fetched once per load.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierInfoList
        Inherits CalvefenReadOnlyListBase(Of SupplierInfoList, SupplierInfo)
        Implements Common.Enquiry.IExtendedPropertyInfoList

#Region "Business Methods"

        ''' <summary>
        ''' Fetched without arguments in DataPortal_Fetch; it is Nothing when CanAccess was false.
        ''' </summary>
        Private _ExtendedProperties As Common.Enquiry.ICustomFields
        Private _CacheProperties As CacheRepository
        Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        ''' <summary>
        ''' Hands the repository built in the constructor to the base list through the
        ''' CacheProperities override.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities As Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property
#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Builds the cache repository under the key "Supplier" with three related names. Those
        ''' names match the joined data SupplierInfo displays: group, trading term and sort code.
        ''' </summary>
        Private Sub New()
            _CacheProperties = New Cache.CacheRepository("Supplier", New List(Of String) _
                                                         From {"SupplierGroup", "TradingTerm", "SortCode"})
        End Sub
#End Region

#Region "Data Access"

        ''' <summary>
        ''' Parameterless fetch; passing a Nothing date makes it a full load.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of SupplierInfoList, Date?)(Nothing))
        End Sub
        ''' <summary>
        ''' Fills the list from [cr].[getSupplierInfo]; criteria.Value is an optional date.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierInfoList, Date?))
            ' The base list is read-only, so it must be unlocked before Add will accept rows. It
            ' is locked again once the reader is done.
            MyBase.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierInfo]"
                    ' Uses the extended timeout constant rather than the connection's default.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    cmd.Parameters.AddWithValue("@AddressTypeId", CInt(Enumerations.AddressType.Physical))

                    ' With no date, the parameter is left out entirely rather than sent as null.
                    If criteria.Value IsNot Nothing Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' InitFields receives the type name "Supplier" and the reader while it is
                        ' still on the first result set. It must run before NextResult moves past
                        ' that set.
                        Common.Enquiry.CustomFields(Of SupplierInfo).InitFields(GetType(Supplier).Name, edr)
                        If Enquiry.ExtendedPropertyInfoList.CanAccess Then _ExtendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of SupplierInfo))()
                        ' Moves to the second result set, which holds the supplier rows. Without
                        ' this call the loop would read the first set instead.
                        edr.NextResult()
                        While edr.Read
                            Me.Add(SupplierInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' Relocks the list and re-enables change events; both were switched off only for the
            ' duration of the load.
            MyBase.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub
#End Region

    End Class


#End Region

#Region "Supplier LookupInfo"

    ''' <summary>
    ''' Minimal supplier entry for lookups and checked combo lists. Its Id, Code and Name back both
    ''' ILookupInfo and IComboCheckedList.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierLookupInfo
        Inherits CalvefenReadOnlyBase(Of SupplierLookupInfo)
        Implements ILookupInfo, Reporting.IComboCheckedList

#Region "Business Methods"

        Private _Id As Integer
        Private _Code As String '// Code
        Private _Name As String '// Description
        Private _IsActive As Boolean
        Private _HeadOfficeId As Integer

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Private explicit implementations map each interface's Id, Code and Description to the
        ''' public Id, Code and Name. Both interfaces therefore always report the same values.
        ''' </summary>
        Private ReadOnly Property Ilookupinfo_Id() As Integer Implements ILookupInfo.Id
            Get
                Return Id
            End Get
        End Property
        Private ReadOnly Property IComboCheckedList_Id() As Integer Implements Reporting.IComboCheckedList.Id
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property
        Private ReadOnly Property Ilookupinfo_Code() As String Implements ILookupInfo.Code
            Get
                Return Code
            End Get
        End Property
        Private ReadOnly Property IComboCheckedList_Code() As String Implements Reporting.IComboCheckedList.Code
            Get
                Return Code
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' Description for both interfaces is the supplier Name.
        ''' </summary>
        Private ReadOnly Property Ilookupinfo_Description() As String Implements ILookupInfo.Description
            Get
                Return Name
            End Get
        End Property
        Private ReadOnly Property IComboCheckedList_Description() As String Implements Reporting.IComboCheckedList.Description
            Get
                Return Name
            End Get
        End Property
        ''' <summary>
        ''' Active implements IComboCheckedList directly; ILookupInfo receives no Active member
        ''' here.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements Reporting.IComboCheckedList.Active
            Get
                Return _IsActive
            End Get
        End Property
        Public ReadOnly Property HeadOfficeId() As Integer
            Get
                Return _HeadOfficeId
            End Get
        End Property
#End Region

#Region "Factory Methods"

        Private Sub New()
            ' Prevent direct creation
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierLookupInfo
            Return Csla.DataPortal.FetchChild(Of SupplierLookupInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' Builds an in-memory entry that is not read from the database: Id -1, Code "0", active.
        ''' HeadOfficeId is left at 0.
        ''' </summary>
        Public Shared Function GetAllObject() As SupplierLookupInfo
            Return New SupplierLookupInfo(-1, "0", "All Product Groups", True)
        End Function

        ''' <summary>
        ''' Used only by GetAllObject; rows from the database go through Child_Fetch instead.
        ''' </summary>
        Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal active As Boolean)
            _Id = id
            _Code = code
            _Name = description
            _IsActive = active
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The column names match the SELECT list that SupplierLookupInfoList builds.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("SupplierId")
                _Code = .GetString("Code")
                _Name = .GetString("Name")
                _IsActive = .GetBoolean("IsActive")
                _HeadOfficeId = .GetInteger("HeadOfficeId")
            End With
        End Sub

#End Region

    End Class

#End Region

#Region "Supplier Lookup"

    ''' <summary>
    ''' Read-only, Code-ordered list of SupplierLookupInfo. UseCachedDictionary is True, so the base
    ''' list can also look items up by Id.
    ''' </summary>
    <Serializable()> _
    Public Class SupplierLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SupplierLookupInfoList, SupplierLookupInfo)

#Region "Business Methods"
        Private _CacheProperties As CacheRepository
        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary> This collection will be stored in dictionary which can be used to lookup items by id </summary>
        ''' <remarks> Specified to be TRUE probably as ID lookup is used in lots of places. </remarks>
        Protected Overrides ReadOnly Property UseCachedDictionary() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Factory Methods"
        Private Sub New()
            ' Same "Supplier" cache key as SupplierInfoList, but with no related names.
            _CacheProperties = New CacheRepository("Supplier", Nothing)
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Parameterless fetch; a Nothing date loads every supplier.
        ''' </summary>
        Private Sub DataPortal_Fetch() 'from datasource or business list
            DataPortal_Fetch(New SingleCriteria(Of SupplierLookupInfoList, Date?)(Nothing))
        End Sub
        ''' <summary>
        ''' Builds the SQL text in three steps: SELECT, an optional WHERE, then ORDER BY.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierLookupInfoList, Date?))
            MyBase.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Produces "SELECT SupplierId, Code, Name, IsActive, HeadOfficeId FROM
                    ' [cr].[Supplier]".
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4} FROM {5}", "SupplierId", "Code", "Name", "IsActive", "HeadOfficeId", "[cr].[Supplier]")
                    'Criteria
                    If criteria.Value IsNot Nothing Then
                        ' With a date, the text becomes "... FROM [cr].[Supplier] WHERE
                        ' LastModifiedOn >= @LastRetrievalDate". Only suppliers modified on or
                        ' after that date are returned. The date itself is sent as a parameter
                        ' rather than written into the text.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Appended last so that it follows any WHERE clause; rows arrive sorted by
                    ' Code ascending.
                    cmd.CommandText &= String.Format(" ORDER BY {0} ASC", "Code")

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(SupplierLookupInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            MyBase.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub
#End Region
    End Class

#End Region

End Namespace
