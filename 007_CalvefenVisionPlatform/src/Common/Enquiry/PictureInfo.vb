' Holds a read-only picture record copied from one row of an ExtendedSafeDataReader. GetObject
' passes the reader to DataPortal.FetchChild, which calls Child_Fetch. Child_Fetch copies the
' PictureId, Description, Picture and SortOrder columns into registered properties. The caller
' must already have moved the reader onto a row. Unlike DocumentStoreInfo, which queries its file
' bytes on first access, this class loads the picture bytes together with the row.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    ''' <summary>
    ''' Provides a read only view of the picture data 
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class PictureInfo
        Inherits Core.CalvefenReadOnlyBase(Of PictureInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Gets a unique identifier for this object
        ''' </summary>
        ''' <value>The primary key</value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each registered PropertyInfo is the key that GetProperty reads and LoadProperty writes.
        ''' It is shared by all instances, and the values are kept per object.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id())

        ''' <summary>
        ''' Gets a Description
        ''' </summary>
        ''' <value>The Description</value>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description())

        ''' <summary>
        ''' Gets a SortOrder
        ''' </summary>
        ''' <value>The SortOrder</value>
        Public ReadOnly Property SortOrder() As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder())

        ''' <summary>
        ''' Gets a Picture
        ''' </summary>
        ''' <value>The Picture</value>
        Public ReadOnly Property Picture() As Byte()
            Get
                Return GetProperty(_PictureProperty)
            End Get
        End Property
        Private Shared ReadOnly _PictureProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Picture())

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances only come from the data portal through
        ''' GetObject.
        ''' </summary>
        Private Sub New()
            'Force Factory Methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend limits creation to code in the same assembly. That code is expected to own the
        ''' reader and its loop.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PictureInfo
            Return DataPortal.FetchChild(Of PictureInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' These column names must match the columns of whatever query feeds the reader, or
                ' the reads fail.
                LoadProperty(_IdProperty, .GetInteger("PictureId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The raw value is cast directly to a byte array, so the column must hold binary
                ' data rather than some other type.
                LoadProperty(_PictureProperty, CType(.GetValue("Picture"), Byte()))
                ' SortOrder is only stored here. Nothing in this class orders pictures by it.
                LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
            End With
        End Sub

#End Region

#End Region

    End Class

End Namespace
