Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace JobCosting

    ''' <summary>
    ''' Read-only cost centre with its ledger control accounts, held as ids and looked up in the
    ''' detail cache when read.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CostCentreDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of CostCentreDetailInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private _SalesControlID As Integer
        Private _PurchasesControlID As Integer
        Private _ClosingWorkInProgressControlID As Integer
        Private _WorkInProgressControlID As Integer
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
        Public ReadOnly Property SalesControl() As GeneralLedger.AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(_SalesControlID)
            End Get
        End Property
        Public ReadOnly Property PurchasesControl() As GeneralLedger.AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(_PurchasesControlID)
            End Get
        End Property
        Public ReadOnly Property ClosingWorkInProgressControl() As GeneralLedger.AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(_ClosingWorkInProgressControlID)
            End Get
        End Property
        Public ReadOnly Property WorkInProgressControl() As GeneralLedger.AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(_WorkInProgressControlID)
            End Get
        End Property
        ''' <summary>
        ''' True only when the fetch found a row.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Sub New()
            'required for serialization
        End Sub

        Public Shared Function GetObject(ByVal Id As Integer) As CostCentreDetailInfo
            Return DataPortal.Fetch(Of CostCentreDetailInfo)(New Csla.SingleCriteria(Of CostCentreDetailInfo, Integer)(Id))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of CostCentreDetailInfo, Integer))
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CostCentreId", "[jc].[CostCentre]", "CostCentreId")
                    cmd.Parameters.AddWithValue("@CostCentreId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            If .Read Then
                                _isValid = True
                                _SalesControlID = .GetInteger("SalesAccountId")
                                _PurchasesControlID = .GetInteger("PurchasesAccountId")
                                _ClosingWorkInProgressControlID = .GetInteger("ClosingWIPAccountId")
                                _WorkInProgressControlID = .GetInteger("BalanceSheetWIPAccountId")
                                LoadProperty(_IdProperty, .GetInteger("CostCentreId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
