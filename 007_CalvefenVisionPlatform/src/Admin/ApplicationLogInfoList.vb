' Loads the whole application log into a read-only list via [admin].[getApplicationLog]. One
' ApplicationLogInfo child is created per reader row, in the order the procedure returns them.
Namespace Admin

<Serializable()> Public Class ApplicationLogInfoList
  Inherits Core.CalvefenReadOnlyListBase(Of ApplicationLogInfoList, ApplicationLogInfo)

#Region "Factory Methods"

  Private Sub New()

  End Sub

#End Region

#Region "Data Access"

  Private Overloads Sub DataPortal_Fetch()
    ' The list is unlocked and change notifications are muted while rows are added; both are
    ' restored once loading ends.
    MyBase.IsReadOnly = False
    Me.RaiseListChangedEvents = False
    Using cm = Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
      Using cmd = cm.Connection.CreateCommand

        'set the command
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[admin].[getApplicationLog]"

        Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While dr.Read
            Me.Add(ApplicationLogInfo.GetObject(dr))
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
