' Loads every rate row stored for one contract in [cm].[ContractLabourChargeRate] into a read-only
' child list. GetList passes the contract id through the CSLA data portal as a child fetch, which
' runs Child_Fetch. That method reads the rows and turns each one into an item through
' ContractLabourChargeRateDetailInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common

  ''' <summary>
  ''' This class will provide details of Labour Rates associated with a Contract.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ContractLabourChargeRateDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ContractLabourChargeRateDetailInfoList, ContractLabourChargeRateDetailInfo)

#Region " Data Access "

#Region " Fetch "

    Friend Shared Function GetList(ContractId As Int32) As ContractLabourChargeRateDetailInfoList
      Return DataPortal.FetchChild(Of ContractLabourChargeRateDetailInfoList)(ContractId)
    End Function

    Private Sub Child_Fetch(ContractId As Int32)
      ' Add is refused on a read-only list, so the list is unlocked for the load and relocked at
      ' the end. List-changed events stay muted until then so that none fires for each added row.
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[ContractLabourChargeRate]", "ContractId")

          cmd.Parameters.AddWithValue("@Id", ContractId)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Me.Add(ContractLabourChargeRateDetailInfo.GetObject(dr))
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
