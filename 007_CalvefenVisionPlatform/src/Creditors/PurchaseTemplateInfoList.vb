' Loads every purchase template from the platform database with one query and builds a read-only
' list. Each row becomes an item through that item's child fetch, while the list's read-only flag
' and change events are switched off during loading.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
<Serializable()> _
public Class PurchaseTemplateInfoList
   Inherits CalvefenReadOnlyListBase(Of PurchaseTemplateInfoList, PurchaseTemplateInfo)

#Region " Constructors "

  Private Sub New()
    'yeah just nope!
  End Sub

#End Region 'End Constructors

#Region " Data Access "


    Private Sub DataPortal_Fetch()
      ' Add is refused while the list is read-only, so it must be unlocked before the loop.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm1 = CM.Connection.CreateCommand
          cm1.CommandType = CommandType.Text
          ' The left join keeps templates with no supplier; for those, the computed Supplier
          ' column is null, otherwise code and name combine, e.g. "A1 (North)".
          cm1.CommandText = String.Format("SELECT PT.{0},PT.{1},PT.{2},PT.{3},S.{7},S.{8},PT.{9},PT.{10}, CASE WHEN S.{6} IS NULL THEN NULL ELSE {7} + ' (' + {8} +')' END AS Supplier FROM {4} PT LEFT OUTER JOIN {5} S ON S.{6} = PT.{3}", "PurchaseTemplateId", "PurchaseTemplateNumber", "Reference", "SupplierId", "[cr].[PurchaseTemplate]", "[cr].[Supplier]", "SupplierId", "Code", "Name", "IsActive", "Description")
          Using dr As New ExtendedSafeDataReader(cm1.ExecuteReader)
            Do While dr.Read
              Me.Add(Calvefen.Vision.Platform.Creditors.PurchaseTemplateInfo.GetObject(dr))
            Loop
          End Using
        End Using
      End Using

      ' Events come back on before the list is locked again.
      RaiseListChangedEvents = True
      IsReadOnly = True
    End Sub

#End Region 'End Data Access

End Class
End Namespace
