Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger

    ''' <summary>
    ''' Read-only details of one ledger segment ([gl].[Segment]). A lookup that finds no row still
    ''' returns an object, with IsValid False.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SegmentDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of SegmentDetailInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _SegmentLevelProperty As PropertyInfo(Of Segment.SegmentPriorityLevel) = RegisterProperty(Of Segment.SegmentPriorityLevel)(Function(c) c.SegmentLevel)
        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of AccountTypeDetailInfo) = RegisterProperty(Of AccountTypeDetailInfo)(Function(c) c.AccountType)
        Private _isValid As Boolean = False

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Public ReadOnly Property SegmentLevel As Segment.SegmentPriorityLevel
            Get
                Return GetProperty(_SegmentLevelProperty)
            End Get
        End Property

        Public ReadOnly Property AccountType As AccountTypeDetailInfo
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Sub New()
        End Sub

        Public Shared Function GetObject(id As Integer) As SegmentDetailInfo
            Return DataPortal.FetchChild(Of SegmentDetailInfo)(id)
        End Function

        Private Sub Child_Fetch(id As Integer)
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[gl].[Segment]", "SegmentId")
                    cmd.Parameters.AddWithValue("@Id", id)
                    Dim accountTypeId As Integer
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("SegmentId"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                            LoadProperty(_SegmentLevelProperty, CType(dr.GetInteger("SegmentLevelId"), Segment.SegmentPriorityLevel))
                            accountTypeId = dr.GetInteger("AccountTypeId")
                        End If
                    End Using
                    ' Read after the reader closes, since the lookup runs on the same connection.
                    If _isValid Then LoadProperty(_AccountTypeProperty, AccountTypeDetailInfo.GetObject(accountTypeId))
                End Using
            End Using
        End Sub

    End Class
End Namespace
