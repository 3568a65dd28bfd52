' Loads one inventory product group and its general ledger control account links from the
' [ic].[ProductGroup] table, and exposes them read-only. A factory method runs a CSLA data portal
' fetch, either by id directly or after first resolving a code to an id with a scalar query.
' DataPortal_Fetch then reads the single row, keeping the account links as plain integer ids and
' loading the id, code, description and active flag as managed properties. Each account property
' turns its stored id into an AccountDetailInfo through DetailInfoCache when it is read, and
' ArePostingAccountsValid combines those accounts' validity flags. IsValid records whether the
' fetch found a row at all.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla
Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductGroupDetailInfo : Inherits CalvefenReadOnlyBase(Of ProductGroupDetailInfo)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' These registered CSLA properties hold the identity and status values and are set only
        ''' through LoadProperty during the fetch, while the account links below are kept as plain
        ''' integer fields.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ProductGroupDetailInfo) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ProductGroupDetailInfo) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ProductGroupDetailInfo) c.Description)

        ''' <summary>
        ''' Account ids copied from the row; each is turned into an account object by its matching
        ''' property, and all of them stay 0 when the fetch finds no row.
        ''' </summary>
        Private _SalesControlID As Integer
        Private _PurchasesControlID As Integer
        Private _ClosingInventoryControlID As Integer

        Private _CostOfPurchaseControlID As Integer
        Private _CostOfSaleControlID As Integer
        Private _CostOfManufacturingControlID As Integer
        Private _CostOfJobControlID As Integer
        Private _CostOfServiceControlID As Integer
        Private _CostOfInventoryControlID As Integer
        Private _InventoryControlID As Integer


        ''' <summary>
        ''' Accrual account ids; when their own column yields no value, the fetch falls back to the
        ''' matching cost-of account id rather than to a separate account.
        ''' </summary>
        Private _SalesAccrualControlID As Integer
        Private _PurchasesAccrualControlID As Integer
        Private _JobAccrualControlID As Integer
        Private _ServiceAccrualControlID As Integer

        ''' <summary>
        ''' Labour and overhead ids are read with GetInteger and, unlike the cost-of and accrual
        ''' ids, have no fallback account.
        ''' </summary>
        Private _LabourControlID As Integer
        Private _LabourAccrualControlID As Integer
        Private _OverheadControlID As Integer
        Private _OverheadAccrualControlID As Integer
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ProductGroupDetailInfo) c.Active)


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Every account property calls DetailInfoCache.GetCache on each read, so this instance
        ''' holds only the id and never keeps the AccountDetailInfo object itself.
        ''' </summary>
        Public ReadOnly Property SalesControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_SalesControlID)
            End Get
        End Property

        Public ReadOnly Property PurchasesControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_PurchasesControlID)
            End Get
        End Property

        Public ReadOnly Property ClosingInventoryControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_ClosingInventoryControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfPurchaseControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfPurchaseControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfSaleControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfSaleControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfManufacturingControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfManufacturingControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfJobControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfJobControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfServiceControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfServiceControlID)
            End Get
        End Property

        Public ReadOnly Property CostOfInventoryControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_CostOfInventoryControlID)
            End Get
        End Property

        Public ReadOnly Property InventoryControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_InventoryControlID)
            End Get
        End Property

        Public ReadOnly Property SalesAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_SalesAccrualControlID)
            End Get
        End Property

        Public ReadOnly Property PurchasesAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_PurchasesAccrualControlID)
            End Get
        End Property

        Public ReadOnly Property JobAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_JobAccrualControlID)
            End Get
        End Property

        Public ReadOnly Property ServiceAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_ServiceAccrualControlID)
            End Get
        End Property

        Public ReadOnly Property LabourControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_LabourControlID)
            End Get
        End Property

        Public ReadOnly Property LabourAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_LabourAccrualControlID)
            End Get
        End Property

        Public ReadOnly Property OverheadControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_OverheadControlID)
            End Get
        End Property

        Public ReadOnly Property OverheadAccrualControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_OverheadAccrualControlID)
            End Get
        End Property


        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private _isValid As Boolean = False
        ''' <summary>
        ''' True only when DataPortal_Fetch found a matching row; fetching an unknown id still
        ''' returns an instance, but with this False and every account id left at 0.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Joins the IsValid flags of 12 of the 18 linked accounts with AndAlso, so evaluation
        ''' stops at the first invalid one; the job accrual, service accrual, labour, labour
        ''' accrual, overhead and overhead accrual accounts are not part of the check.
        ''' </summary>
        Friend Function ArePostingAccountsValid() As Boolean

            Return Me.ClosingInventoryControl.IsValid AndAlso
                    Me.CostOfPurchaseControl.IsValid AndAlso
                    Me.CostOfSaleControl.IsValid AndAlso
                    Me.CostOfManufacturingControl.IsValid AndAlso
                    Me.CostOfJobControl.IsValid AndAlso
                    Me.CostOfServiceControl.IsValid AndAlso
                    Me.CostOfInventoryControl.IsValid AndAlso
                    Me.InventoryControl.IsValid AndAlso
                    Me.PurchasesAccrualControl.IsValid AndAlso
                    Me.PurchasesControl.IsValid AndAlso
                    Me.SalesAccrualControl.IsValid AndAlso
                    Me.SalesControl.IsValid

        End Function


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances are created only through the factory methods and the data
        ''' portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Wraps the id in a SingleCriteria of Integer, which routes the data portal to the
        ''' DataPortal_Fetch overload that takes that criteria type.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As ProductGroupDetailInfo
            Return DataPortal.Fetch(Of ProductGroupDetailInfo)(New SingleCriteria(Of ProductGroupDetailInfo, Integer)(Id))

        End Function

        Public Shared Function GetObject(ByVal code As String) As ProductGroupDetailInfo

            ' Resolves the code to its ProductGroupId with a parameterised scalar query; the
            ' Integer? result type lets a code with no matching row come back as no value.
            Dim id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ProductGroupId", "[ic].[ProductGroup]", "Code"), "@Code", code)

            ' A code with no match becomes id 0, so the fetch normally finds no row and the caller
            ' gets an object with IsValid False instead of an error.
            Return GetObject(id.GetValueOrDefault(0))

        End Function
#End Region

#Region " Data Access "
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ProductGroupDetailInfo, Integer))

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    ' Selects every column of the row whose ProductGroupId equals the criteria
                    ' value, passing the id as a parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductGroupId", "[ic].[ProductGroup]", "ProductGroupId")

                    cmd.Parameters.AddWithValue("@ProductGroupId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read; when nothing matches, every field keeps its
                        ' default and _isValid stays False.
                        If dr.Read() Then
                            _isValid = True
                            With dr

                                ' Sales, purchases and closing inventory ids must be read first,
                                ' because the cost-of columns below fall back to the closing
                                ' inventory id.
                                _SalesControlID = .GetInteger("SalesAccountId")
                                _PurchasesControlID = .GetInteger("PurchasesAccountId")
                                _ClosingInventoryControlID = .GetInteger("ClosingInventoryAccountId")

                                _JobAccrualControlID = .GetInteger("SalesAccrualAccountId")
                                _InventoryControlID = .GetInteger("InventoryAccountId")

                                _LabourControlID = .GetInteger("LabourAccountId")
                                _LabourAccrualControlID = .GetInteger("LabourAccrualAccountId")

                                _OverheadControlID = .GetInteger("OverheadAccountId")
                                _OverheadAccrualControlID = .GetInteger("OverheadAccrualAccountId")

                                ' Each cost-of account defaults to the closing inventory account
                                ' when its own column yields no value; for example, with
                                ' ClosingInventoryAccountId 40 and no CostOfSaleAccountId,
                                ' _CostOfSaleControlID becomes 40.
                                _CostOfSaleControlID = .GetIntegerOrDefault("CostOfSaleAccountId", _ClosingInventoryControlID)
                                _CostOfPurchaseControlID = .GetIntegerOrDefault("CostOfPurchaseAccountId", _ClosingInventoryControlID)

                                _CostOfManufacturingControlID = .GetIntegerOrDefault("CostOfManufacturingAccountId", _ClosingInventoryControlID)
                                _CostOfJobControlID = .GetIntegerOrDefault("CostOfJobAccountId", _ClosingInventoryControlID)

                                _CostOfServiceControlID = .GetIntegerOrDefault("CostOfServiceAccountId", _ClosingInventoryControlID)
                                _CostOfInventoryControlID = .GetIntegerOrDefault("CostOfInventoryAccountId", _ClosingInventoryControlID)

                                ' The accrual ids default to the cost-of ids set just above, which
                                ' makes a two-step chain: with neither SalesAccrualAccountId nor
                                ' CostOfSaleAccountId present, the sales accrual account becomes
                                ' the closing inventory account. These lines must stay after the
                                ' cost-of assignments, or their defaults would be 0.
                                _SalesAccrualControlID = .GetIntegerOrDefault("SalesAccrualAccountId", _CostOfSaleControlID)
                                _PurchasesAccrualControlID = .GetIntegerOrDefault("PurchasesAccrualAccountId", _CostOfPurchaseControlID)

                                ' This assignment replaces the job accrual id read earlier from
                                ' SalesAccrualAccountId, so the final value comes from
                                ' JobAccrualAccountId or, when that is absent, from the
                                ' cost-of-job account.
                                _JobAccrualControlID = .GetIntegerOrDefault("JobAccrualAccountId", _CostOfJobControlID)
                                _ServiceAccrualControlID = .GetIntegerOrDefault("ServiceAccrualAccountId", _CostOfServiceControlID)

                                ' LoadProperty sets the managed properties without the
                                ' authorization and rule checks that a setter would run, which
                                ' suits a read-only object.
                                LoadProperty(Of Integer)(_IdProperty, .GetInteger("ProductGroupId"))
                                LoadProperty(Of String)(_CodeProperty, .GetString("Code"))
                                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(Of Boolean)(_ActiveProperty, .GetBoolean("IsActive"))

                            End With
                        End If
                    End Using

                End Using

            End Using

        End Sub
#End Region

    End Class

End Namespace
