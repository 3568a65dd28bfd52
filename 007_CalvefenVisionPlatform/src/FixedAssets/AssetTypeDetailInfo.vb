' Read-only view of one asset type row, holding the code, description and active flag but none of
' the audit fields. It is loaded by key, or by code through a key lookup, using the same query
' shape as AssetType. A key with no matching row does not throw. The object comes back with
' IsValid False and default property values, so callers must check IsValid instead of catching an
' exception.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security

Namespace FixedAssets

    <Serializable()> _
    Public NotInheritable Class AssetTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of AssetTypeDetailInfo)

#Region " Business Methods "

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

#End Region

        ''' <summary>
        ''' Stays False unless DataPortal_Fetch reads a row, and it is the only sign of a missing
        ''' record.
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
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' Gets a "this" object based on the
        ''' specified unique identifier.
        ''' </summary>
        ''' <param name="Id">The unique identifier.</param>
        ''' <returns>A "this" object.</returns>
        Public Overloads Shared Function GetObject(ByVal Id As Integer) As AssetTypeDetailInfo
            ' Passes the key to the data portal, which runs DataPortal_Fetch with it.
            Return DataPortal.Fetch(Of AssetTypeDetailInfo)(New SingleCriteria(Of AssetTypeDetailInfo, Integer)(Id))
        End Function

        Public Overloads Shared Function GetObject(ByVal code As String) As AssetTypeDetailInfo
            ' An unknown code yields no value, which GetValueOrDefault turns into key 0. That
            ' fetch then gives IsValid False unless a row with AssetTypeId 0 exists.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "AssetTypeId", "[fa].[AssetType]", "Code"), "@Code", code).GetValueOrDefault(0))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the business object properties from the database.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssetTypeDetailInfo, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[AssetType]", "AssetTypeId")
                    ' The key goes in as a parameter; only constant names are formatted into the
                    ' text.
                    command.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        With dr
                            ' _isValid is set before the properties load, and there is no Else
                            ' branch, so an empty result leaves every property at its default.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("AssetTypeId"))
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
