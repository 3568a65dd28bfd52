' Loads a read-only list of lead history rows for one customer through the CSLA data portal,
' running a stored procedure and adding one item per returned row.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry

<Serializable()>
Public NotInheritable Class LeadInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of LeadInfoList, LeadInfo)

#Region " Factory Methods "
    ''' <summary>
    ''' Instances come only through GetList.
    ''' </summary>
    Private Sub New()
        ' prevent direct create
    End Sub

    Friend Shared Function GetList(CustomerId As Integer) As LeadInfoList
        ' The customer id is wrapped in a SingleCriteria, which the data portal routes to the
        ' DataPortal_Fetch overload taking that criteria type.
        Return DataPortal.Fetch(Of LeadInfoList)(New SingleCriteria(Of LeadInfoList, Integer)(CustomerId))
    End Function
#End Region

#Region " CSLA Data Access "
#Region " Read Methods "

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of LeadInfoList, Integer))
        ' The list is unlocked and change notifications are paused while rows are added, then both
        ' are restored after loading.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getLeadHistory]"
                cmd.Parameters.AddWithValue("@CustomerId", criteria.Value)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Each row becomes one LeadInfo, in reader order; no rows gives an empty list.
                    Do While dr.Read
                        Me.Add(LeadInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region
#End Region

End Class

End Namespace
