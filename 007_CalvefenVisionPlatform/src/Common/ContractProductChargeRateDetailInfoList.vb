' Loads every product charge-rate row stored for one contract in [cm].[ContractProductChargeRate]
' into a read-only child list. Each row is turned into an item by
' ContractProductChargeRateDetailInfo.GetObject. GetList hands the contract id to the CSLA data
' portal as a child fetch, which runs Child_Fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes

Namespace Common

  ''' <summary>
  ''' This class will provide details of Product Rates associated with a Contract.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ContractProductChargeRateDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ContractProductChargeRateDetailInfoList, ContractProductChargeRateDetailInfo)

#Region " Data Access "

#Region " Fetch "

    Friend Shared Function GetList(ContractId As Int32) As ContractProductChargeRateDetailInfoList
      Return DataPortal.FetchChild(Of ContractProductChargeRateDetailInfoList)(ContractId)
    End Function

    Private Sub Child_Fetch(ContractId As Int32)
      ' The list is unlocked only for the load and relocked afterwards, with list-changed events
      ' muted so that none fires for each added row. A contract with no rows leaves the list
      ' empty.
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[ContractProductChargeRate]", "ContractId")

          cmd.Parameters.AddWithValue("@Id", ContractId)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Me.Add(ContractProductChargeRateDetailInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

#End Region   'Data Access

  End Class

End Namespace
