' Editable child list of DocumentStore items that belong to one parent, identified by its id and
' the full name of its type. GetList creates an empty list for an unsaved parent and otherwise
' fetches the stored rows. AddNew and RemoveItem keep the per-item size warning current, because
' each item's CheckAdditionSize rule sums over the whole list. Child_Update turns the parent
' argument into the id and type that each item's insert or update needs.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common

    <Serializable()> _
    Public NotInheritable Class DocumentStoreList
        Inherits CalvefenBusinessListBase(Of DocumentStoreList, DocumentStore)

#Region "Constructor"

        Private Sub New()
        End Sub

        Friend Shared Function GetList(ByVal ParentId As Integer, _
                                                ByVal ParentType As Type) As DocumentStoreList

            ' An Id below 1 means the parent has not been saved, so there is nothing to fetch.
            If ParentId < 1 Then
                Return DataPortal.CreateChild(Of DocumentStoreList)()
            Else
                Return DataPortal.FetchChild(Of DocumentStoreList)(ParentId, ParentType)
            End If

        End Function

#End Region

#Region "Actions"

        Friend Shared Function Exists(ByVal ParentId As Integer, ByVal ParentType As Type) As Boolean
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getDocumentExist]"
                    cmd.Parameters.AddWithValue("@ParentId", ParentId)
                    cmd.Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Any returned row counts as existing; the row's contents are not read.
                        If dr.Read Then
                            Return True
                        End If
                    End Using
                End Using
            End Using
            Return False
        End Function

        Public Sub AddNew(ByVal FilePath As String)
            Dim NI As DocumentStore = DocumentStore.GetObject()
            ' The item is added before loading because LoadFromFile reaches its siblings through
            ' ParentList. If loading fails, the item is taken back out and the error is rethrown.
            Add(NI)
            Try
                NI.LoadFromFile(FilePath)
            Catch ex As System.Exception
                Remove(NI)
                Throw
            End Try


        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)

            ' Removing an item lowers the list total, so each remaining item rechecks its size
            ' warning.
            For Each NI As DocumentStore In Me
                'Recalculate the items.
                NI.CheckRules(DocumentStore._FileSizeProperty)
            Next

        End Sub

#End Region

#Region "Data Access"

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal ParentId As Integer, _
                                                ByVal ParentType As Type)
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getDocumentInfo]"
                    cmd.Parameters.AddWithValue("@ParentId", ParentId)
                    cmd.Parameters.AddWithValue("@Type", ParentType.FullName)

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Add(DocumentStore.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)

            ' A parent object implementing IHasId supplies its Id and runtime type. An (Integer,
            ' Type) pair is passed through as given. Any other arguments save nothing.
            If parameters(0) IsNot Nothing AndAlso TypeOf parameters(0) Is IHasId Then
                MyBase.Child_Update(CType(parameters(0), IHasId).Id, parameters(0).GetType)
            ElseIf parameters.Count = 2 AndAlso TypeOf (parameters(0)) Is Integer AndAlso TypeOf parameters(1) Is Type Then
                MyBase.Child_Update(parameters)
            End If
        End Sub

#End Region

    End Class

End Namespace
