' Read-only list of sales pick headers for one customer within a date range. GetList packs the
' customer and dates into a criteria object and calls the data portal, which runs
' DataPortal_Fetch. That method unlocks the list, turns each stored procedure row into a
' SalesPickHeaderInfo, then locks the list again.
Imports Csla
Imports Csla.Data

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enumerations
Namespace Debtors.Enquiry

<Serializable()> _
Public Class SalesPickHeaderInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesPickHeaderInfoList, SalesPickHeaderInfo)


#Region " Factory Methods "

    Private Sub New()
        ' Prevent direct creation.

    End Sub

    ''' <summary>
    ''' Gets the list of SalesPickHeaderInfo
    ''' </summary>
    Friend Shared Function GetList(CustomerId As Integer, StartDate As Date, EndDate As Date) As SalesPickHeaderInfoList

        Dim criteria As New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId)
        Return DataPortal.Fetch(Of SalesPickHeaderInfoList)(criteria)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a collection of SalesPickHeaderInfo items from the data base.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As CustomerTransactionViewCriteria)

        ' The list is read-only outside loading, so it must be unlocked before items can be added,
        ' and list-changed events are silenced so no event is raised per added row.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getCustomerSalesPickHistoryHeader]"

                cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                ' Each row is handed to SalesPickHeaderInfo.GetObject to build its item, and an
                ' empty result leaves the list empty.
                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        Me.Add(SalesPickHeaderInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using

        ' Locks the list again and resumes change notifications once all rows are in.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region
End Class
End Namespace
