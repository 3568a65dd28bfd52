Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' <summary>
    ''' Read-only view of one bank file layout (EFT format). A missing row does not throw: IsValid
    ''' stays False.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class BankLayoutDetailInfo
        Inherits CalvefenReadOnlyBase(Of BankLayoutDetailInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseBatchReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseBatchReference)
        ''' <summary>
        ''' Whether files of this layout carry a batch reference.
        ''' </summary>
        Public ReadOnly Property UseBatchReference() As Boolean
            Get
                Return GetProperty(_UseBatchReferenceProperty)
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

        Public Shared Function GetObject(ByVal Id As Integer) As BankLayoutDetailInfo
            Return DataPortal.Fetch(Of BankLayoutDetailInfo)(New SingleCriteria(Of BankLayoutDetailInfo, Integer)(Id))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BankLayoutDetailInfo, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = "SELECT * FROM [cb].[BankLayout] WHERE BankLayoutId = @Id"
                    command.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("BankLayoutId"))
                            LoadProperty(_UseBatchReferenceProperty, dr.GetBoolean("UseBatchReference"))
                        End If
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
