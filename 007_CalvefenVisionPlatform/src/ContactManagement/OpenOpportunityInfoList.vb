' Loads a read-only list of LeadInfo rows through the same getOpportunityInfo procedure that
' MyOpportunityInfoList uses. Here @UserId is fixed at 0 instead of the signed-in user's id, and
' no cache repository is supplied. The first result set sets up the custom fields for the Lead
' type and fills ExtendedProperties, and the second supplies one LeadInfo per row.
Imports System.Data.SqlClient
Imports Csla
Namespace ContactManagement
<Serializable()>
Public NotInheritable Class OpenOpportunityInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of OpenOpportunityInfoList, LeadInfo)
    Implements Common.Enquiry.IExtendedPropertyInfoList


#Region "   Extended Properties   "
    Private _ExtendedProperties As Common.Enquiry.ICustomFields
    Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _ExtendedProperties
        End Get
    End Property
#End Region

#Region "   Infrastructure Methods  "
    Private Sub New()
    End Sub

    Private Sub DataPortal_Fetch()
        ' Without a date, @LastRetrievalDate is omitted from the procedure call.
        DataPortal_Fetch(New SingleCriteria(Of OpenOpportunityInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of OpenOpportunityInfoList, Date?))

        ' Writes are allowed and list events muted only while the list is being filled; both are
        ' restored once the reader is done.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getOpportunityInfo]"
                cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut

                ' The id 0 is passed in place of the current user's id, so the list holds whatever
                ' rows the procedure returns for it.
                cmd.Parameters.AddWithValue("@UserId", 0)

                If criteria.Value.HasValue Then
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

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
