' Keeps a CSLA child list of ActivityStore objects that belong to one parent, which is identified
' by an integer id together with the parent's Type, whose full name is sent to the database.
' GetList returns an empty list for a parent id below 1 and otherwise loads rows through
' Child_Fetch. Child_Update turns whatever the parent passes into the same (id, type) pair before
' the base class saves. The AddNew overloads add each Activity value at most once. RefreshList and
' Exists call their own stored procedures for the same parent pair.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement

    <Serializable()>
    Public Class ActivityStoreList : Inherits CalvefenBusinessListBase(Of ActivityStoreList, ActivityStore)
        Public Function AddNew(ByVal ActivityId As Integer) As ActivityStore
            ' Looks for an item that already has this Activity value, so a repeated call returns
            ' that item and the list gains no duplicate.
            Dim res = Me.Where(Function(obj) obj.Activity = ActivityId).FirstOrDefault

            If res Is Nothing Then
                res = ActivityStore.GetObject(ActivityId)
                Me.Add(res)
            End If

            Return res
        End Function

        ''' <summary>
        ''' The object fetched by number is used only to learn its Activity id; the integer overload
        ''' then returns the list's existing entry or fetches by id and adds it.
        ''' </summary>
        Public Function AddNew(ByVal ActivityNumber As String) As ActivityStore
            Dim newObj = ActivityStore.GetObject(ActivityNumber)
            Return AddNew(newObj.Activity)
        End Function

        ''' <summary>
        ''' Sends the current and deleted item ids to the procedure and appends every row it
        ''' returns; the list is not cleared first, so returned rows sit after the items already
        ''' present.
        ''' </summary>
        Public Sub RefreshList(ByVal ParentId As Integer, ByVal ParentType As Type)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[updateActivityStoreInfo]"
                    ' Ids are joined with commas, so items with Id 3 and 7 are sent as "3,7".
                    cmd.Parameters.AddTableParameter("@ActivitiesExisting", (From obj In Me.Items.ToList Select id = obj.Id.ToString).ToDelimeterSeparatedString(","))
                    ' DeletedList holds items removed from the list but not yet deleted in the
                    ' database.
                    cmd.Parameters.AddTableParameter("@ActivitiesDeleted", (From obj In Me.DeletedList Select id = obj.Id.ToString).ToDelimeterSeparatedString(","))
                    cmd.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    cmd.Parameters.AddWithValue("@ParentId", ParentId)
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read
                            Me.Add(ActivityStore.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using
        End Sub

#Region " Shared Factory Methods "


        Private Sub New()
            ' require use of factory Methods
        End Sub

        ''' <summary>
        ''' A parent id of 0 or less means the parent has no stored id yet, so an empty child list
        ''' is created instead of querying.
        ''' </summary>
        Friend Shared Function GetList(ByVal ParentId As Integer, ByVal ParentType As Type) As ActivityStoreList
            If ParentId < 1 Then
                Return Csla.DataPortal.CreateChild(Of ActivityStoreList)()
            Else
                Return Csla.DataPortal.FetchChild(Of ActivityStoreList)(ParentId, ParentType)
            End If
        End Function

        ''' <summary>
        ''' Returns True as soon as the procedure yields one row, without reading its columns; an
        ''' empty result gives False.
        ''' </summary>
        Friend Shared Function Exists(ByVal ParentId As Integer, ByVal ParentType As Type) As Boolean
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getActivityExist]"
                    cmd.Parameters.AddWithValue("@ParentId", ParentId)
                    cmd.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If reader.Read Then
                            Return True
                        End If
                    End Using
                End Using
            End Using

            Return False
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Runs through the data portal from GetList; each reader row becomes one ActivityStore
        ''' child.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal ParentId As Integer, ByVal ParentType As Type)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getActivityStoreInfo]"
                    cmd.Parameters.AddWithValue("@ParentId", ParentId)
                    cmd.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read
                            Me.Add(ActivityStore.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A parent object that implements IHasId is reduced to its Id and runtime type, which
        ''' matches the (ParentId, ParentType) form used by Child_Fetch.
        ''' </summary>
        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            If parameters(0) IsNot Nothing AndAlso TypeOf parameters(0) Is IHasId Then
                MyBase.Child_Update(DirectCast(parameters(0), IHasId).Id, parameters(0).GetType)
            Else
                ' Parameters already in (Int32, Type) form are passed on unchanged; any other
                ' shape skips the base update entirely.
                If parameters.Count = 2 AndAlso TypeOf parameters(0) Is Int32 AndAlso TypeOf parameters(1) Is Type Then
                    MyBase.Child_Update(parameters)
                End If
            End If

        End Sub
#End Region

    End Class

End Namespace
