' Loads service requests from a database view into a read-only list of lookup items that serve
' plain lookups, checked combo lists and web lookups. The list's fetch first adds a "(None)"
' placeholder item. It then selects a fixed set of columns from the view, optionally only rows
' modified since a given date. Each row is turned into an item through the child data portal,
' which calls the item's Child_Fetch. Items can only be built through GetObject or NewObject
' because both constructors are private, and the list exposes a cache repository for the
' "ServiceRequest" set with a "Status" entry.
Imports System.Windows.Forms
Imports Csla
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Service

  <Serializable()>
  Public NotInheritable Class ServiceRequestLookupInfo
    Inherits CalvefenReadOnlyBase(Of ServiceRequestLookupInfo)

    Implements ILookupInfo, IComboCheckedList, IWebLookupInfo

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id

    Public ReadOnly Property ServiceRequestNumber As String Implements ILookupInfo.Code, IComboCheckedList.Code, Core.IWebLookupInfo.Code

    Public ReadOnly Property Description As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description

    ''' <summary>
    ''' Starts False, so the placeholder built by NewObject stays inactive, and its Status, Customer
    ''' and InvoiceCustomer stay 0.
    ''' </summary>
    Public ReadOnly Property Active As Boolean = False Implements IComboCheckedList.Active, IWebLookupInfo.Active

    Public ReadOnly Property Status As Integer

    Public ReadOnly Property Customer As Integer

    Public ReadOnly Property InvoiceCustomer As Integer

#End Region

#Region " Constructors "

    Private Sub New()
      ' require use of Factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceRequestLookupInfo
      ' The reader must already be positioned on a row by Read, since Child_Fetch reads the
      ' current row without advancing.
      Return DataPortal.FetchChild(Of ServiceRequestLookupInfo)(dr)
    End Function

    Friend Shared Function NewObject() As ServiceRequestLookupInfo

      Dim info As New ServiceRequestLookupInfo()
      With info
        ' The placeholder gets Id -1 and "(None)" as code and description, marking the empty
        ' choice that the list adds first.
        ._Id = -1
        ._ServiceRequestNumber = "(None)"
        ._Description = "(None)"
        Return info
      End With

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads by column name, so these names must match the columns selected in the list's
    ''' DataPortal_Fetch.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr

        ' Retrieve base information
        _Id = .GetInteger("ServiceRequestId")
        _ServiceRequestNumber = .GetString("ServiceRequestNumber")
        _Description = .GetString("Description")
        _Customer = .GetInteger("CustomerId")
        _InvoiceCustomer = .GetInteger("InvoiceCustomerId")
        _Status = .GetInteger("StatusId")
        _Active = .GetBoolean("IsActive")

      End With

    End Sub

#End Region

  End Class


  <Serializable()>
  Public NotInheritable Class ServiceRequestLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceRequestLookupInfoList, ServiceRequestLookupInfo)

#Region " Properties "

    ''' <summary>
    ''' Cache repository named "ServiceRequest" with one listed entry, "Status"; it is handed out
    ''' through the CacheProperities override.
    ''' </summary>
    Dim _CacheProperties As New CacheRepository("ServiceRequest",
                                                New List(Of String) From {
                                                                          "Status"
                                                                          })

    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()
      ' Require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch()

      ' Passing a Nothing date makes the criteria overload skip the WHERE clause, so every row of
      ' the view is loaded.
      DataPortal_Fetch(New SingleCriteria(Of ServiceRequestLookupInfoList, Nullable(Of Date))(Nothing))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceRequestLookupInfoList, Nullable(Of Date)))

      ' The list is unlocked so Add works, and change events are muted while loading; both are set
      ' back after the reader is closed.
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' Add new Item with None option to List
      Add(ServiceRequestLookupInfo.NewObject)

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using dCmd = cn.Connection.CreateCommand
          dCmd.CommandType = CommandType.Text
          ' Column and view names are constant format arguments, while the date filter is sent as
          ' a command parameter.
          dCmd.CommandText = String.Format("SELECT {0},
                                     {1},
                                     {2},
                                     {3},
                                     {4},
                                     {5},
                                     {6}
                                FROM {7}",
                                           "ServiceRequestId",
                                           "ServiceRequestNumber",
                                           "Description",
                                           "CustomerId",
                                           "InvoiceCustomerId",
                                           "StatusId",
                                           "IsActive",
                                           "[sv].[ServiceRequestExpanded]")

          ' With a date value, " WHERE LastModifiedOn >= @LastRetrievalDate" is appended, so only
          ' rows changed on or after that date are loaded.
          If criteria.Value IsNot Nothing Then
            dCmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            dCmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          ' Each row becomes one item after the placeholder, so a view returning 3 rows yields a
          ' list of 4 items.
          Using dr As New ExtendedSafeDataReader(dCmd.ExecuteReader)
            While dr.Read()
              ' Add Service Request to List
              Add(ServiceRequestLookupInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
