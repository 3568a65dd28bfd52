' Loads supplier groups as a read-only list of SupplierGroupLookupInfo entries. It also carries a
' CacheRepository named SupplierGroup for its base list. The parameterless fetch returns all
' groups. The date criterion keeps only groups changed on or after that date.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Namespace Creditors

<Serializable()> _
Public NotInheritable Class SupplierGroupLookupInfoList : Inherits CalvefenReadOnlyListBase(Of SupplierGroupLookupInfoList, SupplierGroupLookupInfo)

#Region "Cache Properties"

    ''' <summary>
    ''' Created once per list instance, so CacheProperities returns the same repository on every
    ''' call.
    ''' </summary>
    Private _CacheProperties As New CacheRepository("SupplierGroup", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
        Get
            Return _CacheProperties
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passes a Nothing date, which the criteria fetch treats as no filter.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of SupplierGroupLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SupplierGroupLookupInfoList, Date?))

        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Selects exactly the four columns that SupplierGroupLookupInfo.Child_Fetch reads.
                cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ",
                    "SupplierGroupId", "Code", "Description", "IsActive",
                    "[cr].[SupplierGroup]")

                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    ' The date goes in as a parameter; only the fixed column name is formatted
                    ' into the SQL text.
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    While dr.Read
                        ' Each child reads the current row; dr.Read moves to the next.
                        Me.Add(SupplierGroupLookupInfo.GetObject(dr))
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
