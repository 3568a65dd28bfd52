Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace ContactManagement
    ''' <summary>
    ''' A case file sub category and the ids of the case file categories it may be used on.
    ''' </summary>
    <Serializable()> _
    Public Class CaseFileSubCategory
        Inherits CalvefenBusinessBase(Of CaseFileSubCategory)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        Private Shared ReadOnly _CaseFileCategoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CaseFileCategories)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Comma-separated ids of the linked case file categories; "-2" when none is linked.
        ''' </summary>
        Public ReadOnly Property CaseFileCategories As String
            Get
                Return GetProperty(_CaseFileCategoriesProperty)
            End Get
        End Property

        Private Sub New()
            ' require use of factory methods
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CaseFileSubCategory, Integer))
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT SC.CaseFileSubCategoryId, ISNULL(STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CaseFileCategoryId) FROM [crm].[CaseFileSubCategoryCaseFile] C WHERE SC.CaseFileSubCategoryId = C.CaseFileSubCategoryId FOR XML PATH('')), 1, 1, ''), '-2') AS CaseFileCategories FROM [crm].[CaseFileSubCategory] SC WHERE SC.CaseFileSubCategoryId = @CaseFileSubCategoryId"
                    cmd.Parameters.AddWithValue("@CaseFileSubCategoryId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(CaseFileSubCategory))
                        LoadProperty(_IdProperty, dr.GetInteger("CaseFileSubCategoryId"))
                        LoadProperty(_CaseFileCategoriesProperty, dr.GetString("CaseFileCategories"))
                    End Using
                End Using
            End Using
        End Sub

    End Class
End Namespace
