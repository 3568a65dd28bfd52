' Loads sales source rows from the getSalesSourceInfo stored procedure into a read-only list of
' SalesSourceInfo items, optionally passing a last-retrieval date. The list is unlocked and its
' change notifications muted while rows are added. Both are restored after the connection, command
' and reader are disposed.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement

  ''' <summary>
  ''' Summary description for SalesSourceInfoList
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class SalesSourceInfoList

    Inherits CalvefenReadOnlyListBase(Of SalesSourceInfoList, SalesSourceInfo)

#Region " Factory Methods "

    Private Sub New()
      ' forcing use of factory methods
    End Sub


    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of SalesSourceInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesSourceInfoList, Date?))

      ' A read-only list refuses additions, so the lock is lifted for the load and set again at
      ' the end.
      MyBase.IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesSourceInfo]"

          If criteria.Value.HasValue Then
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)

            While edr.Read

              Me.Add(SalesSourceInfo.GetObject(edr))

            End While

          End Using
        End Using
      End Using

      MyBase.IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
