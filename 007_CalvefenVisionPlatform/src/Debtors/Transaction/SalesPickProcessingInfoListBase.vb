' Base class for the pick-processing lists. Subclasses call Fetch with two flags, and Fetch fills
' the list with one SalesPickProcessingInfo per row returned by the getSalesPicksForProcessing
' procedure.
Namespace Debtors.Transaction

    <Serializable>
Public MustInherit Class SalesPickProcessingInfoListBase(Of L As SalesPickProcessingInfoListBase(Of L))
    Inherits Core.CalvefenReadOnlyListBase(Of L, SalesPickProcessingInfo)

    Protected Sub New()
    End Sub

    Protected Overloads Sub Fetch(ByVal OnlyMine As Boolean, ByVal Saved As Boolean)

      ' The list is unlocked and its change events muted while rows are added; both are restored
      ' once loading finishes.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[getSalesPicksForProcessing]"
          cmd.CommandTimeout = Platform.Core.Data.Database.DefaultExtendedCommandTimeOut

          ' The picker filter is sent only when OnlyMine is set; otherwise the parameter is left
          ' out entirely, while @Saved is always sent.
          If OnlyMine Then cmd.Parameters.AddWithValue("@PickerId", Security.Principal.CurrentPrincipal.UserId)
          cmd.Parameters.AddWithValue("@Saved", Saved)

          Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(SalesPickProcessingInfo.GetObject(edr))
            End While
          End Using

        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

  End Class

End Namespace
