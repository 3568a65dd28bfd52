Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataReader
Imports System.Data
Imports System.Windows.Forms
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel

Namespace Common.Enquiry

    <Serializable()> _
    Public MustInherit Class PictureInfoList(Of T As PictureInfoList(Of T))
        Inherits Calvefen.Vision.Platform.Core.CalvefenReadOnlyListBase(Of T, PictureInfo)

#Region " Business Methods "

#Region " Properties "

#End Region

#Region " Constructors "

        Protected Sub New()
            'Force Factory Methods
        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Returns a collection of Picture objects based on a particular ParentId and Type
        ''' </summary>
        ''' <param name="ParentId">The parent object Id</param>
        ''' <param name="type">The type of Parent</param>
        Friend Shared Function GetList(ByVal ParentId As Integer, ByVal type As Type) As T
            Return DataPortal.Fetch(Of T)(New PictureCriteria(ParentId, type))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Populates a collection of PictureInfos
        ''' </summary>
        ''' <param name="criteria">The picture search criteria</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As PictureCriteria)

            Me.IsReadOnly = False
            RaiseListChangedEvents = False
            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    With cmd
                        .CommandType = System.Data.CommandType.Text
                        .CommandText = String.Format("SELECT * 
                                              FROM {0} 
                                              WHERE {1} = @Id AND 
                                                    {2} = @Type 
                                              ORDER BY {3} ASC",
                                              "[cm].[Picture]",
                                              "ParentId",
                                              "ParentTypeFullName",
                                              "SortOrder")

                        .Parameters.AddWithValue("@Id", criteria.ParentId)
                        .Parameters.AddWithValue("@Type", criteria.Type.FullName)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                Me.Add(PictureInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Nested Classes "
        <Serializable()> _
        Private Class PictureCriteria

            Private _parentId As Integer
            Private _type As Type

            Public ReadOnly Property ParentId As Integer
                Get
                    Return _parentId
                End Get
            End Property

            Public ReadOnly Property Type As Type
                Get
                    Return _type
                End Get
            End Property

            Public Sub New(ByVal ParentId As Integer, ByVal type As Type)
                _parentId = ParentId
                _type = type
            End Sub
        End Class
#End Region


#End Region

    End Class

End Namespace
