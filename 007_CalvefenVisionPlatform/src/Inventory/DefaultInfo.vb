' Loads the inventory module's default settings from the [ic].[DefaultsExpanded] view into a
' read-only CSLA object and keeps one shared copy for the process. GetCachedObject fetches through
' the data portal only when no copy is held. That fetch runs DataPortal_Fetch, which reads the
' first row, parses each text column into a typed property and records the row's RetrieveDate.
' InvalidateCache passes that date to CacheHelper under the key "InventoryDefaults" and drops the
' shared copy when a refresh is required. GetObject calls InvalidateCache before returning the
' cached copy, so its callers get fresh data without a query on every call.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Licensing

Namespace Inventory

    ''' <summary>
    ''' Every value is loaded once in DataPortal_Fetch, and no property has a setter, so an instance
    ''' never changes after it is fetched.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

#Region " Properties "

        Public ReadOnly Property ShowAutoPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
        End Property
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)

        Public ReadOnly Property ShowInactiveProductsOnTransaction() As Boolean
            Get
                Return GetProperty(_ShowInactiveProductsOnTransactionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ShowInactiveProductsOnTransactionProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.ShowInactiveProductsOnTransaction)

        ''' <summary>
        ''' Stored as an integer in the view and converted to InventoryPostByMethod on load, so a
        ''' value that does not parse becomes the enum value 0.
        ''' </summary>
        Public ReadOnly Property PostByMethod() As InventoryPostByMethod
            Get
                Return GetProperty(_PostByMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _PostByMethodProperty As PropertyInfo(Of InventoryPostByMethod) = _
          RegisterProperty(Of InventoryPostByMethod)(Function(c) c.PostByMethod)

        ''' <summary>
        ''' Read from the database only when the licence grants project maintenance; otherwise it is
        ''' always TransactionLevelMethod.None and ForceProject is always False.
        ''' </summary>
        Public ReadOnly Property ProjectLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
          RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)

        Public ReadOnly Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.ForceProject)

        ''' <summary>
        ''' Holds the raw PriceScales column text; nothing here parses or checks it.
        ''' </summary>
        Public ReadOnly Property PriceScales() As String
            Get
                Return GetProperty(_PriceScalesProperty)
            End Get
        End Property
        Private Shared ReadOnly _PriceScalesProperty As PropertyInfo(Of String) = _
          RegisterProperty(Of String)(Function(c) c.PriceScales)

        Public ReadOnly Property SalesPricePrecision() As Integer
            Get
                Return GetProperty(_SalesPricePrecisionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesPricePrecisionProperty As PropertyInfo(Of Integer) = _
          RegisterProperty(Of Integer)(Function(c) c.SalesPricePrecision)

        Public ReadOnly Property PurchasePricePrecision() As Integer
            Get
                Return GetProperty(_PurchasePricePrecisionProperty)
            End Get
        End Property
        Private Shared ReadOnly _PurchasePricePrecisionProperty As PropertyInfo(Of Integer) = _
          RegisterProperty(Of Integer)(Function(c) c.PurchasePricePrecision)

        ''' <summary>
        ''' MassUnit and VolumeUnit are read as integers and converted to their enums, so a blank or
        ''' non-numeric column gives the enum value 0.
        ''' </summary>
        Public ReadOnly Property MassUnit() As MassUnit
            Get
                Return GetProperty(_MassUnitProperty)
            End Get
        End Property
        Private Shared ReadOnly _MassUnitProperty As PropertyInfo(Of MassUnit) = _
          RegisterProperty(Of MassUnit)(Function(c) c.MassUnit)

        Public ReadOnly Property VolumeUnit() As VolumeUnit
            Get
                Return GetProperty(_VolumeUnitProperty)
            End Get
        End Property
        Private Shared ReadOnly _VolumeUnitProperty As PropertyInfo(Of VolumeUnit) = _
          RegisterProperty(Of VolumeUnit)(Function(c) c.VolumeUnit)

        ''' <summary>
        ''' Not read from the defaults view: it is computed at fetch time from the count of active
        ''' products and stays fixed for the life of the cached object.
        ''' </summary>
        Public Overridable ReadOnly Property ProductLookupPerformanceStateEnabled() As Boolean
            Get
                Return GetProperty(_ProductLookupPerformanceStateEnabledProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.ProductLookupPerformanceStateEnabled)

        Public ReadOnly Property WarnOnNegativeStockMovement() As Boolean
            Get
                Return GetProperty(_WarnOnNegativeStockMovementProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarnOnNegativeStockMovementProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.WarnOnNegativeStockMovement)

        Public ReadOnly Property WarnOnNegativeSalesOrders() As Boolean
            Get
                Return GetProperty(_WarnOnNegativeSalesOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarnOnNegativeSalesOrdersProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.WarnOnNegativeSalesOrders)

        Public ReadOnly Property ShowProductPictureOnTransactions() As Boolean
            Get
                Return GetProperty(_ShowProductPictureOnTransactionsProperty)
            End Get
        End Property
        Private Shared ReadOnly _ShowProductPictureOnTransactionsProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.ShowProductPictureOnTransactions)

        Public ReadOnly Property UseProductSearch() As Boolean
            Get
                Return GetProperty(_UseProductSearchProperty)
            End Get
        End Property
        Private Shared _UseProductSearchProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.UseProductSearch)

        ''' <summary>
        ''' Not held on this object: each read delegates to SearchDefaultInfoList's own cache, which
        ''' this class's InvalidateCache does not clear.
        ''' </summary>
        Public ReadOnly Property DefaultSearch() As SearchDefaultInfoList
            Get
                Return SearchDefaultInfoList.GetCachedList()
            End Get
        End Property

#End Region

#Region "Cache & Data Portal"

        ''' <summary>
        ''' Shared by every caller in the process; Nothing means the next GetCachedObject call has
        ''' to query the database.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing
        ''' <summary>
        ''' Starts at construction time but is overwritten during fetch by the database's
        ''' RetrieveDate, which is the value InvalidateCache checks.
        ''' </summary>
        Private _retrievedOn As DateTime = DateTime.Now

#End Region

#Region "Factory Method"

        ''' <summary>
        ''' The first call, or the first call after the cache was dropped, runs DataPortal_Fetch;
        ''' later calls return the same instance without a query.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If
            Return cachedObject
        End Function

        ''' <summary>
        ''' Does not always re-read: the held copy is thrown away only if InvalidateCache finds a
        ''' refresh is required, and GetCachedObject then fetches a new one.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Clears the shared copy only when one exists and CacheHelper.RefreshRequired reports its
        ''' stored retrieval date as stale for the InventoryDefaults key; with nothing cached it
        ''' does nothing.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            If cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("InventoryDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If
        End Sub

#End Region

#Region "DataPortal"

        ''' <summary>
        ''' Runs on the data portal for DataPortal.Fetch over a Platform connection and uses only
        ''' the first row the view returns.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[ic].[DefaultsExpanded]")
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' An empty view is an error, not a set of defaults: the caller gets
                        ' DoesNotExistException and nothing is cached.
                        If Not edr.Read Then
                            Throw New DoesNotExistException(Me.GetType())
                        End If
                        With edr
                            Dim i As Integer
                            Dim tlv As Integer
                            Dim b As Boolean
                            ' TryParse sets b to False when the text is not a Boolean literal, so
                            ' each flag becomes False on a blank or unexpected value instead of
                            ' keeping the previous flag's value in the shared b.
                            Boolean.TryParse(.GetString("ShowAutoPostingScreen"), b)
                            LoadProperty(_ShowAutoPostingScreenProperty, b)
                            Boolean.TryParse(.GetString("ShowInactiveProductsOnTransaction"), b)
                            LoadProperty(_ShowInactiveProductsOnTransactionProperty, b)
                            Boolean.TryParse(.GetString("WarnOnNegativeStockMovement"), b)
                            LoadProperty(_WarnOnNegativeStockMovementProperty, b)
                            Boolean.TryParse(.GetString("WarnOnNegativeSalesOrders"), b)
                            LoadProperty(_WarnOnNegativeSalesOrdersProperty, b)
                            Boolean.TryParse(.GetString("ShowProductPictureOnTransactions"), b)
                            LoadProperty(_ShowProductPictureOnTransactionsProperty, b)
                            If LicenseRights.ModuleRights.HasProjectMaintenance Then
                                ' TryParse resets tlv to 0 on failure, so a bad ProjectLevel text
                                ' becomes 0 before LoadPropertyConvert turns it into the enum.
                                Integer.TryParse(.GetString("ProjectLevel"), tlv)
                                LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, tlv)
                                Boolean.TryParse(.GetString("ForceProject"), b)
                                LoadProperty(_ForceProjectProperty, b)
                            Else
                                LoadProperty(_ProjectLevelProperty, TransactionLevelMethod.None)
                                LoadProperty(_ForceProjectProperty, False)
                            End If

                            ' i is reused for each integer column; every TryParse overwrites it,
                            ' with 0 on failure, before the load that follows it.
                            Integer.TryParse(.GetString("PostByMethod"), i)
                            LoadPropertyConvert(Of InventoryPostByMethod, Integer)(_PostByMethodProperty, i)
                            LoadProperty(_PriceScalesProperty, .GetString("PriceScales"))
                            Integer.TryParse(.GetString("SalesPricePrecision"), i)
                            LoadProperty(_SalesPricePrecisionProperty, i)
                            LoadProperty(_PurchasePricePrecisionProperty, i)
                            Integer.TryParse(.GetString("MassUnit"), i)
                            LoadPropertyConvert(Of MassUnit, Integer)(_MassUnitProperty, i)
                            Integer.TryParse(.GetString("VolumeUnit"), i)
                            LoadPropertyConvert(Of VolumeUnit, Integer)(_VolumeUnitProperty, i)
                            Boolean.TryParse(.GetString("UseProductSearch"), b)
                            LoadProperty(_UseProductSearchProperty, b)
                            ' Issues a second, separate query. The flag is True only when the
                            ' active-product count is above 100000: 100000 active products gives
                            ' False and 100001 gives True.
                            LoadProperty(_ProductLookupPerformanceStateEnabledProperty, ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1", "[ic].[Product]", "IsActive")) > 100000)
                            ' The cache age comes from the database-supplied RetrieveDate, not the
                            ' local clock, and InvalidateCache later compares against it.
                            _retrievedOn = .GetDateTime("RetrieveDate")
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
