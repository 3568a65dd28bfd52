' Loads one read-only project record from the [gl].[Project] table, either by its numeric
' ProjectId or by its Code. The lookup by code first runs a scalar query to find the matching
' ProjectId. It then passes that id to the id-based overload, which goes through the CSLA data
' portal into DataPortal_Fetch. That fetch copies at most one row's columns into the registered
' properties. IsValid reports whether a row was actually found, because otherwise every property
' keeps its default value.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core.Cache

Namespace GeneralLedger

<Serializable()> _
Public NotInheritable Class ProjectDetailInfo
    Inherits CalvefenReadOnlyBase(Of ProjectDetailInfo)


#Region " Cache Management "


#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Each registered PropertyInfo lets GetProperty and LoadProperty keep the value in CSLA's
    ''' field manager, and the lambda ties it to the public property of that name.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly _ParentProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentProject)
    Public ReadOnly Property ParentProject() As Integer
        Get
            Return GetProperty(_ParentProjectProperty)
        End Get
    End Property

    ''' <summary>
    ''' This is a plain field rather than a registered property, and only DataPortal_Fetch sets it
    ''' to True, when a row is read; callers can use it to tell a real project from an empty object
    ''' whose Id is 0.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

    ''' <summary>
    ''' The private constructor means instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()

    End Sub


    Public Shared Function GetObject(ByVal Id As Integer) As ProjectDetailInfo

        ' DataPortal.Fetch creates the object and calls the DataPortal_Fetch overload whose
        ' parameter type matches this SingleCriteria.
        Return DataPortal.Fetch(Of ProjectDetailInfo)(New SingleCriteria(Of ProjectDetailInfo, Integer)(Id))

    End Function

    ' Identification of the projectid by projectcode
    Public Shared Function GetObject(ByVal code As String) As ProjectDetailInfo
        Dim projectid As Integer
        ' When no project has the given code, the scalar result is null and GetValueOrDefault
        ' turns it into 0. An unknown code therefore leads to a fetch of ProjectId 0, and the
        ' result has IsValid False unless such a row exists.
        projectid = ScalarCommand.Execute(Of Integer?)(
                        String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                        "ProjectId",
                        "[gl].[Project]",
                        "Code"),
                        "@Code", code).GetValueOrDefault(0)

        ' The code lookup reuses the id overload, so both entry points share one load path.
        Return GetObject(projectid)

    End Function


#End Region


#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProjectDetailInfo, Integer))
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = cm.Connection.CreateCommand()

                cmd.CommandType = CommandType.Text
                ' Only the table and column names are formatted into the SQL, and they are fixed
                ' literals; the id value goes in as a parameter.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProjectId",
                          "[gl].[Project]", "ProjectId")

                cmd.Parameters.AddWithValue("@ProjectId", criteria.Value)


                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        ' Only the first row is read; if the query returns nothing, _isValid stays
                        ' False and no property is loaded.
                        If .Read Then
                            _isValid = True

                            LoadProperty(_IdProperty, .GetInteger("ProjectId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            ' The database column names differ from the property names: IsActive
                            ' fills Active and ParentProjectId fills ParentProject.
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_ParentProjectProperty, .GetInteger("ParentProjectId"))
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class

End Namespace
