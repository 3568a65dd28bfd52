Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory

    ''' <summary>
    ''' Read-only summary of one product group, built only from a row of the group list query. The
    ''' private constructor leaves creation to the data portal.
    ''' </summary>
    <Serializable()> _
    Public Class ProductGroupInfo : Inherits CalvefenReadOnlyBase(Of ProductGroupInfo)

#Region " Business Properties & Methods "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _isActive As Boolean
        ''' <summary>
        ''' The unique Id of the inventory ProductGroup.ProductGroupId.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A System.Integer</returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property
        ''' <summary>
        '''  The short alphanumeric code assigned to this Product Group.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A System.String.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property
        ''' <summary>
        ''' The textual description provided for this Product Group.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A System.String</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        ''' <summary>
        ''' States whether this Product Group is marked as enabled/active.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A System.Boolean.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Constructor prohibited for general usage.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Retrieves an existing <see cref="ProductGroupInfo">ProductGroupInfo</see>
        ''' object from the <see cref="ProductGroupInfoList">ProductGroupInfoList</see>.
        ''' </summary>
        ''' <param name="dr">An open {System.Data.SqlClient.SqlDataReader} connected to the source of the object data.</param>
        ''' <returns>A <see cref="ProductGroupInfo">ProductGroupInfo</see> object.</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductGroupInfo

            ' The caller must already have moved the reader onto a row with Read. This call copies
            ' that row's columns and does not advance the reader.
            Return DataPortal.FetchChild(Of ProductGroupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a ProductGroupInfo object from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            ' These column names must match the ones ProductGroupInfoList selects, or the fetch
            ' fails for every row.
            With dr
                _Id = .GetInteger("ProductGroupId")

                _Code = .GetString("Code")

                _Description = .GetString("Description")

                _isActive = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
