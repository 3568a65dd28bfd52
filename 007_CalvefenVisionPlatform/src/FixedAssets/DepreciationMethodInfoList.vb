' Loads depreciation methods into a read-only list of DepreciationMethodInfo items, either every
' row of the table or only rows changed since a given date. The parameterless fetch passes an
' empty date, so both paths run the same query code.
Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class DepreciationMethodInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of DepreciationMethodInfoList, DepreciationMethodInfo)

#Region " Business Methods "


#End Region

#Region " Shared Methods "

#End Region

#Region " Data Access "


    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(New Csla.SingleCriteria(Of DepreciationMethodInfoList, Nullable(Of Date))(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of DepreciationMethodInfoList, Nullable(Of Date)))
        ' The list is opened for writes and its change notifications are silenced while rows are
        ' added; both are restored after the reader is done.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text

                cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[DepreciationMethod]")

                ' With a date, only rows whose LastModifiedOn is at or after it are returned,
                ' including rows stamped at exactly that moment.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")

                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While sdr.Read
                        Add(DepreciationMethodInfo.GetObject(sdr))
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

    Private Sub New()
    End Sub

End Class

End Namespace
