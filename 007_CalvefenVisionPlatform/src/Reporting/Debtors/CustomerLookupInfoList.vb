' Loads customers from [dr].[Customer] as a read-only list of CustomerLookupInfo items. It also
' exposes, through the CacheProperities override, a CacheRepository built with the key "Customer".
' The parameterless fetch forwards an empty date criteria. The other fetch builds the SELECT, adds
' a LastModifiedOn filter only when a date is given, and appends one item per row read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Reporting.Debtors

    <Serializable()> _
    Public NotInheritable Class CustomerLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerLookupInfoList, CustomerLookupInfo)

#Region " Business Methods "

#Region " Cache Properties "

        ''' <summary>
        ''' Returns the one repository held in _cacheProperties; it is created along with the list,
        ''' so every read returns the same instance.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property
        ' - Cache Properties Stuff
        Private _cacheProperties As New CacheRepository("Customer", Nothing)

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            'forces use of factory methods
        End Sub

#End Region

#Region " Data Access Portal "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CustomerLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerLookupInfoList, Date?))

            Me.IsReadOnly = False
            ' Change notifications are switched off while rows are added, so listeners are not
            ' raised once per row; they are turned back on after IsReadOnly is restored.
            RaiseListChangedEvents = False

            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ", _
                                      "CustomerId", _
                                      "Code", _
                                      "Name", _
                                      "IsActive", _
                                      "[dr].[Customer]")

                    ' With no date, every customer row is returned; with one, only rows whose
                    ' LastModifiedOn is at or after it are returned.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(CustomerLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class


End Namespace
