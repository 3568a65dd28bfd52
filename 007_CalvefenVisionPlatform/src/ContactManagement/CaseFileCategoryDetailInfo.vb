Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace ContactManagement

    ''' <summary>
    ''' Read-only snapshot of one case file category. A lookup that finds no row still returns an
    ''' object, with IsValid False.
    ''' </summary>
    <Serializable()> _
    Public Class CaseFileCategoryDetailInfo
        Inherits CalvefenReadOnlyBase(Of CaseFileCategoryDetailInfo)

        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As CaseFileCategoryDetailInfo) c.Id)
        Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As CaseFileCategoryDetailInfo) c.Code)
        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As CaseFileCategoryDetailInfo) c.Description)
        Private Shared ReadOnly _ActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As CaseFileCategoryDetailInfo) c.Active)
        Private _isValid As Boolean = False

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(id As Integer) As CaseFileCategoryDetailInfo
            Return DataPortal.FetchChild(Of CaseFileCategoryDetailInfo)(id)
        End Function

        Private Sub Child_Fetch(Id As Integer)
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[crm].[CaseFileCategory]", "CaseFileCategoryId")
                    cmd.Parameters.AddWithValue("@Id", Id)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("CaseFileCategoryId"))
                            LoadProperty(_CodeProperty, dr.GetString("Code"))
                            LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        End If
                    End Using
                End Using
            End Using
        End Sub

    End Class
End Namespace
