' Loads every row of the platform ExternalApplication table into a read-only list of
' ExternalApplicationInfo items, ordered by GroupName and then SortOrder. The private constructor
' leaves creation to the data portal, which runs DataPortal_Fetch.
Namespace Admin.Customisation
<Serializable()> _
Public Class ExternalApplicationInfoList
  Inherits Core.CalvefenReadOnlyListBase(Of ExternalApplicationInfoList, ExternalApplicationInfo)

#Region " Factory Methods "

  Private Sub New()
    ' require use of factory
  End Sub

#End Region

#Region " Data Access "

  Private Sub DataPortal_Fetch()

    ' Unlocks the list and mutes change notifications while rows are added; both are restored only
    ' after a successful read.
    IsReadOnly = False
    RaiseListChangedEvents = False

    Using context = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

      Using command = context.Connection.CreateCommand

        command.CommandType = CommandType.Text
        command.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1} ASC, {2} ASC ", _
                                            "[admin].[ExternalApplication]", "GroupName", "SortOrder")

        Using reader = New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
          While reader.Read
            Add(ExternalApplicationInfo.GetObject(reader))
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
