' Supplies stocktakes as lookup entries for lists and checked combo boxes. StocktakeLookupinfoList
' runs a query that joins each stocktake to its location and builds one StocktakeLookupInfo per
' row, optionally keeping only those modified on or after a given date; every DataPortal_Fetch
' overload ends in the nullable-date one. Each entry uses the stocktake number as its code, falls
' back to the location description when its own description is empty, and counts as active until
' it is posted.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting

Namespace Inventory

  <Serializable> Public NotInheritable Class StocktakeLookupInfo
    Inherits CalvefenReadOnlyBase(Of StocktakeLookupInfo)
    Implements ILookupInfo
    Implements IComboCheckedList

#Region " BO Members "


    Private _Id As Integer

    ''' <summary>
    ''' System internal ID (of no use to the user).
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
      Get
        Return _Id
      End Get
    End Property


#End Region

#Region " Private Fields "

    Private _code As String

    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code
      Get
        Return _code
      End Get
    End Property

    Private _description As String

    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description
      Get
        Return _description
      End Get
    End Property

    Private _isActive As Boolean

    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
      Get
        Return _isActive
      End Get
    End Property


#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As StocktakeLookupInfo

      Return DataPortal.FetchChild(Of StocktakeLookupInfo)(dr)

    End Function
    ''' <summary>
    ''' Creates an entry through Child_Create without reading any row, so its fields keep their type
    ''' defaults: Id 0, Code and Description Nothing, Active False.
    ''' </summary>
    Public Shared Function GetElsewhereStocktake() As StocktakeLookupInfo
      Return DataPortal.CreateChild(Of StocktakeLookupInfo)()
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Create()

    End Sub

    Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

      With dr

        _Id = .GetInteger("StocktakeId")
        _code = .GetString("StocktakeNumber")
        ' A null or empty description is replaced by the location's description, which the list
        ' query selects under the alias Location.
        If String.IsNullOrEmpty(.GetString("Description")) Then
          _description = .GetString("Location")
        Else
          _description = .GetString("Description")

        End If
        ' Posted stocktakes count as inactive and open ones as active.
        _isActive = Not .GetBoolean("IsPosted")

      End With

    End Sub

#End Region

  End Class

  <Serializable> Public NotInheritable Class StocktakeLookupinfoList
    Inherits CalvefenReadOnlyListBase(Of StocktakeLookupinfoList, StocktakeLookupInfo)

#Region " Factory Methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch()

      ' No date means no filter, so every stocktake is returned.
      DataPortal_Fetch(New SingleCriteria(Of StocktakeLookupinfoList, Date?)(Nothing))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of StocktakeLookupinfoList, Date?))

      ' Unlocked and muted only for the bulk Add loop; both are restored once the connection is
      ' released.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = CM.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' L.Description is aliased as Location so that it does not clash with ST.Description in
          ' the reader.
          cmd.CommandText = String.Format("SELECT ST.{0}, ST.{1}, ST.{2}, ST.{3}, L.{8} AS Location  " &
                                          " FROM {4} ST " &
                                          " INNER JOIN {5} L  " &
                                          "   ON ST.{6} = L.{7} ",
                                           "StocktakeId",
                                           "StocktakeNumber",
                                           "Description",
                                           "IsPosted",
                                           "[ic].[Stocktake]",
                                           "[ic].[Location]",
                                           "LocationId",
                                           "LocationId",
                                           "Description")
          ' The WHERE clause is appended after the join and keeps stocktakes whose LastModifiedOn
          ' is on or after the date, inclusive.
          If criteria.Value.HasValue Then
            cmd.CommandText += String.Format(" WHERE ST.{0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If
          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read()
              Me.Add(StocktakeLookupInfo.GetObject(dr))
            End While
          End Using
        End Using

      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of StocktakeLookupinfoList, Date))

      ' A plain Date criteria is wrapped into the nullable form so both date overloads share one
      ' query path.
      DataPortal_Fetch(New SingleCriteria(Of StocktakeLookupinfoList, Date?)(criteria.Value))

    End Sub


#End Region

  End Class


End Namespace
