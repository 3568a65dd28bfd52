' Fetches document categories into a read-only list of DocumentCategoryInfo items, one per row. A
' date criteria narrows the query to rows whose LastModifiedOn is at or after that date. The
' parameterless fetch sends an empty date and reads all rows.
Imports Calvefen.Vision.Platform.Core

Namespace Common
  <Serializable()> _
  Public NotInheritable Class DocumentCategoryInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of DocumentCategoryInfoList, DocumentCategoryInfo)

#Region "Constructors"

    Private Sub New()
      ' require use of factory method
    End Sub

#End Region

#Region "DataAccess"

    Private Overloads Sub DataPortal_Fetch()
      ' An empty date means no filter is appended below.
      Me.DataPortal_Fetch(New Csla.SingleCriteria(Of DocumentCategoryInfoList, Nullable(Of Date))(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of DocumentCategoryInfoList, Nullable(Of Date)))
      ' The list is opened for Add and silenced for change events only during the load, then
      ' locked and re-enabled at the end.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()

          cm.CommandType = CommandType.Text
          cm.CommandText = String.Format("SELECT *" & vbCrLf & _
                                         "                              FROM {0}", "[cm].[DocumentCategory]")

          If criteria.Value.HasValue Then
            cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            Do While edr.Read
              ' Each call reads the reader's current row into a new child item.
              Me.Add(DocumentCategoryInfo.GetObject(edr))
            Loop
          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub
#End Region

  End Class
End Namespace
