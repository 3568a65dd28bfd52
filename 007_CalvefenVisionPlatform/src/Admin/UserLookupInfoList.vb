' Builds a lookup list of users, flagging each entry by whether the user holds role id 2.
' UserLookupInfoList always puts a synthetic "All Users" entry first. It then appends one
' UserLookupInfo for each row read from [admin].[User] joined to [admin].[UserRoles]. The
' parameterless fetch forwards an empty date criteria to the date overload, which adds a
' LastModifiedOn filter only when a date is present.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin
  <Serializable()> _
  Public Class UserLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of UserLookupInfo)

#Region " Business Properties "

    Private _Id As Integer
    Private _UserName As String
    Private _Active As Boolean
    Private _IsAdministrator As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property UserName() As String
      Get
        Return _UserName
      End Get
    End Property

    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property IsAdministrator() As Boolean
      Get
        Return _IsAdministrator
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As UserLookupInfo
      Return DataPortal.Fetch(Of UserLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' Built directly rather than from a row, so Id keeps its default of 0 and IsAdministrator
    ''' stays False, while Active is True.
    ''' </summary>
    Friend Shared Function GetAllUser() As UserLookupInfo
      Return New UserLookupInfo With {._UserName = "All Users", ._Active = True}
    End Function

    Private Sub New()
      ' Prevent construction
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the object from the datasource
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("UserId")
        _UserName = .GetString("UserName")
        _Active = .GetBoolean("IsActive")
        _IsAdministrator = .GetBoolean("IsAdministrator")
      End With
    End Sub

#End Region

  End Class

  <Serializable()> _
  Public NotInheritable Class UserLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of UserLookupInfoList, UserLookupInfo)

    Private _CacheProperties As Cache.CacheRepository
    Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property

    Private Sub New()
      _CacheProperties = New Cache.CacheRepository("User", Nothing)
    End Sub

    Private Sub DataPortal_Fetch()
      ' Nothing as the criteria value makes HasValue False below, so no date filter is applied.
      DataPortal_Fetch(New SingleCriteria(Of UserLookupInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of UserLookupInfoList, Date?))
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' Added before the query runs, so "All Users" sits at index 0 even for a date-filtered fetch
      ' or when no rows match.
      Me.Add(UserLookupInfo.GetAllUser)

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The LEFT OUTER JOIN keeps users with no matching role row, and the CASE turns the join
          ' result into a bit. Example: user 5 with a UserRoles row (5, 2) gets IsAdministrator 1,
          ' while user 6 without one joins to NULL and gets 0.
          cmd.CommandText = String.Format("SELECT {3}.{0}, {1}, {2}, CAST(CASE WHEN {4}.{0} IS NULL THEN 0 ELSE 1 END AS BIT) AS IsAdministrator FROM {3} LEFT OUTER JOIN {4} ON {3}.{0} = {4}.{0} AND {4}.{5} = @AdministratorRoleId WHERE {3}.{0} <> 2", _
                                           "UserId", _
                                                "UserName", _
                                                "IsActive", _
                                                "[admin].[User]", _
                                                "[admin].[UserRoles]", _
                                                "RoleId")

          cmd.Parameters.AddWithValue("@AdministratorRoleId", 2)

          If criteria.Value.HasValue Then
            ' Appended after the base WHERE clause, so it narrows the results with AND; the
            ' matching parameter is added only in this branch, which keeps the SQL and its
            ' parameters in step.
            cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", _
                                             "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If


          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While sdr.Read()
              Me.Add(UserLookupInfo.GetObject(sdr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class
End Namespace
