' Loads one inventory location row from [ic].[Location], along with the ids of its general ledger
' posting accounts. It exposes those accounts as AccountDetailInfo objects, looked up in
' DetailInfoCache each time they are read. A location is fetched by id through the CSLA data
' portal, or by code, which first turns the code into an id with a scalar query and then follows
' the id path. The fetch reads the closing inventory account first, then the cost-of accounts,
' then the accrual accounts, because each later group falls back to an earlier one when its own
' column gives no value. ArePostingAccountsValid tests the resolved accounts, and GetBinList is a
' separate shared query for the distinct bin numbers used by products at a location.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory.Interfaces
Imports Calvefen.Vision.Platform.GeneralLedger


Namespace Inventory

    ''' <summary>
    ''' Read-only business object: the private constructor forces creation through the GetObject
    ''' factories, and all of its state is filled once by DataPortal_Fetch.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class LocationDetailInfo
        Inherits CalvefenReadOnlyBase(Of LocationDetailInfo)

        Public Const JOB_VIRTUAL_LOCATION As Integer = -1
        Public Const SERVICE_VIRTUAL_LOCATION As Integer = -2

#Region "   Properties"

#Region "   Scalar Properties"

        ''' <summary>
        ''' Set from the LocationId column when a row is found, or from the requested id when none
        ''' is, so Id is populated even for an invalid location.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ' Integration / Posting Loaction Fields...
        Public ReadOnly Property SalesControl As AccountDetailInfo
            Get
                ' Each account property looks its id up in DetailInfoCache on every read; only the
                ' integer id is stored here, so the account object itself is not part of this
                ' instance's state.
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
                ' The id behind this property may be the closing inventory account's id when the
                ' row gives no cost-of-sale value, as set up in DataPortal_Fetch.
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
                ' May hold a fallback id that came from the cost-of-sale account, and through it
                ' possibly from the closing inventory account.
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
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Loaded from IsVirtual; LocationInfoList and LocationLookupinfoList leave such rows out,
        ''' but this class fetches them by id like any other location.
        ''' </summary>
        Public ReadOnly Property VirtualLocation As Boolean
            Get
                Return GetProperty(_VirtualLocationProperty)
            End Get
        End Property
        Private Shared ReadOnly _VirtualLocationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VirtualLocation)

        ''' <summary>
        ''' True only after DataPortal_Fetch found a matching row; an unknown id or code leaves it
        ''' False while Id still holds the requested value.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property
        Private _isValid As Boolean = False

#End Region

        ''' <summary>
        ''' Account ids captured by DataPortal_Fetch and resolved on demand by the account
        ''' properties; they stay 0 when no row is found.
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
        Private _SalesAccrualControlID As Integer
        Private _PurchasesAccrualControlID As Integer
        Private _JobAccrualControlID As Integer
        Private _ServiceAccrualControlID As Integer
        Private _LabourControlID As Integer
        Private _LabourAccrualControlID As Integer
        Private _OverheadControlID As Integer
        Private _OverheadAccrualControlID As Integer

#End Region

#Region "   Constructor"

        Private Sub New()
            ' Require Use of Factory Methods
        End Sub

#End Region

#Region "   Factory Methods..."

        ''' <summary>
        ''' Goes through the data portal to the DataPortal_Fetch overload that takes SingleCriteria
        ''' of Integer; an id with no row still returns an object, but with IsValid False.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As LocationDetailInfo
            Return DataPortal.Fetch(Of LocationDetailInfo)(New SingleCriteria(Of LocationDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Retrieves a Location by its Code
        ''' </summary>
        ''' <param name="code">the code of the Location to retrieve. This code must be present in the Databse, else
        ''' a value of nothing is returned
        ''' </param>
        ''' <returns>The Location DetailInfo Object with the corresponding code, else returns nothing</returns>
        Public Shared Function GetObject(ByVal code As String) As LocationDetailInfo
            ' The code is passed as the @Code parameter, not formatted into the SQL text; only
            ' fixed table and column names are inserted by String.Format.
            Dim strSQLQuery As String = String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                    "LocationId",
                                                    "[ic].[Location]",
                                                    "Code")
            ' If the query yields no value, the nullable result has none and GetValueOrDefault
            ' turns it into 0, so the lookup goes on as GetObject(0) and the caller receives an
            ' object whose IsValid reflects whether id 0 exists.
            Dim locationId As Integer = ScalarCommand.Execute(Of Integer?)(strSQLQuery, "@Code", code).GetValueOrDefault
            Return GetObject(locationId)
        End Function

#Region "   Data Access Methods..."

        ''' <summary>
        ''' Opens a platform company connection, reads at most the first row for the id and fills
        ''' every field from it.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationDetailInfo, Integer))
            Dim strSQLQuery As String
            Using cn As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand

                    ' Selects every column; only the columns named below are read from the reader.
                    strSQLQuery = String.Format("SELECT * FROM {0} WHERE {1} = @LocationId",
                                                "[ic].[Location]",
                                                "LocationId")
                    cm.CommandType = CommandType.Text
                    cm.CommandText = strSQLQuery
                    cm.Parameters.AddWithValue("@LocationId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        With dr
                            ' A matched row marks the object valid; when there is no row, only Id
                            ' is loaded, in the Else branch.
                            If .Read Then
                                _isValid = True

                                _SalesControlID = dr.GetInteger("SalesAccountId")
                                _PurchasesControlID = dr.GetInteger("PurchasesAccountId")
                                _ClosingInventoryControlID = dr.GetInteger("ClosingInventoryAccountId")

                                _JobAccrualControlID = dr.GetInteger("SalesAccrualAccountId")
                                _InventoryControlID = dr.GetInteger("InventoryAccountId")

                                ' Labour Account Required for Job Accrual PostingOverheadControlID
                                _LabourControlID = dr.GetInteger("LabourAccountId")
                                _LabourAccrualControlID = dr.GetInteger("LabourAccrualAccountId")
                                _OverheadControlID = dr.GetInteger("OverheadAccountId")
                                _OverheadAccrualControlID = dr.GetInteger("OverheadAccrualAccountId")

                                '****** Decide whether to revert to the conventional layout for posting accounts
                                _CostOfSaleControlID = dr.GetIntegerOrDefault("CostOfSaleAccountId", _ClosingInventoryControlID)
                                ' The cost-of accounts use ClosingInventoryAccountId as their
                                ' fallback, so _ClosingInventoryControlID must be read before
                                ' them. For example, with ClosingInventoryAccountId 5010 and no
                                ' CostOfPurchaseAccountId value, CostOfPurchaseControl resolves
                                ' account 5010.
                                _CostOfPurchaseControlID = dr.GetIntegerOrDefault("CostOfPurchaseAccountId", _ClosingInventoryControlID)
                                _CostOfManufacturingControlID = dr.GetIntegerOrDefault("CostOfManufacturingAccountId", _ClosingInventoryControlID)
                                _CostOfJobControlID = dr.GetIntegerOrDefault("CostOfJobAccountId", _ClosingInventoryControlID)
                                _CostOfServiceControlID = dr.GetIntegerOrDefault("CostOfServiceAccountId", _ClosingInventoryControlID)
                                _CostOfInventoryControlID = dr.GetIntegerOrDefault("CostOfInventoryAccountId", _ClosingInventoryControlID)

                                ' Each accrual falls back to its matching cost-of account, which
                                ' may already hold the closing inventory fallback. With
                                ' ClosingInventoryAccountId 5010 and both CostOfSaleAccountId and
                                ' SalesAccrualAccountId empty, the chain gives 5010 to both
                                ' fields. Moving these lines above the cost-of reads would make
                                ' them fall back to 0.
                                _SalesAccrualControlID = dr.GetIntegerOrDefault("SalesAccrualAccountId", _CostOfSaleControlID)
                                _PurchasesAccrualControlID = dr.GetIntegerOrDefault("PurchasesAccrualAccountId", _CostOfPurchaseControlID)
                                ' The value set here is the one that remains for
                                ' JobAccrualControl; it falls back to the cost-of-job account.
                                _JobAccrualControlID = dr.GetIntegerOrDefault("JobAccrualAccountId", _CostOfJobControlID)
                                _ServiceAccrualControlID = dr.GetIntegerOrDefault("ServiceAccrualAccountId", _CostOfServiceControlID)

                                ' LoadProperty sets the registered CSLA values directly, without
                                ' the authorization and rule checks that SetProperty would run.
                                LoadProperty(_VirtualLocationProperty, dr.GetBoolean("IsVirtual"))
                                LoadProperty(_IdProperty, dr.GetInteger("LocationId"))
                                LoadProperty(_CodeProperty, dr.GetString("Code"))
                                LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                                LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))

                            Else
                                ' With no row, only Id is set, to the requested value. Callers
                                ' should test IsValid rather than expect Nothing, because Code and
                                ' Description stay unset and the account ids stay 0.
                                LoadProperty(_IdProperty, criteria.Value)

                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region "   Location Integration Functions..."

        ''Note: Location Posting Accounts Method must follow the Inventory Posting Accounts function.
        Friend Function ArePostingAccountsValid() As Boolean
            ' True only when all ten listed accounts report IsValid; AndAlso stops at the first
            ' invalid one. The accrual, labour and overhead accounts are not part of this test.
            ' Each term reads a property and therefore does its own DetailInfoCache lookup.
            Return (ClosingInventoryControl.IsValid _
                                    AndAlso InventoryControl.IsValid _
                                    AndAlso PurchasesControl.IsValid _
                                    AndAlso SalesControl.IsValid _
                                    AndAlso CostOfPurchaseControl.IsValid _
                                    AndAlso CostOfSaleControl.IsValid _
                                    AndAlso CostOfManufacturingControl.IsValid _
                                    AndAlso CostOfJobControl.IsValid _
                                    AndAlso CostOfServiceControl.IsValid _
                                    AndAlso CostOfInventoryControl.IsValid)

        End Function

#End Region

#Region "   Retrieve the list of Bins from this Location"

        ''' <summary>
        ''' Shared, so it needs no loaded location. It opens its own connection and returns a new
        ''' list, which is empty when the location has no product rows or no bins.
        ''' </summary>
        Public Shared Function GetBinList(ByVal locationId As Integer) As List(Of String)

            Dim binList As New List(Of String)

            Using cn As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' CROSS APPLY runs [ic].[SplitBins] on the BinNo value of each ProductLocation
                    ' row for the location and turns it into rows. DISTINCT then keeps one row per
                    ' bin number across all products, so a bin shared by three products appears
                    ' once.
                    cm.CommandText = String.Format("SELECT DISTINCT SB.{0}
                              FROM {1} PL
                              CROSS APPLY {2}(PL.{3}) SB
                              WHERE PL.{4} = @LocationId",
                              "BinNo",
                              "[ic].[ProductLocation]",
                              "[ic].[SplitBins]",
                              "BinNo",
                              "LocationId")

                    cm.Parameters.AddWithValue("@LocationId", locationId)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Dim binNo As String = dr.GetString("BinNo")
                            ' Null or empty bin numbers are dropped here in code, not in the
                            ' query.
                            If Not String.IsNullOrEmpty(binNo) Then binList.Add(binNo)
                        End While
                    End Using
                End Using
            End Using

            Return binList

        End Function

#End Region

#End Region

    End Class
End Namespace
