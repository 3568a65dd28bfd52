' Loads a read-only job group record from [jc].[JobGroup], either by id or by code. A lookup by
' code first runs a scalar query to resolve the id, then hands that id to the id lookup, which
' goes through the data portal to DataPortal_Fetch. The fetch fills the registered properties and
' keeps the general ledger account ids in plain fields. The account properties turn those ids into
' account objects through the shared detail info cache each time they are read. IsValid becomes
' True only when a row is found, so an unknown id or code gives an object with default values.
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace JobCosting

#Region " JobGroupDetailInfo "

    <Serializable()> _
    Public NotInheritable Class JobGroupDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of JobGroupDetailInfo)

#Region " Attributes "

        ''' <summary>
        ''' Id, Code, Description and Active are registered properties filled with LoadProperty,
        ''' while the account ids below are plain fields.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Raw account ids from the row, kept as integers and resolved into account objects only
        ''' when a control property is read.
        ''' </summary>
        Private _SalesControlID As Integer
        Private _PurchasesControlID As Integer
        Private _ClosingWorkInProgressControlID As Integer
        Private _WorkInProgressControlID As Integer
        Private _WorkInProgressAccrualControlID As Integer
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Stays False unless the fetch reads a row, which lets callers tell a missing group from a
        ''' loaded one.
        ''' </summary>
        Private _isValid As Boolean = False


#End Region

#Region " Properties "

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
        ''' <summary>
        ''' Looks the account up in the shared cache on every read, using the id stored by the
        ''' fetch, so this object holds no account itself.
        ''' </summary>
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
        Public ReadOnly Property WorkInProgressAccrualControl() As GeneralLedger.AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(_WorkInProgressAccrualControlID)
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

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()
            'required for serialization
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The single-value criteria carries the id to DataPortal_Fetch.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As JobGroupDetailInfo
            Return DataPortal.Fetch(Of JobGroupDetailInfo)(New Csla.SingleCriteria(Of JobGroupDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(ByVal code As String) As JobGroupDetailInfo
            ' A code with no matching row returns Nothing, which GetValueOrDefault turns into 0.
            ' GetObject(0) then returns an object with IsValid False unless a group is stored with
            ' id 0.
            Dim id As Integer = Core.Data.ScalarCommand.Execute(Of Integer?)( _
                       String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Code", _
                            "JobGroupId", _
                            "[jc].[JobGroup]", _
                            "Code"), _
                       "@Code", _
                       code).GetValueOrDefault(0)

            Return GetObject(id)

        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of JobGroupDetailInfo, Integer))

            ' Opens the company's platform connection through the shared connection manager.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cn.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' Only fixed table and column names go into the format string, and the id
                        ' is passed as a parameter.
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @JobGroupId", _
                                                    "[jc].[JobGroup]", _
                                                    "JobGroupId")

                        .Parameters.AddWithValue("@JobGroupId", criteria.Value)

                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                            With dr
                                ' Only the first row is read, and with no row every field keeps
                                ' its default.
                                If .Read Then
                                    _isValid = True
                                    _SalesControlID = .GetInteger("SalesAccountId")
                                    _PurchasesControlID = .GetInteger("PurchasesAccountId")
                                    _ClosingWorkInProgressControlID = .GetInteger("ClosingWIPAccountId")
                                    _WorkInProgressControlID = .GetInteger("BalanceSheetWIPAccountId")
                                    ' The accrual account has no column of its own here and reuses
                                    ' the closing WIP account id, so WorkInProgressAccrualControl
                                    ' and ClosingWorkInProgressControl return the same account.
                                    _WorkInProgressAccrualControlID = _ClosingWorkInProgressControlID

                                    LoadProperty(_IdProperty, .GetInteger("JobGroupId"))
                                    LoadProperty(_CodeProperty, .GetString("Code"))
                                    LoadProperty(_DescriptionProperty, .GetString("Description"))
                                    LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                End If
                            End With
                        End Using

                    End With
                End Using

            End Using

        End Sub

#End Region

    End Class

#End Region

End Namespace
