' A read-only snapshot of one area, fetched by Id through [sv].[getArea], or by code after first
' resolving the Id with a scalar query. A missing row does not throw. Instead, the object comes
' back with default values and IsValid left False, so callers test IsValid before using the data.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Service

<Serializable()>
Public NotInheritable Class AreaDetailInfo
    Inherits CalvefenReadOnlyBase(Of AreaDetailInfo)

#Region " Properties "


    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' Becomes True only when the fetch actually reads a row.
    ''' </summary>
    Private _isValid As Boolean = False

    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property


#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Public Shared Function GetObject(Id As Integer) As AreaDetailInfo
        Return DataPortal.Fetch(Of AreaDetailInfo)(New SingleCriteria(Of AreaDetailInfo, Integer)(Id))
    End Function

    Public Shared Function GetObject(ByVal code As String) As AreaDetailInfo
        Dim kResult As Nullable(Of Integer) = Data.ScalarCommand.Execute(Of Integer?)(
            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "AreaId", "[sv].[Area]", "Code"),
            "@Code", code)
        ' An unmatched code becomes a fetch for Id 0, and IsValid then reports whether
        ' [sv].[getArea] returned a row for that Id.
        Return GetObject(kResult.GetValueOrDefault(0))
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AreaDetailInfo, Integer))

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                ' This second assignment overrides the Text setting above, so the command runs as
                ' a stored procedure.
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[getArea]"

                cm.Parameters.AddWithValue("@AreaId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(cm.ExecuteReader)
                    With dr
                        ' Only the first row is read; if there is none, the properties keep their
                        ' defaults.
                        If .Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, .GetInteger("AreaId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        End If
                    End With
                End Using

            End Using
        End Using

    End Sub
#End Region

End Class

End Namespace
