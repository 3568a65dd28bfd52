' Holds the editable user members of one approval group, fetched by group id through a stored
' procedure and saved by handing the group id to the base list's child update. RootParent gives
' ApprovalGroupUser's rules access to the owning group. AddNewCore runs a new member's rules only
' after it joins the list, so the sibling checks can see it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Creditors
<Serializable()>
Public Class ApprovalGroupUserList
    Inherits CalvefenBusinessListBase(Of ApprovalGroupUserList, ApprovalGroupUser)

#Region "Properties"

    Friend ReadOnly Property RootParent() As ApprovalGroup
        Get
            Return TryCast(Me.Parent, ApprovalGroup)
        End Get
    End Property

#End Region


    Protected Overrides Function AddNewCore() As Object
        Dim newItem As ApprovalGroupUser = DataPortal.CreateChild(Of ApprovalGroupUser)()
        Me.Add(newItem)
        newItem.CheckRules()
        Return newItem
    End Function

#Region "Constructor"

    Private Sub New()
    End Sub

#End Region

#Region "Factory Methods"

    Friend Shared Function GetList(ByVal parentId As Integer) As ApprovalGroupUserList

        ' An unsaved group, with an id below 1, gets an empty list instead of a query.
        If parentId < 1 Then
            Return DataPortal.CreateChild(Of ApprovalGroupUserList)()
        Else
            Return DataPortal.FetchChild(Of ApprovalGroupUserList)(parentId)
        End If

    End Function


#End Region

#Region "DataPortal Implementation"

    Private Sub Child_Fetch(ByVal ParentId As Integer)

        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using CMD = CM.Connection.CreateCommand
                CMD.CommandType = CommandType.StoredProcedure
                CMD.CommandText = "[cr].[getApprovalGroupUsers]"
                CMD.Parameters.AddWithValue("@ApprovalGroupId", ParentId)

                Using dr As New ExtendedSafeDataReader(CMD.ExecuteReader)
                    Do While dr.Read
                        Me.Add(ApprovalGroupUser.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using

    End Sub

    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
        ' The first parameter must be the owning ApprovalGroup. Only its Id is forwarded, which
        ' matches the parentId parameter that ApprovalGroupUser's insert, update and delete
        ' methods take.
        Dim parentGroup As ApprovalGroup = CType(parameters(0), ApprovalGroup)
        MyBase.Child_Update(parentGroup.Id)
    End Sub

#End Region

End Class
End Namespace
