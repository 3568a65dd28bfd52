' Loads LocationLookupInfo entries for all non-virtual locations into a read-only list, through
' three fetch overloads that all end in the nullable-date one. With no criteria, every such
' location is loaded. A date, nullable or not, limits the result to locations whose LastModifiedOn
' is on or after it, so a caller can refresh only what changed.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class LocationLookupinfoList
        Inherits CalvefenReadOnlyListBase(Of LocationLookupinfoList, LocationLookupInfo)

#Region "   Constructors"

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "   Data Access Methods..."

#Region "   Root Methods"

        Private Overloads Sub DataPortal_Fetch()
            Call DataPortal_Fetch(New SingleCriteria(Of LocationLookupinfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationLookupinfoList, Nullable(Of Date)))

            ' The list is opened for writing, with change events off, only while the reader is
            ' drained; both settings are switched back at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} WHERE {5} = @FalseValue",
                                   "LocationId",
                                   "Code",
                                   "Description",
                                   "IsActive",
                                   "[ic].[Location]",
                                   "IsVirtual")
                    ' IsVirtual must equal False, so virtual locations are not added to the lookup
                    ' list.
                    cm.Parameters.AddWithValue("@FalseValue", False)


                    If criteria.Value.HasValue Then
                        ' The filter is appended only when a date is given; for example, a date of
                        ' midnight on some day returns every location modified from that moment
                        ' on.
                        cm.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Me.Add(LocationLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' A non-nullable date is wrapped in the nullable criteria, so this overload always applies
        ''' the LastModifiedOn filter.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationLookupinfoList, Date))
            Call DataPortal_Fetch(New SingleCriteria(Of LocationLookupinfoList, Nullable(Of Date))(criteria.Value))
        End Sub


#End Region

#End Region

    End Class
End Namespace
