' Fetches the external data viewers of one viewer type as a read-only list, sorted by their Order
' column. GetList wraps the type in single-value criteria for the data portal, and
' DataPortal_Fetch builds one ExternalDataViewerInfo per returned row.
Imports Csla

Namespace Admin

<Serializable()> Public Class ExternalDataViewerInfoList
  Inherits Core.CalvefenReadOnlyListBase(Of ExternalDataViewerInfoList, ExternalDataViewerInfo)

#Region "Factory Methods"

  Private Sub New()

  End Sub

  Public Shared Function GetList(ByVal ViewerType As String) As ExternalDataViewerInfoList

    Return DataPortal.Fetch(Of ExternalDataViewerInfoList)(New SingleCriteria(Of ExternalDataViewerInfoList, String)(ViewerType))

  End Function

#End Region

#Region "Data Access"

  Private Overloads Sub DataPortal_Fetch(ByVal ViewerType As SingleCriteria(Of ExternalDataViewerInfoList, String))
    ' The list is unlocked and notifications are muted only while loading; afterwards the list is
    ' locked again and notifications resume.
    MyBase.IsReadOnly = False
    Me.RaiseListChangedEvents = False
    Using cm = Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
      Using cmd = cm.Connection.CreateCommand

        'set the command
        cmd.CommandType = CommandType.Text
        ' The viewer type string is sent as a parameter rather than joined into the SQL text.
        cmd.CommandText = "SELECT * FROM [admin].[ExternalDataViewer] WHERE ViewerType = @ViewerType ORDER BY [Order] ASC"

        'Add Parameters n VALUES 
        cmd.Parameters.AddWithValue("@ViewerType", ViewerType.Value)

        Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While dr.Read
            Me.Add(ExternalDataViewerInfo.GetObject(dr))
          End While
        End Using
      End Using
    End Using

    MyBase.IsReadOnly = True
    Me.RaiseListChangedEvents = True

  End Sub

#End Region

End Class

End Namespace
