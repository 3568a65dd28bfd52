' Builds a list of ActivityFinderInfo rows from the [crm].[getActivityFinder] stored procedure.
' The rows are filtered by customer, supplier, date, activity types, statuses, users and a search
' term. GetList packs these filters into a private FilterCriteria and sends it through the CSLA
' data portal, which calls DataPortal_Fetch. That method maps each filter to a procedure parameter
' and adds one child per returned row. NewList instead asks the portal to create the list.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction
<Serializable()> _
Public Class ActivityFinderInfoList
    Inherits Core.CalvefenBusinessListBase(Of ActivityFinderInfoList, ActivityFinderInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Private, so instances come only through the shared factories and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NewList() As ActivityFinderInfoList

        Return DataPortal.Create(Of ActivityFinderInfoList)()

    End Function


    ''' <summary>
    ''' Customer and Supplier are passed as given, so 0 reaches the procedure as 0, not NULL. The
    ''' three string filters are later sent through AddTableParameter.
    ''' </summary>
    Friend Shared Function GetList(ByVal Customer As Integer, ByVal Supplier As Integer, ByVal TransactionDate As DateTime?, ByVal ActivityType As String, ByVal ActivityStatus As String, ByVal Users As String, ByVal SearchTerm As String) As ActivityFinderInfoList

        Return DataPortal.Fetch(Of ActivityFinderInfoList)(New FilterCriteria(Customer, Supplier, TransactionDate, ActivityType, ActivityStatus, Users, SearchTerm))

    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' ListChanged notifications are off while rows are added, so bound listeners are not told
        ' of each Add one by one. They are switched back on after the reader closes.
        RaiseListChangedEvents = False

        Using SPMan = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using SPCmd = SPMan.Connection.CreateCommand
                SPCmd.CommandType = CommandType.StoredProcedure
                SPCmd.CommandText = "[crm].[getActivityFinder]"

                SPCmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                SPCmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                ' A missing date is sent as DBNull rather than as a default DateTime.
                SPCmd.Parameters.AddWithValue("@TransactionDate", IIf(criteria.TransactionDate.HasValue, criteria.TransactionDate, DBNull.Value))

                ' Blank or whitespace-only terms become NULL. Otherwise each * becomes the SQL %
                ' wildcard, so "smi*" is sent as "smi%".
                SPCmd.Parameters.AddWithValue("@SearchCriteria", IIf(String.IsNullOrWhiteSpace(criteria.SearchTerm), DBNull.Value, criteria.SearchTerm.Replace("*", "%")))

                SPCmd.Parameters.AddTableParameter("@ActivityType", criteria.ActivityType)
                SPCmd.Parameters.AddTableParameter("@ActivityStatus", criteria.ActivityStatus)
                SPCmd.Parameters.AddTableParameter("@Users", criteria.Users)

                ' Each row is turned into a child by ActivityFinderInfo.GetObject, and children
                ' keep the order in which the procedure returns them.
                Using dr As New Core.Data.ExtendedSafeDataReader(SPCmd.ExecuteReader)
                    While dr.Read
                        Me.Add(ActivityFinderInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        RaiseListChangedEvents = True

    End Sub

#End Region

    ''' <summary>
    ''' Carries the filters unchanged from GetList to DataPortal_Fetch. It is Serializable so it can
    ''' cross the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Inherits CriteriaBase

        Public ReadOnly Property CustomerId As Integer
        Public ReadOnly Property SupplierId As Integer
        Public ReadOnly Property TransactionDate As DateTime?
        Public ReadOnly Property ActivityType As String
        Public ReadOnly Property ActivityStatus As String
        Public ReadOnly Property Users As String
        Public ReadOnly Property SearchTerm As String

        Public Sub New(ByVal CustomerId As Integer, ByVal SupplierId As Integer, ByVal TransactionDate As DateTime?, ByVal ActivityType As String, ByVal ActivityStatus As String, ByVal Users As String, ByVal SearchTerm As String)
            Me.CustomerId = CustomerId
            Me.SupplierId = SupplierId
            Me.TransactionDate = TransactionDate
            Me.ActivityType = ActivityType
            Me.ActivityStatus = ActivityStatus
            Me.Users = Users
            Me.SearchTerm = SearchTerm
        End Sub
    End Class

End Class
End Namespace
