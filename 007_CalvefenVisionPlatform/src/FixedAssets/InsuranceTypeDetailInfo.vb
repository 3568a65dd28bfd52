Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    ''' <summary>
    ''' Read-only view of one insurance type. A missing row does not throw: IsValid stays False.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class InsuranceTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of InsuranceTypeDetailInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Sub New()
            ' Require use of factory methods
        End Sub

        Public Shared Function GetObject(ByVal Id As Integer) As InsuranceTypeDetailInfo
            Return DataPortal.Fetch(Of InsuranceTypeDetailInfo)(New SingleCriteria(Of InsuranceTypeDetailInfo, Integer)(Id))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of InsuranceTypeDetailInfo, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = "SELECT * FROM [fa].[InsuranceType] WHERE InsuranceTypeId = @Id"
                    command.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("InsuranceTypeId"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        End If
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
