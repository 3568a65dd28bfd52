' Loads customer groups into a read-only list of CustomerGroupLookupInfo items using a four-column
' query, either all rows or only those modified on or after a given date. Each instance also
' carries a cache repository named "CustomerGroup", which it exposes through the overridden
' CacheProperities property.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Data
Imports System.ComponentModel.DataAnnotations

Namespace Debtors
<Serializable()> _
Public NotInheritable Class CustomerGroupLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomerGroupLookupInfoList, CustomerGroupLookupInfo)

#Region "Cache Repository"
    ''' <summary>
    ''' Defines the Cache Properties
    ''' </summary>
    Private _CacheProperties As Core.Cache.CacheRepository
    Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
        Get
            Return _CacheProperties
        End Get
    End Property

#End Region

#Region "Factory Methods"
    Private Sub New()
        MyBase.New()
        ' The repository is created in the only constructor, so CacheProperities is never Nothing
        ' on an instance of this class.
        _CacheProperties = New Core.Cache.CacheRepository("CustomerGroup", Nothing)
    End Sub
    Private Overloads Sub DataPortal_Fetch()
        ' Nothing as the date means the WHERE clause is skipped and every group is returned.
        DataPortal_Fetch(New SingleCriteria(Of CustomerGroupLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria as SingleCriteria(of CustomerGroupLookupInfoList, Date?))


        ' Unlocks the list for Add and suppresses change notifications until loading finishes.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using cnManager = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using Command = cnManager.Connection.CreateCommand()
                Command.CommandType = CommandType.Text
                Command.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ",
                        "CustomerGroupId", "Code", "Description",
                        "IsActive", "[dr].[CustomerGroup]")
                ' With a date, the query becomes for example "SELECT CustomerGroupId, Code,
                ' Description, IsActive FROM [dr].[CustomerGroup]  WHERE LastModifiedOn >=
                ' @LastRetrievalDate".
                If criteria.Value.HasValue Then
                    Command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    Command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If
                Using dr As New ExtendedSafeDataReader(Command.ExecuteReader)
                    Do While dr.Read
                        Me.Add(CustomerGroupLookupInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using
        ' Locks the list again and re-enables change events after all rows are added.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region


End Class
End Namespace
