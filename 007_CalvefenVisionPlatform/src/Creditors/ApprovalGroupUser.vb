' Represents one user member of an approval group, with its own id and a user id, edited inside
' ApprovalGroupUserList. Three validation rules run on the user id. The user must be active, must
' not appear twice in the same list, and, when the owning group is active, must not already be
' stored against another group. New items receive an id on creation, fetched items take theirs
' from the reader, and inserts and updates both go through one merge procedure whose output id is
' loaded back.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Csla.Validation

Namespace Creditors
<Serializable()>
Partial Public Class ApprovalGroupUser
    Inherits CalvefenGeneralBusinessBase(Of ApprovalGroupUser)

#Region "Properties"
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Friend Shared _UserProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.User)
    <Required()>
    Public Property User() As Integer
        Get
            Return GetProperty(_UserProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_UserProperty, value)
        End Set
    End Property
#End Region

#Region "Business Rules"

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' All three rules are attached to the user property, so each fires whenever User is set
        ' and when CheckRules runs.
        ValidationRules.AddRule(AddressOf ActiveUserRequired, _UserProperty)
        ValidationRules.AddRule(AddressOf CheckForDuplicateUsers, _UserProperty)
        ValidationRules.AddRule(AddressOf CheckUserUsage, _UserProperty)
    End Sub

    Private Shared Function ActiveUserRequired(ByVal target As ApprovalGroupUser, ByVal e As RuleArgs) As Boolean

        ' Looks the user up on every check, so each change of User costs a fetch of the user
        ' record.
        Dim userRecord As User = Admin.User.GetObject(target.User)
        If userRecord.IsActive = False Then
            e.Description = "User must be active"
            Return False
        End If
        Return True

    End Function

    Private Shared Function CheckForDuplicateUsers(ByVal target As ApprovalGroupUser, ByVal e As RuleArgs) As Boolean

        Dim p As ApprovalGroupUserList = TryCast(target.Parent, ApprovalGroupUserList)
        If p Is Nothing Then Return True

        ' An item never matches itself because equal ids are excluded. With items (Id 3, User 7)
        ' and (Id 4, User 7), each finds the other and both break the rule.
        Dim exists = (From pr As ApprovalGroupUser In p
                      Where pr.User.Equals(target.User) AndAlso
                          Not pr.Id.Equals(target.Id)).FirstOrDefault
        If exists IsNot Nothing Then
            e.Description = "Duplicate users are not allowed"
            Return False
        End If
        Return True

    End Function

    Private Shared Function CheckUserUsage(ByVal target As ApprovalGroupUser, ByVal e As RuleArgs) As Boolean

        ''We have to make sure that a user can only be part of a single Approval Group.
        Dim parent = TryCast(target.Parent, ApprovalGroupUserList)
        ' The rule passes when the item sits outside a list, the list has no ApprovalGroup parent,
        ' or that group is inactive. A missing group counts as inactive.
        If parent Is Nothing OrElse Not If(parent.RootParent?.Active, False) Then Return True

        'it gets a little convoluted if we go through the Root parent.
        Dim cmds As New Dictionary(Of String, Object)
        cmds.Add("@ApprovalGroupId", parent.RootParent.Id)
        cmds.Add("@UserId", target.User)

        ' A user id of 0 or below skips the query. Otherwise the query looks only at stored rows:
        ' user 7 saved under group 2 while being added to active group 5 finds a row and fails.
        If target.User > 0 AndAlso
                ScalarCommand.RecordExists(
                            String.Format("SELECT NULL FROM 
                                                                {0} 
                                                                WHERE {1} = @UserId AND 
                                                                {2} <> @ApprovalGroupId",
                                                                "[cr].[ApprovalGroupUser]",
                                                                "UserId",
                                                                "ApprovalGroupId"), cmds) Then
            e.Description = "Each user can only be associated With a single approval group"
            Return False
        End If

        Return True
    End Function


#End Region

#Region "Constructors"

    Private Sub New()
        MyBase.New()
        DisableIEditableObject = True
    End Sub

#End Region

#Region "Factory Methods"

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ApprovalGroupUser
        Return DataPortal.FetchChild(Of ApprovalGroupUser)(edr)
    End Function

    Friend Shared Function GetObject() As ApprovalGroupUser
        Return DataPortal.CreateChild(Of ApprovalGroupUser)()
    End Function


#End Region

#Region "Data Access "

    Protected Overrides Sub Child_Create()

        ' The id is loaded before the base create so that CheckForDuplicateUsers, which tells
        ' siblings apart by id, has a value for the new item.
        MyBase.LoadProperty(_IdProperty, GetNextId())

        MyBase.Child_Create()
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            MyBase.LoadProperty(_IdProperty, .GetInteger("ApprovalGroupUserId"))
            MyBase.LoadProperty(_UserProperty, .GetInteger("UserId"))
        End With
    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure, and the parent id arrives from the list's
    ''' update.
    ''' </summary>
    Private Sub Child_Insert(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(ByVal parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Deletes by this item's own id alone.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal ParentId As Integer)


        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = CM.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cr].[deleteApprovalGroupUser]"
                cmd.Parameters.AddWithValue("@ApprovalGroupUserId", ReadProperty(_IdProperty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal ParentId As Integer)
        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using CMD = CM.Connection.CreateCommand
                CMD.CommandType = CommandType.StoredProcedure
                CMD.CommandText = "[cr].[mergeApprovalGroupUser]"

                ' InputOutput sends the current id and receives the id the procedure leaves in the
                ' parameter. Loading it back gives a newly inserted item its database key, so
                ' later saves and deletes address that row.
                Dim param As New SqlParameter("@ApprovalGroupUserId", SqlDbType.Int) With {
                 .Direction = ParameterDirection.InputOutput, .Value = Id}
                With CMD
                    .Parameters.Add(param)
                    .Parameters.AddWithValue("@ApprovalGroupId", ParentId)
                    .Parameters.AddWithValue("@UserId", User)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()
                    LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
                End With
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
