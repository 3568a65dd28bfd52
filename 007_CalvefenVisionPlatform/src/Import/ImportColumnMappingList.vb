Imports Csla

Namespace Import
    ''' <summary>
    ''' Represents a list of mappings between object 
    ''' properties and the columns of data being imported.
    ''' </summary>
    <Serializable()> _
    Public Class ImportColumnMappingList
        Inherits CalvefenBusinessListBase(Of ImportColumnMappingList, ImportColumnMapping)

#Region " Properties "

        ' Gets a list of properties selected for importing.
        Public ReadOnly Property SelectedMappings() As ImportColumnMappingList
            Get
                ' A new list is built on each read. Adding to or removing from the result does not
                ' change this list.
                Return New ImportColumnMappingList(Me.Where(Function(p) p.IsSelected = True))
            End Get
        End Property

#End Region

#Region " Basic Methods "

        ''' <summary>
        ''' Allows creating an instance with specific objects 
        ''' for inclusion in the list.
        ''' </summary>
        ''' <param name="mappings"></param>
        ''' <remarks></remarks>
        Private Sub New(ByVal mappings As IEnumerable(Of ImportColumnMapping))
            MyBase.AddRange(mappings)
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Checks whether property with the specified field name exists
        ''' within the current list and if true returns the item
        ''' </summary>
        ''' <param name="fieldname"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Contains(ByVal fieldname As String) As ImportColumnMapping
            For Each prop In Me
                ' Returns the first mapping whose ImportColumnName matches exactly and
                ' case-sensitively, rather than a Boolean. Returns Nothing when absent.
                If prop.ImportColumnName.Equals(fieldname) Then
                    Return prop
                End If
            Next
            Return Nothing
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Gets an empty list of column mappings.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetList() As ImportColumnMappingList
            ' The fetch loads nothing, so this always returns an empty list for the caller to
            ' fill.
            Return DataPortal.Fetch(Of ImportColumnMappingList)()
        End Function

        Private Sub New()
            ' for object factory
        End Sub

        Private Overloads Sub DataPortal_Fetch()
            ' Do nothing
        End Sub

#End Region

    End Class

End Namespace
