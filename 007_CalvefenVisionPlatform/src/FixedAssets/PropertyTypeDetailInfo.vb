Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.Helpers
Imports Csla.Data
Imports Calvefen.Vision.Platform.FixedAssets
Imports System.Data.SqlClient

Namespace FixedAssets
	''' <summary>
	''' Read only object representing a property type detail.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class PropertyTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of PropertyTypeDetailInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Values are held in registered properties and filled only through LoadProperty in
        ''' DataPortal_Fetch. When no row is found they all stay at their defaults (0, Nothing,
        ''' False).
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Read-only copy of the Code column that PropertyType requires and keeps unique.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets the Description value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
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
        ''' Stays False until DataPortal_Fetch reads a row. A missing row leaves a usable object
        ''' rather than throwing, so callers test this flag instead of catching an exception.
        ''' </summary>
        Private _isValid As Boolean = False

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so objects come only from the GetObject factories through
        ''' the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Gets the property type with the specified Id.
        ''' </summary>
        ''' <param name="id">Property Type Id</param>
        ''' <returns></returns>
        Public Shared Function GetObject(ByVal Id As Integer) As PropertyTypeDetailInfo

            ' DataPortal.Fetch calls the private DataPortal_Fetch with this Id wrapped in a
            ' SingleCriteria.
            Return DataPortal.Fetch(Of PropertyTypeDetailInfo)(New SingleCriteria(Of PropertyTypeDetailInfo, Integer)(Id))

        End Function

        ''' <summary>
        ''' Returns the property type with the specified code. If the property type does 
        ''' not exist in the DB, an IsValid = False detail object is returned.
        ''' </summary>
        ''' <param name="code">Property Type Code</param>
        ''' <returns></returns>
        Public Shared Function GetObject(ByVal code As String) As PropertyTypeDetailInfo

            ' A code with no match gives Nothing, and GetValueOrDefault turns it into Id 0. The
            ' fetch then looks for PropertyTypeId 0, so IsValid is False unless a row with that
            ' key exists. For example, an unknown code "XYZ" ends up as GetObject(0).
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "PropertyTypeId", "[fa].[PropertyType]", "Code"), "@Code", code)

            Return GetObject(id.GetValueOrDefault())

        End Function


        ''' <summary>
        ''' Reads at most the first row for the Id. Unlike PropertyType's fetch, it throws nothing
        ''' when the row is missing and does not load the audit columns.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PropertyTypeDetailInfo, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[PropertyType]", "PropertyTypeId")
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        With dr
                            If .Read Then
                                ' The flag is set in the same branch as the values, so IsValid
                                ' True means every property came from the row.
                                _isValid = True
                                Me.LoadProperty(_IdProperty, .GetInteger("PropertyTypeId"))
                                Me.LoadProperty(_CodeProperty, .GetString("Code"))
                                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                                Me.LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub


#End Region

	End Class

End Namespace
