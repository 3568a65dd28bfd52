' Loads the account enquiry list from the [gl].[getAccountInfo] stored procedure, passing a
' last-retrieval date only when one is given. The first result set goes to the custom-field setup,
' and the second supplies one AccountInfo per row. The list is writable only while it loads. It
' carries a cache repository named "Account" together with two related names.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Cache
Namespace GeneralLedger


  ''' <summary>
  ''' Read only list object representing
  ''' all of the accounts defined in
  ''' the system.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class AccountInfoList
    Inherits CalvefenReadOnlyListBase(Of AccountInfoList, AccountInfo)
    Implements IExtendedPropertyInfoList

#Region "Properties"
    Private _ExtendedProperties As ICustomFields
    Private _CacheProperties As CacheRepository

#End Region

#Region "Properties"

    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
      Get
        Return Me._ExtendedProperties
      End Get
    End Property

    ''' <summary>
    ''' Returns the repository created in the constructor.
    ''' </summary>
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return Me._CacheProperties
      End Get
    End Property

#End Region

#Region "Constructors"

    Private Sub New()
      'Prevent direct creation of this list type.
      Me._CacheProperties = New CacheRepository("Account", New List(Of String) From {"AccountSegment", "AccountSettings"})
    End Sub

#End Region

#Region "Data Access"

    Private Sub DataPortal_Fetch()
      ' The parameterless fetch passes a Nothing date, so the full fetch below adds no
      ' @LastRetrievalDate parameter.
      DataPortal_Fetch(New SingleCriteria(Of AccountInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AccountInfoList, Nullable(Of DateTime)))

      ' Used to allow modification while loading
      Me.IsReadOnly = False
      ' Suppresses a ListChanged event for every Add; both settings are restored after the Using
      ' blocks.
      Me.RaiseListChangedEvents = False

      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using command As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[gl].[getAccountInfo]"
          command.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

          If criteria.Value.HasValue Then
            command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
            ' InitFields reads the first result set using the Account type name, and NextResult
            ' then moves to the account rows, so these calls must stay in this order.
            CustomFields(Of AccountInfo).InitFields(GetType(Account).Name, dr)
            If Enquiry.ExtendedPropertyInfoList.CanAccess Then
              ' Fetched only when ExtendedPropertyInfoList.CanAccess is True; otherwise
              ' ExtendedProperties stays Nothing.
              Me._ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of AccountInfo))()
            End If
            dr.NextResult()
            While dr.Read
              Me.Add(AccountInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub


#End Region

  End Class
End Namespace
