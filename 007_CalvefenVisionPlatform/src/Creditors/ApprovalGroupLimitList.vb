' Holds the editable spending limits of one approval group, loaded through a stored procedure
' keyed by the group id and saved as one batch. Saving first lets the base list process the
' children with the group id. It then copies every current item into a DataTable whose layout
' comes from GetApprovalGroupLimitTable and sends it to a merge procedure as a table-valued
' parameter. RootParent exposes the owning group when the list's parent is an ApprovalGroup.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Creditors
<Serializable()>
Public Class ApprovalGroupLimitList
    Inherits CalvefenBusinessListBase(Of ApprovalGroupLimitList, ApprovalGroupLimit)

#Region "Properties"

    Friend ReadOnly Property RootParent() As ApprovalGroup
        Get
            ' Returns Nothing when the list has no parent or its parent is not an ApprovalGroup.
            Return TryCast(Me.Parent, ApprovalGroup)
        End Get
    End Property

#End Region
    Protected Overrides Sub RemoveItem(index As Integer)

        MyBase.RemoveItem(index)
    End Sub
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ApprovalGroupLimit)

        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Function AddNewCore() As Object
        ' The new item is added before its rules run, so the rules already see it inside this
        ' list.
        Dim newItem As ApprovalGroupLimit = DataPortal.CreateChild(Of ApprovalGroupLimit)()
        Me.Add(newItem)
        newItem.CheckRules()

        Return newItem

    End Function


#Region "Constructor"

    Private Sub New()
    End Sub

#End Region

#Region "Factory Methods"


    Friend Shared Function GetList(ByVal parentId As Integer) As ApprovalGroupLimitList

        ' Ids below 1, such as 0 for a group not yet saved, give an empty new list with no
        ' database call.
        If parentId < 1 Then
            Return DataPortal.CreateChild(Of ApprovalGroupLimitList)()
        Else
            Return DataPortal.FetchChild(Of ApprovalGroupLimitList)(parentId)
        End If

    End Function

#End Region

#Region "DataPortal Implementation"

    Private Sub Child_Fetch(ByVal ParentId As Integer)


        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using CMD = CM.Connection.CreateCommand
                CMD.CommandType = CommandType.StoredProcedure

                CMD.CommandText = "[cr].[getApprovalGroupLimits]"
                CMD.Parameters.AddWithValue("@ApprovalGroupId", ParentId)
                Using dr As New ExtendedSafeDataReader(CMD.ExecuteReader)
                    Do While dr.Read
                        Me.Add(ApprovalGroupLimit.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using


    End Sub

    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)

        ' The first parameter must be the owning ApprovalGroup. Its Id is used both for the base
        ' update and in every table row.
        Dim parentGroup As ApprovalGroup = CType(parameters(0), ApprovalGroup)
        MyBase.Child_Update(parentGroup.Id)

        Dim dt As DataTable = GetApprovalGroupLimitTable()

        For Each limit In Me
            ' Values go in the column order of GetApprovalGroupLimitTable, so a limit with Id 5 in
            ' group 12 becomes the row (5, 12, Limit, User, Required).
            dt.Rows.Add(limit.Id, parentGroup.Id, limit.Limit, limit.User, limit.Required)
        Next

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand

                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[cr].[mergeApprovalGroupLimit]"

                    .Parameters.AddWithValue("@ApprovalGroupLimitData", dt)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()
                End With

            End Using
        End Using
    End Sub

    Public Shared Function GetApprovalGroupLimitTable() As DataTable

        ' Column order and types must match the value order in the Rows.Add call in Child_Update.
        Dim table As New DataTable
        With table.Columns
            .Add("ApprovalGroupLimitId", GetType(Integer))
            .Add("ApprovalGroupId", GetType(Integer))
            .Add("Limit", GetType(Decimal))
            .Add("UserId", GetType(Integer))
            .Add("IsRequired", GetType(Boolean))
        End With
        Return table

    End Function

#End Region

End Class
End Namespace
