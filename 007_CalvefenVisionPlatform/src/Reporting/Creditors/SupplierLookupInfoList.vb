' Loads suppliers from [cr].[Supplier] into a read-only list of SupplierLookupInfo entries, backed
' by a cache repository keyed on Supplier. A fetch reads either every supplier or, when given a
' date, only those modified on or after that date. Each reader row becomes an entry through
' SupplierLookupInfo.GetObject.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Creditors

    <Serializable()> _
    Public NotInheritable Class SupplierLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SupplierLookupInfoList, SupplierLookupInfo)

#Region " Common Code "

        ''' <summary>
        ''' Supplier is the cache key, and the second argument is Nothing. The override below
        ''' returns this same instance on every call.
        ''' </summary>
        Private _cacheProperties As New Core.Cache.CacheRepository("Supplier", Nothing)

        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The fetch without criteria passes a Nothing date, so the WHERE clause below is skipped
        ''' and the whole table is read.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New Csla.SingleCriteria(Of SupplierLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of SupplierLookupInfoList, Nullable(Of DateTime)))

            ' The list must be writable while rows are added. List change events are muted so that
            ' no event fires for each Add. Both settings are restored after loading.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ", _
                                                             "SupplierId", _
                                                             "Code", _
                                                             "Name", _
                                                             "IsActive", _
                                                             "[cr].[Supplier]")

                    ' With a date, only rows whose LastModifiedOn is at or after it are returned.
                    ' If the criteria hold a given time, a supplier changed a second before that
                    ' time is left out.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read
                            Me.Add(SupplierLookupInfo.GetObject(edr))
                        End While

                    End Using

                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
