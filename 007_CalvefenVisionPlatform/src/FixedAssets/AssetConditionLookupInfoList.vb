' Read-only list of AssetConditionLookupInfo items from [fa].[AssetCondition], either the whole
' table or only the rows modified since a given time. Each row read is turned into a lookup item
' by AssetConditionLookupInfo.GetObject while the reader is positioned on it.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

  <Serializable()> _
  Public NotInheritable Class AssetConditionLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of AssetConditionLookupInfoList, AssetConditionLookupInfo)


#Region "Factory Methods"

    Private Sub New()
      '' prevent direct creation
    End Sub
#End Region

#Region "Data Access"

    ''' <summary>
    ''' Delegates with a null date, so the whole table is loaded.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of AssetConditionLookupInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssetConditionLookupInfoList, Date?))

      ' Unlocks the list so Add works and suppresses change events while loading. The list is
      ' locked and events are enabled again after the loop.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT *{0}                              FROM {1}", _
                                          Environment.NewLine, "[fa].[AssetCondition]")

          ' Example: passing a date appends WHERE LastModifiedOn >= @LastRetrievalDate, so only
          ' rows changed at or after that time are returned. A null date leaves the query
          ' unfiltered.
          If criteria.Value.HasValue Then
            cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Add(AssetConditionLookupInfo.GetObject(dr))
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
