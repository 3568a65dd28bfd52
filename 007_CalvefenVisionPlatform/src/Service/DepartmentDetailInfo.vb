' Gives a read-only snapshot of one department's code, description and active flag, fetched by id
' through [sv].[getDepartment] or by code through a scalar lookup that resolves the id first.
' Unlike the editable Department, a missing row does not throw: the object comes back with default
' values and IsValid False, so callers check IsValid before using the data. No audit fields are
' loaded.
Imports Csla
Imports Csla.Core

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Service
    <Serializable()>
    Public NotInheritable Class DepartmentDetailInfo
        Inherits CalvefenReadOnlyBase(Of DepartmentDetailInfo)

#Region " Business Properties and Methods "

#Region " Properties "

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

        ''' <summary>
        ''' _isValid starts False and becomes True only when getDepartment returns a row, so IsValid
        ''' is the only sign that the other properties hold real data.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Wraps the id in SingleCriteria so the data portal routes the call to DataPortal_Fetch
        ''' below.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As DepartmentDetailInfo
            Return DataPortal.Fetch(Of DepartmentDetailInfo)(New SingleCriteria(Of DepartmentDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Resolves the code with a parameterized scalar query. When no row matches,
        ''' GetValueOrDefault turns Nothing into 0 and the id overload runs with 0. Unless
        ''' getDepartment returns a row for 0, the result has IsValid False and no exception is
        ''' raised.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As DepartmentDetailInfo
            Return DepartmentDetailInfo.GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                         "DepartmentId",
                                                         "[sv].[Department]",
                                                         "Code"
                                                         ),
                                                         "@Code",
                                                          code
                                                         ).GetValueOrDefault(0)
                                                         )
        End Function

#End Region

#Region " Database Interaction "

#Region " Data-Access Methods "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepartmentDetailInfo, Integer))

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Uses the same procedure and column names as Department's fetch, but reads
                    ' only the four display fields.
                    cmd.CommandText = "[sv].[getDepartment]"
                    cmd.Parameters.AddWithValue("@DepartmentId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' An empty result is not an error here. Id stays 0, Code and
                            ' Description stay Nothing, Active stays False, and IsValid stays
                            ' False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("DepartmentId"))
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

#End Region

    End Class
End Namespace
