' Loads read-only meter lookup rows from the [sv].[Meter] table into a MeterLookupInfoList of
' MeterLookupInfo items, which serve as lookups, checked combo list entries and web lookups. Each
' DataPortal_Fetch overload builds its SQL, opens a reader and passes each row to
' MeterLookupInfo.GetObject, whose Child_Fetch copies four columns into private fields. The
' criteria type picks the overload: no criteria or a nullable date reads every meter, or only
' those changed since that date. An integer service item id reads meters whose MeterTypeId is 1,
' with a per-item active flag. The list is unlocked and its change events held off only while rows
' are added.
Imports System.Text
Imports Csla
Imports Csla.Core
Imports Csla.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interface
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service


  <Serializable()>
  Public NotInheritable Class MeterLookupInfo
    Inherits CalvefenReadOnlyBase(Of MeterLookupInfo)
    Implements ILookupInfo
    Implements IComboCheckedList
    Implements IWebLookupInfo

#Region " Properties "

    ''' <summary>
    ''' Private backing fields that only Child_Fetch assigns; the class has no setters, so new
    ''' values need a new fetch.
    ''' </summary>
    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _Active As Boolean

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code As String Implements ILookupInfo.Code, IComboCheckedList.Code, IWebLookupInfo.Code
      Get
        Return _Code
      End Get
    End Property

    Public ReadOnly Property Description As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description
      Get
        Return _Description
      End Get
    End Property

    ''' <summary>
    ''' In a list from GetCounterMeterList this holds the combined flag computed in SQL, not just
    ''' the meter's own IsActive column.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active, IWebLookupInfo.Active
      Get
        Return _Active
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory method
    End Sub

    ''' <summary>
    ''' Runs Child_Fetch through the data portal against the row the reader is on now, so the caller
    ''' must call Read first and must not advance the reader until this returns.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As MeterLookupInfo
      Return DataPortal.FetchChild(Of MeterLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' These column names must match both list queries; the service item query returns its combined
    ''' flag under the IsActive alias, so this one mapping serves both.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("MeterId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

  End Class

  <Serializable()>
  Public NotInheritable Class MeterLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of MeterLookupInfoList, MeterLookupInfo)

#Region " Properties "

    ''' <summary>
    ''' Cache settings keyed by the name Meter, handed to the base list through the overriding
    ''' CacheProperities property.
    ''' </summary>
    Private _CacheProperties As New CacheRepository("Meter", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory method
    End Sub

    ''' <summary>
    ''' The integer criteria routes the data portal to the DataPortal_Fetch overload that joins
    ''' ServiceItemMeter for this service item.
    ''' </summary>
    Friend Shared Function GetCounterMeterList(ServiceItemId As Integer) As MeterLookupInfoList
      Return DataPortal.Fetch(Of MeterLookupInfoList)(New SingleCriteria(Of MeterLookupInfoList, Integer)(ServiceItemId))
    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch()
      ' Passes a null date so the WHERE clause is never appended and every meter row is read.
      DataPortal_Fetch(New SingleCriteria(Of MeterLookupInfoList, DateTime?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of MeterLookupInfoList, DateTime?))
      ' Reopens the read-only list for Add and holds off change notifications during the load;
      ' both are restored once the reader is finished.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText =
                        String.Format("SELECT {0}, 
                                     {1},
                                     {2}, 
                                     {3} 
                              FROM {4}",
                                      "MeterId",
                                      "Code",
                                      "Description",
                                      "IsActive",
                                      "[sv].[Meter]")

          ' Adds a date filter: with noon yesterday as the value, only rows with LastModifiedOn at
          ' or after noon yesterday are returned.
          If criteria.Value.HasValue Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", _
                                             "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Add(MeterLookupInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of MeterLookupInfoList, Integer))
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The left join keeps meters that have no link to the service item, and ISNULL turns
          ' their missing link flag into 0. That flag is ANDed bitwise with the meter's own
          ' IsActive. For an active meter: link flag 1 gives 1, link flag 0 gives 0, and no link
          ' gives 0 & 1 = 0. The service item test sits in the join condition, so links of other
          ' items never match.
          cmd.CommandText =
                        String.Format("SELECT M.{0}, 
                                     M.{1},
                                     M.{2}, 
                                     CAST(ISNULL(SIM.{3}, 0) AS BIT) 
                                     & M.{4} AS {5}                                     
                              FROM {6} AS M 
                                LEFT OUTER JOIN {7} AS SIM 
                                  ON M.{8} = SIM.{9} AND 
                                     SIM.{10} = @ServiceItemId 
                              WHERE {11} = 1",
                                      "MeterId",
                                         "Code",
                                         "Description",
                                         "IsActive",
                                         "IsActive",
                                         "IsActive",
                                         "[sv].[Meter]",
                                         "[sv].[ServiceItemMeter]",
                                         "MeterId",
                                         "MeterId",
                                         "ServiceItemId",
                                         "MeterTypeId"
                                        )

          cmd.Parameters.AddWithValue("@ServiceItemId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Add(MeterLookupInfo.GetObject(dr))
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
