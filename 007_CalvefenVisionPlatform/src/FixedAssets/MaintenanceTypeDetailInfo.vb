' Gives a read-only snapshot of one [fa].[MaintenanceType] row, found by Id or by Code, with the
' Id, code, description and active flag held in CSLA managed properties. Both factory methods end
' in the same data portal fetch by Id; the code overload first looks the Id up with a scalar
' query. Unlike the editable MaintenanceType, a missing row does not throw: the object comes back
' with default values and IsValid left False, so callers must check IsValid before trusting the
' other properties.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
    ''' <summary>
    ''' Represents the detail object of the MaintenanceType business object.
    ''' LookupInfo object to support child-parent relationships.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MaintenanceTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of MaintenanceTypeDetailInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Me.GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return Me.GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me.GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                Return Me.GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' This is set to True only when the fetch finds a row; the default False marks an object
        ''' whose Id or code matched nothing.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

        ''' <summary>
        ''' Loads a MaintenanceTypeDetailInfo object from the database.
        ''' </summary>
        ''' <param name="Id">The ID of the MaintenanceType to retrieve</param>
        ''' <returns>A MaintenanceTypeDetailInfo object.</returns>
        Public Overloads Shared Function GetObject(ByVal Id As Integer) As MaintenanceTypeDetailInfo
            ' The Id travels in a SingleCriteria, which the data portal routes to the
            ' DataPortal_Fetch overload that takes that criteria type.
            Return DataPortal.Fetch(Of MaintenanceTypeDetailInfo)(New SingleCriteria(Of MaintenanceTypeDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Loads a MaintenanceTypeDetailInfo object from the database.
        ''' </summary>
        ''' <param name="code">The Code of the MaintenanceType to retrieve</param>
        ''' <returns>A MaintenanceTypeDetailInfo object.</returns>
        Public Overloads Shared Function GetObject(ByVal code As String) As MaintenanceTypeDetailInfo
            ' An unknown code gives an empty Integer?, which GetValueOrDefault turns into 0, so
            ' the object is fetched by Id 0 and stays invalid unless a row actually has that Id.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "MaintenanceTypeId", "[fa].[MaintenanceType]", "Code"), "@Code", code).GetValueOrDefault(0I))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a MaintenanceTypeDetailInfo object from the database.
        ''' </summary>
        ''' <param name="criteria">The criteria to retrieve</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MaintenanceTypeDetailInfo, Integer))

            ' This uses the same query as the editable class, but only the four displayed columns
            ' are loaded and no audit fields are read.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[MaintenanceType]", "MaintenanceTypeId")

                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With sdr
                            ' When no row comes back, nothing is loaded and no exception is
                            ' raised, so the properties keep their defaults.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("MaintenanceTypeId"))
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
