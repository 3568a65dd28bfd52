' Editable child list of Picture objects owned by a parent, keyed in [cm].[Picture] by the
' parent's id and its type's full name. GetList returns an empty new list for an unsaved parent
' (id below 1); otherwise Child_Fetch loads the rows in ascending SortOrder. MoveNext and
' MovePrevious reorder an item by removing it and inserting a copy at the new position. They then
' mark the shifted items dirty so that the next save writes them again. Child_Update reduces its
' arguments to the same (id, type) pair before passing them to the base update.
Imports System.Data
Imports System.Data.SqlClient
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Common

    <Serializable()> _
    Public NotInheritable Class PictureList
        Inherits Core.CalvefenBusinessListBase(Of PictureList, Picture)


#Region " Business Methods "

        ''' <summary>
        ''' Used by data binding's AddNew: creates a picture with the parameterless GetObject and
        ''' appends it at the end of the list.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim newItem As Picture = Picture.GetObject()
            Add(newItem)
            Return newItem
        End Function

        ''' <summary>
        ''' Acts only when the picture is not already last. For example, with A,B,C, moving A
        ''' removes it (B,C), inserts its copy at index 1 (B,A',C), and marks indexes 0 to 2 dirty.
        ''' </summary>
        Public Sub MoveNext(ByVal Picture As Picture)
            Dim iIndex As Integer = Me.IndexOf(Picture)

            If iIndex < Me.Count - 1 Then

                ' Removing an item from an editable CSLA list records the original in DeletedList.
                ' It is taken out again after the loop so that the save does not delete it.
                Me.Remove(Picture)
                ' A copy is inserted because the removed original now carries the deleted state
                ' that Remove gave it.
                Me.Insert(iIndex + 1, Picture.Copy)

                ' Marks every item from the old index to the end dirty, so each one is saved again
                ' at its new position.
                For i As Integer = iIndex To Me.Count - 1

                    Me(i).MarkAsDirty()

                Next

                Me.DeletedList.Remove(Picture)

            End If

        End Sub

        ''' <summary>
        ''' Mirror of MoveNext: acts only when the picture is not already first, and inserts the
        ''' copy one index earlier.
        ''' </summary>
        Public Sub MovePrevious(ByVal Picture As Picture)
            Dim iIndex As Integer = Me.IndexOf(Picture)

            If iIndex > 0 Then

                Me.Remove(Picture)
                Me.Insert(iIndex - 1, Picture.Copy)

                For i As Integer = iIndex To Me.Count - 1

                    Me(i).MarkAsDirty()

                Next

                Me.DeletedList.Remove(Picture)

            End If


        End Sub

#End Region

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal ParentId As Integer, _
                                       ByVal ParentType As Type) As PictureList
            ' A parent id below 1 means the parent has no stored row yet, so an empty new list is
            ' created without querying the database.
            If ParentId < 1 Then
                Return DataPortal.CreateChild(Of PictureList)()
            Else
                Return DataPortal.FetchChild(Of PictureList)(ParentId, ParentType)
            End If
        End Function

        ''' <summary>
        ''' True when at least one picture row matches the parent's id and type full name. Only the
        ''' fixed table and column names are formatted into the SQL; both values travel as
        ''' parameters.
        ''' </summary>
        Friend Shared Function Exists(ByVal ParentId As Integer, _
                                      ByVal ParentType As Type) As Boolean
            Return ScalarCommand.RecordExists( _
                        String.Format("SELECT NULL FROM {0} 
                                          WHERE {1} = @ParentId AND 
                                          {2} = @ParentType", _
                                    "[cm].[Picture]", _
                                    "ParentId", _
                                    "ParentTypeFullName"), _
                        New Dictionary(Of String, Object) _
                        From {{"@ParentType", ParentType.FullName}, _
                              {"@ParentId", ParentId}})
        End Function

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Shadows and delegates to the base creation so that the data portal finds a Child_Create
        ''' on this class.
        ''' </summary>
        Private Shadows Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The nested Using blocks dispose the reader, the command and the platform connection
        ''' manager in that order. Ordering by SortOrder makes list positions follow the stored
        ''' order that the move methods rewrite.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal ParentId As Integer, _
                                        ByVal ParentType As Type)
            Using SqlConnection As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command As SqlCommand = SqlConnection.Connection.CreateCommand
                    Command.CommandType = CommandType.Text

                    Command.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id AND 
                                    {2} = @Type 
                              ORDER BY {3} ASC", _
                                "[cm].[Picture]", _
                                "ParentId", _
                                "ParentTypeFullName", _
                                "SortOrder")

                    Command.Parameters.AddWithValue("@Id", ParentId)
                    Command.Parameters.AddWithValue("@Type", ParentType.FullName)

                    Using Reader As ExtendedSafeDataReader = _
                        New ExtendedSafeDataReader(Command.ExecuteReader)
                        While Reader.Read
                            Add(Picture.GetObject(Reader))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A parent object implementing IHasId is turned into its Id and runtime type, the same key
        ''' GetList uses. An argument pair of (Integer, Type) is passed through unchanged. Any other
        ''' argument shape updates nothing.
        ''' </summary>
        Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)

            If parameters(0) IsNot Nothing AndAlso _
                TypeOf parameters(0) Is IHasId Then

                MyBase.Child_Update(DirectCast(parameters(0), Core.IHasId).Id, _
                            parameters(0).GetType)
            ElseIf parameters.Count = 2 AndAlso _
                   TypeOf parameters(0) Is Integer AndAlso _
                    TypeOf parameters(1) Is Type Then

                MyBase.Child_Update(parameters)

            End If
        End Sub


#End Region

    End Class

End Namespace
