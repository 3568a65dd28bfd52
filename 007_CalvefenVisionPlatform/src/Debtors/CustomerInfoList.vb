' Loads the full or incremental list of CustomerInfo items from the [dr].[getCustomerInfo] stored
' procedure. The procedure first returns a result set that InitFields uses to set up the customer
' custom field definitions, then one row per customer, each turned into a CustomerInfo by
' GetObject. When the criteria carries a date it is sent as @LastRetrievalDate; a Nothing date
' sends no such parameter. The list is writable, and its change events are off, only while rows
' are added.
Option Strict On
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Cache
Imports System.Collections.Generic

Namespace Debtors
    <Serializable()> _
    Public NotInheritable Class CustomerInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerInfoList, CustomerInfo)
        Implements IExtendedPropertyInfoList

        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

        Dim _ExtendedProperties As ICustomFields

        ''' <summary>
        ''' Cache settings returned through CacheProperities: the Customer name plus seven related
        ''' names, whereas CustomerLookupInfoList passes Nothing for the list.
        ''' </summary>
        Private _CacheProperties As New CacheRepository("Customer", _
                                    New System.Collections.Generic.List(Of String) From {"CustomerGroup", "TradingTerm", "SortCode", _
                                                                                                        "Territory", "SalesRepresentative", _
                                                                                                        "Industry", "PriceScale"})
        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        Private Sub New()
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CustomerInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of CustomerInfoList, Nullable(Of DateTime)))
            ' Opens the list for Add and suppresses list-changed notifications during the load;
            ' both settings are restored after the connection is closed.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerInfo]"
                    ' Uses the extended timeout from Database instead of the command default.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    ' Requests the physical address type, matching the Physical properties that
                    ' CustomerInfo reads.
                    cmd.Parameters.AddWithValue("@AddressTypeId", CInt(Enumerations.AddressType.Physical))
                    If criteria.Value.HasValue Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        'Initialise dynamic fields
                        CustomFields(Of CustomerInfo).InitFields(GetType(Customer).Name, dr)

                        ' List-level custom fields are fetched only when access is allowed;
                        ' otherwise ExtendedProperties stays Nothing.
                        If Enquiry.ExtendedPropertyInfoList.CanAccess Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of CustomerInfo))()
                        End If

                        ' Moves past the field definition result set; without this call the loop
                        ' below would read field rows as customers.
                        dr.NextResult()
                        While dr.Read
                            Me.Add(CustomerInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
    End Class
End Namespace
