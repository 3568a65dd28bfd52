Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    ''' <summary>
    ''' Read-only view of one depreciation book. A missing row does not throw: IsValid stays False.
    ''' The company book is the one whose postings reach the general ledger.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DepreciationBookDetailInfo
        Inherits CalvefenReadOnlyBase(Of DepreciationBookDetailInfo)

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

        Private Shared ReadOnly _CompanyBookProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CompanyBook)
        Public ReadOnly Property CompanyBook() As Boolean
            Get
                Return GetProperty(_CompanyBookProperty)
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

        Public Shared Function GetObject(ByVal Id As Integer) As DepreciationBookDetailInfo
            Return DataPortal.Fetch(Of DepreciationBookDetailInfo)(New SingleCriteria(Of DepreciationBookDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' The id of the company book, or 0 when none is set up.
        ''' </summary>
        Public Shared Function GetCompanyBookId() As Integer
            Return ScalarCommand.Execute(Of Integer?)("SELECT TOP 1 DepreciationBookId FROM [fa].[DepreciationBook] WHERE IsCompanyBook = @CompanyBook", "@CompanyBook", True).GetValueOrDefault(0)
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepreciationBookDetailInfo, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = "SELECT * FROM [fa].[DepreciationBook] WHERE DepreciationBookId = @Id"
                    command.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("DepreciationBookId"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                            LoadProperty(_CompanyBookProperty, dr.GetBoolean("IsCompanyBook"))
                        End If
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
