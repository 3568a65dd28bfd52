' Loads a read-only list of LeadInfo rows for the signed-in user's opportunities and keeps it
' refreshable through a cache. DataPortal_Fetch runs the getOpportunityInfo stored procedure. Its
' first result set configures the custom fields and fills ExtendedProperties, and its second holds
' one row per item. ItemsRemovedFromCache asks the database which of the ids already held were
' removed since a given date, passing the list's own contents.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement
<Serializable()>
Public NotInheritable Class MyOpportunityInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of MyOpportunityInfoList, LeadInfo)
    Implements Common.Enquiry.IExtendedPropertyInfoList

#Region "   Extended Properties   "
    Private _ExtendedProperties As Common.Enquiry.ICustomFields
    Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _ExtendedProperties
        End Get
    End Property
#End Region

#Region "   Caching Properties    "
    ''' <summary>
    ''' The repository is keyed on "Sale" and has no second argument. It is handed to the base class
    ''' through the CacheProperities override.
    ''' </summary>
    Private _CacheProperties As Core.Cache.CacheRepository = New Core.Cache.CacheRepository("Sale", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
        Get
            Return _CacheProperties
        End Get
    End Property
#End Region

#Region "   Infrastructure Methods  "
    Private Sub New()
        ' Used for Enterprise Caching
    End Sub

    Protected Overrides Function ItemsRemovedFromCache(LastRetrievedOn As Date) As List(Of Integer)
        Dim lIds As New List(Of Integer)
        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getOpportunityIdsRemovedFromCache]"
                cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

                cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                cmd.Parameters.AddWithValue("@LastRetrievalDate", LastRetrievedOn)
                ' The ids of the items currently held are sent as one comma-separated string; for
                ' example, items 4 and 9 become "4,9". The procedure returns the SaleId of each id
                ' that was removed.
                cmd.Parameters.AddTableParameter("@OpportunityIds", Me.ToList.Select(Function(obj) obj.Id.ToString).ToDelimeterSeparatedString(","))

                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                    While dr.Read
                        lIds.Add(dr.GetInteger("SaleId"))
                    End While

                End Using
            End Using
        End Using
        Return lIds
    End Function

    Private Sub DataPortal_Fetch()
        ' A null date leaves @LastRetrievalDate out of the call below, so the procedure runs with
        ' no retrieval date.
        DataPortal_Fetch(New SingleCriteria(Of MyOpportunityInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of MyOpportunityInfoList, Date?))

        ' The list is unlocked and its change events muted while rows are added, and both are
        ' restored after the reader closes.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getOpportunityInfo]"
                cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

                cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)

                If criteria.Value.HasValue Then
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                    ' The first result set describes the custom fields, keyed by the Lead type
                    ' name. The fields must be initialised before FetchChild builds
                    ' ExtendedProperties, and NextResult then moves the reader on to the item
                    ' rows.
                    Common.Enquiry.CustomFields(Of LeadInfo).InitFields(GetType(Lead).Name, dr)

                    'Fetch extended properties
                    _ExtendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of LeadInfo))()

                    dr.NextResult()

                    While dr.Read
                        Add(LeadInfo.GetObject(dr))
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
