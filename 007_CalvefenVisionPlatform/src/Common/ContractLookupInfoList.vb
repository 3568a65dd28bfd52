' Fetches the contract lookup list from [cm].[Contract] as a root object, either in full or only
' the rows changed since a given date. The parameterless DataPortal_Fetch hands a null date to the
' criteria version, so both paths share one query. Each row becomes a ContractLookupInfo through
' its GetObject. The list also carries a CacheRepository keyed "Contract", returned by its
' CacheProperities override.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common

  ''' <summary>
  ''' This class will provide lookup details of contracts.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class ContractLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ContractLookupInfoList, ContractLookupInfo)

#Region " Business and Validation Rules "

#Region " Properties "

    Private _CacheProperties As CacheRepository = New CacheRepository("Contract", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property

#End Region

#Region " Web Methods "

#End Region

#End Region

#Region " Common Shared Methods "

#End Region   'Common Shared Methods 

#Region " Factory Methods "

    Private Sub New()
    End Sub

#End Region

#Region " Data Access "

#Region " Fetch "

    ''' <summary>
    ''' With no criteria the null date means no WHERE clause is added, so every contract is
    ''' returned.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of ContractLookupInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ContractLookupInfoList, Date?))
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0}, 
                                     {1},
                                     {2}, 
                                     {3} 
                              FROM {4}", "ContractId", "Code", "Description", "IsActive", "[cm].[Contract]")
          ' With a date, only contracts whose LastModifiedOn is on or after that moment are
          ' returned. Without one, both the filter and its parameter are left out.
          If criteria.Value.HasValue = True Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Add(ContractLookupInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

  End Class

End Namespace
