' Holds the case file links of one parent record as a CSLA child list of CaseFileStore items.
' GetList either starts an empty list for a parent that is not stored or fetches the parent's
' links, turning each row into an item through CaseFileStore.GetObject. Callers add links by case
' file id or number through AddNew, which avoids duplicates. RefreshList asks the database for
' links beyond the ones already held or deleted. On save, Child_Update turns the parent object
' into the id and type that each item's Child_Insert needs.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement

    <Serializable()>
    Public Class CaseFileStoreList
        Inherits CalvefenBusinessListBase(Of CaseFileStoreList, CaseFileStore)

#Region " Business Methods "

        ''' <summary>
        ''' Returns the item already holding this case file if there is one, so adding an id twice
        ''' leaves one item; with an item whose CaseFile is 42, AddNew(42) returns it without a
        ''' database call. Otherwise a new item is built from the database and added.
        ''' </summary>
        Public Overloads Function AddNew(CaseFileId As Integer) As CaseFileStore
            Dim item = Me.FirstOrDefault(Function(obj) obj.CaseFile = CaseFileId)

            If item Is Nothing Then
                item = CaseFileStore.GetObject(CaseFileId)
                MyBase.Add(item)
            End If

            Return item
        End Function

        ''' <summary>
        ''' Always builds an item through the number lookup first and then defers to the id
        ''' overload, so the duplicate check uses that item's CaseFile and the item built here is
        ''' not itself added.
        ''' </summary>
        Public Overloads Function AddNew(CaseFileNumber As String) As CaseFileStore
            Dim cf = CaseFileStore.GetObject(CaseFileNumber)
            Return AddNew(cf.CaseFile)
        End Function

        ''' <summary>
        ''' Sends the Ids of current and deleted items as comma-separated strings along with the
        ''' parent, and appends each returned row as a new item; items already in the list are left
        ''' as they are.
        ''' </summary>
        Public Sub RefreshList(ParentId As Integer, ParentType As Type)

            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[updateCaseFileStoreInfo]"
                    sqlCommand.Parameters.AddTableParameter("@CaseFilesExisting", Me.Items.ToList.Select(Function(obj) obj.Id.ToString).ToDelimeterSeparatedString(","))
                    sqlCommand.Parameters.AddTableParameter("@CaseFilesDeleted", Me.DeletedList.Select(Function(obj) obj.Id.ToString).ToDelimeterSeparatedString(","))
                    sqlCommand.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    sqlCommand.Parameters.AddWithValue("@ParentId", ParentId)

                    Using edr As New ExtendedSafeDataReader(sqlCommand.ExecuteReader)
                        While edr.Read
                            Me.Add(CaseFileStore.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
        End Sub

#End Region


#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' A ParentId below 1, such as 0, gives an empty list without a database call; any other
        ''' value loads the parent's links through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetList(ParentId As Integer, ParentType As Type) As CaseFileStoreList
            If ParentId < 1 Then
                Return DataPortal.CreateChild(Of CaseFileStoreList)
            Else
                Return DataPortal.FetchChild(Of CaseFileStoreList)(ParentId, ParentType)
            End If

        End Function

        ''' <summary>
        ''' Returns True when the procedure returns at least one row for the parent and False when
        ''' it returns none; the row's contents are not read.
        ''' </summary>
        Friend Shared Function Exists(ParentId As Integer, ParentType As Type) As Boolean

            ' value to return
            Dim returnValue As Boolean

            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[getCaseFileExist]"
                    sqlCommand.Parameters.AddWithValue("@ParentId", ParentId)
                    sqlCommand.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    Using edr As New ExtendedSafeDataReader(sqlCommand.ExecuteReader)
                        If edr.Read() Then
                            returnValue = True
                        Else
                            returnValue = False
                        End If
                    End Using
                End Using
            End Using

            Return returnValue

        End Function

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ParentId As Integer, ParentType As Type)

            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[getCaseFileStoreInfo]"
                    sqlCommand.Parameters.AddWithValue("@ParentId", ParentId)
                    sqlCommand.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                    Using edr As New ExtendedSafeDataReader(sqlCommand.ExecuteReader)
                        While edr.Read
                            Me.Add(CaseFileStore.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Normalizes what the parent passes so that each item's Child_Insert receives a parent id
        ''' and a type; with any other argument shape the base update is skipped, so no item is
        ''' inserted or deleted.
        ''' </summary>
        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)

            ' A parent that implements IHasId passes itself; its Id and runtime type are used, so
            ' a parent with Id 7 gives 7 and that parent's type.
            If parameters(0) IsNot Nothing AndAlso TypeOf parameters(0) Is IHasId Then

                MyBase.Child_Update(DirectCast(parameters(0), IHasId).Id, parameters(0).GetType)

            ElseIf parameters.Count = 2 AndAlso
                TypeOf parameters(0) Is Integer AndAlso
                TypeOf parameters(1) Is Type Then

                ' Arguments already in the Integer and Type form are passed through unchanged.
                MyBase.Child_Update(parameters)

            End If

        End Sub

#End Region

    End Class

End Namespace
