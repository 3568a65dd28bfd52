' Loads read-only summaries of cashbook templates: id, code, description and active flag. The
' parameterless fetch passes a null date and returns every template. Passing a date restricts rows
' to those whose LastModifiedOn is on or after it, which picks up only recent changes.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Cashbook
  <Serializable()> _
  Public NotInheritable Class CashbookTemplateInfoList
    Inherits CalvefenReadOnlyListBase(Of CashbookTemplateInfoList, CashbookTemplateInfo)

#Region "Factory Methods"

    Private Sub New()

    End Sub

    Private Sub DataPortal_Fetch()

      DataPortal_Fetch(New SingleCriteria(Of CashbookTemplateInfoList, Nullable(Of Date))(Nothing))

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CashbookTemplateInfoList, Nullable(Of Date)))

      ' The list is opened for writing only while rows are added and locked again at the end, with
      ' change events muted in between.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = mgr.Connection.CreateCommand

          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", _
                                          "CashbookTemplateId", _
                                          "Code", _
                                          "Description", _
                                          "IsActive", _
                                          "[cb].[CashbookTemplate]")

          ' A null date adds no WHERE clause, so the query returns the whole table.
          If criteria.Value.HasValue Then
            cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

            Do While dr.Read()

              Me.Add(CashbookTemplateInfo.GetObject(dr))

            Loop

          End Using

        End Using

      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class
End Namespace
