' Read-only view of one Location, loaded as a root object either by id or by code. Unlike
' Location, a missing row raises no error: DataPortal_Fetch sets IsValid only when it reads a row,
' so callers must check IsValid before trusting the other properties. The code overload turns the
' code into an id with a scalar query and then reuses the id overload.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data


Namespace FixedAssets
''' <summary>
''' LocationDetailInfo.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public NotInheritable Class LocationDetailInfo
    Inherits CalvefenReadOnlyBase(Of LocationDetailInfo)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Managed properties filled with LoadProperty. There are no setters, so values come only from
    ''' DataPortal_Fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Stays False unless the fetch finds a row.
    ''' </summary>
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

    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Root fetch through the data portal, which ends in DataPortal_Fetch with the id as its
    ''' criteria.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As LocationDetailInfo
        Return DataPortal.Fetch(Of LocationDetailInfo)(New SingleCriteria(Of LocationDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    '''  Loads a Location by code
    ''' </summary>
    ''' <param name="code">The code parameter passed to the DataPortal.</param>
    ''' <remarks>This is used in system initialisation.</remarks>
    Public Shared Function GetObject(ByVal code As String) As LocationDetailInfo

        ' Returns no value when no Location has this code.
        Dim Id As Integer? = Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                "                                                    WHERE {2} = @Code", "LocationId", "[fa].[Location]", "Code"), "@Code", code)

        ' An unknown code becomes id 0, so the fetch runs for LocationId 0. If no row has that id,
        ' the result comes back with IsValid False and default property values.
        Return GetObject(Id.GetValueOrDefault(0))

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a <see cref="LocationDetailInfo" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="criteria">The criteria.</param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationDetailInfo, Integer))

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                "                              FROM {0} " & vbCrLf & _
                                                "                              WHERE {1} = @Id", _
                                                "[fa].[Location]", _
                                                "LocationId")

                ' The id is the only value sent as a parameter. The table and column names are
                ' fixed text.
                cmd.Parameters.AddWithValue("@Id", criteria.Value)

                Using Dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                    ' When no row matches, nothing is loaded: Id stays 0, Code and Description
                    ' keep their defaults, Active is False and IsValid remains False.
                    If Dr.Read() Then
                        _isValid = True

                        LoadProperty(_IdProperty, Dr.GetInteger("LocationId"))
                        LoadProperty(_CodeProperty, Dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, Dr.GetString("Description"))
                        LoadProperty(_ActiveProperty, Dr.GetBoolean("IsActive"))

                    End If

                End Using
            End Using

        End Using

    End Sub

#End Region

End Class
End Namespace
