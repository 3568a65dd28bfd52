' Loads a read-only list of delivery methods from [cm].[DeliveryMethod], with one
' DeliveryMethodLookupInfo per row. The data portal calls one of the two fetch overloads. The
' parameterless one passes an empty date, so the whole table is read. A date limits the list to
' rows changed since then.
Namespace Common

  <Serializable()> _
    Public NotInheritable Class DeliveryMethodInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of DeliveryMethodInfoList, DeliveryMethodLookupInfo)

#Region " Factory Methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch()
      Me.DataPortal_Fetch(New Csla.SingleCriteria(Of DeliveryMethodInfoList, Nullable(Of Date))(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of DeliveryMethodInfoList, Nullable(Of Date)))

      ' A read-only list refuses Add, so the flag is lifted while rows load and restored at the
      ' end. Change events are muted so that no notification fires for each row.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()

          cm.CommandType = CommandType.Text
          cm.CommandText = String.Format("SELECT *" & vbCrLf & _
                                         "                              FROM {0}", "[cm].[DeliveryMethod]")

          ' With a value, only rows whose LastModifiedOn is at or after it are read. The date is
          ' bound as a parameter rather than written into the SQL text.
          If criteria.Value.HasValue Then
            cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            Do While edr.Read
              ' The child fetch reads only the row the reader currently sits on, so this loop
              ' controls advancing.
              Me.Add(DeliveryMethodLookupInfo.GetObject(edr))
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
