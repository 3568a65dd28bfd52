' Read-only view of one bill-of-materials assembly row. It is fetched either by assembly key or by
' product, where only the current version is taken. Product-level fields such as code, description
' and active state come from the shared detail cache rather than being stored on the object. A
' fetch loads the row's version and flags into managed properties and marks the object valid only
' when a row exists; otherwise it loads defaults and leaves IsValid False. Components are loaded
' lazily on first access and reused by the cost totals, while version checks run a fresh scalar
' query each time.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Inventory

    ''' <summary>
    ''' Provides information about a Product record
    ''' that can be assembled via a Bill of Materials.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AssemblyDetailInfo
        Inherits CalvefenReadOnlyBase(Of AssemblyDetailInfo)

#Region " Properties "

        ''' <summary>
        ''' Key of the assembly row (AssemblyId column), not of the product; Components fetches its
        ''' list by this value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Links the assembly to its product; ProductDetails, and through it Code, Description and
        ''' Active, look the product up by this value.
        ''' </summary>
        Private Shared ReadOnly _ProductIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Bill-of-materials version of this row; IsCurrentVersion compares it with the value
        ''' GetCurrentVersion queries.
        ''' </summary>
        Private Shared ReadOnly _VersionProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Version)
        Public ReadOnly Property Version() As Decimal
            Get
                Return GetProperty(_VersionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a registered property: each read goes through ProductDetails, so it reflects the
        ''' cached product rather than anything loaded from the assembly row.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return Me.ProductDetails.Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me.ProductDetails.Description
            End Get
        End Property

        ''' <summary>
        ''' Returns the total estimated cost for the assembly product including the assembly and sub-assemblies
        ''' </summary>
        Public Function GetEstimatedCost(ByVal locationId As Integer, ByVal quantity As Decimal, Optional ByVal transactionCalculation As Boolean = False) As Decimal
            ' The component roll-up is used only when three conditions all hold: the product is an
            ' assembly, on-the-fly manufacture is allowed or the caller asks for a transaction
            ' calculation, and the costing method is not Standard. Any other combination falls
            ' through to the product's own unit cost.
            If Me.ProductDetails.IsAssembly Then
                If Me.CanManufactureOnTheFly OrElse transactionCalculation Then
                    If Me.ProductDetails.CostingMethod <> Core.Enumerations.InventoryCostingMethod.Standard Then
                        ' Each component prices itself for the same location and quantity, and the
                        ' sum is rounded to four places with halves away from zero. For example, a
                        ' total of 12.34565 becomes 12.3457.
                        Return Math.Round(Me.Components.Sum(Function(ByVal obj As AssemblyComponentDetailInfo) obj.GetEstimatedCost(locationId, quantity)), 4, MidpointRounding.AwayFromZero)
                    End If
                End If
            End If

            ' Fallback for non-assemblies, Standard-costed assemblies, and assemblies that are
            ' neither built on the fly nor costed for a transaction; it uses the same four-place
            ' rounding.
            Return Math.Round(ProductDetails.GetUnitCost(locationId, 0, quantity, Nothing, Nothing), 4, MidpointRounding.AwayFromZero)
        End Function

        Private Shared ReadOnly _LeadTimeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
        Public ReadOnly Property LeadTime() As Decimal
            Get
                Return GetProperty(_LeadTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the CanManufactureOnTheFly column; it is one of the switches that lets
        ''' GetEstimatedCost sum component costs.
        ''' </summary>
        Private Shared ReadOnly _CanManufactureOnTheFlyProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnTheFly)
        Public ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                Return GetProperty(_CanManufactureOnTheFlyProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanManufactureOnDeliveryProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnDelivery)
        Public ReadOnly Property CanManufactureOnDelivery() As Boolean
            Get
                Return GetProperty(_CanManufactureOnDeliveryProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsExplodableProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsExplodable)
        Public ReadOnly Property IsExplodable() As Boolean
            Get
                Return GetProperty(_IsExplodableProperty)
            End Get
        End Property

        ''' <summary>
        ''' Looks the product up in DetailInfoCache on every access instead of holding a copy. Code,
        ''' Description, Active, Components and GetEstimatedCost all depend on this lookup.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                ' Return only the cached product data
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.ProductId)
            End Get
        End Property

        ''' <summary>
        ''' Runs a database query on each read; true only when this row's Version equals the highest
        ''' version flagged current for its product.
        ''' </summary>
        Public ReadOnly Property IsCurrentVersion() As Boolean
            Get
                Return Version = GetCurrentVersion()
            End Get
        End Property

        Private Shared ReadOnly _CanManufactureProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufacture)
        Public ReadOnly Property CanManufacture() As Boolean
            Get
                Return GetProperty(_CanManufactureProperty)
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                Return Me.ProductDetails.Active
            End Get
        End Property

        ''' <summary>
        ''' Pass-through to Active, which reads the cached product.
        ''' </summary>
        <Obsolete("Use property Active instead")>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Active
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Plain field rather than a managed property. It becomes True only inside a
        ''' DataPortal_Fetch that found a row, so an object filled with defaults for an unknown key
        ''' reports False.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Shared ReadOnly _ComponentsProperty As Csla.PropertyInfo(Of AssemblyComponentDetailInfoList) = RegisterProperty(Of AssemblyComponentDetailInfoList)(Function(c) c.Components)
        Public ReadOnly Property Components() As AssemblyComponentDetailInfoList
            Get
                ' The FieldExists check makes the list query run at most once per object; later
                ' reads return the same loaded list.
                If Not FieldManager.FieldExists(_ComponentsProperty) Then
                    ' Assemblies load their components by assembly Id. Anything else gets a new
                    ' empty list, so totals over it, such as SetupAndTeardownCostTotal, come out
                    ' as 0.
                    If Me.ProductDetails.IsAssembly Then
                        LoadProperty(_ComponentsProperty, AssemblyComponentDetailInfoList.GetList(Me.Id))
                    Else
                        LoadProperty(_ComponentsProperty, AssemblyComponentDetailInfoList.NewList)
                    End If
                End If
                Return GetProperty(_ComponentsProperty)
            End Get
        End Property

        Public ReadOnly Property SetupAndTeardownCostTotal() As Decimal
            Get
                ' Summing here triggers the lazy component load if Components has not been read
                ' yet.
                Return Me.Components.Sum(Function(ByVal obj As AssemblyComponentDetailInfo) obj.SetupAndTeardownCost)
            End Get
        End Property


#End Region

#Region " Methods "

        ''' <summary>
        ''' Highest Version among rows flagged CurrentVersion = 1 for this product, queried fresh on
        ''' every call. Table and column names are inlined by String.Format, while the product id
        ''' stays a SQL parameter.
        ''' </summary>
        Friend Function GetCurrentVersion() As Decimal
            Return ScalarCommand.Execute(Of Decimal)( _
                String.Format("SELECT MAX({0}) FROM {1} WHERE {2} = 1 AND {3} = @ProductId", _
                "Version", "[ic].[Assembly]", "CurrentVersion", "ProductId"), _
                "@ProductId", Me.ProductId)
        End Function

        ''' <summary>
        ''' Same query without the CurrentVersion filter, so it returns the newest version on record
        ''' even when another version carries the current flag.
        ''' </summary>
        Friend Function GetLatestVersion() As Decimal
            Return ScalarCommand.Execute(Of Decimal)( _
                String.Format("SELECT MAX({0}) FROM {1} WHERE {2} = @ProductId", _
                "Version", "[ic].[Assembly]", "ProductId"), _
                "@ProductId", Me.ProductId)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances are created only through the shared factory methods and the
        ''' data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function GetObject(ByVal AssemblyId As Integer) As AssemblyDetailInfo
            ' Using AssemblyDetailInfo as the criteria's first type argument routes the fetch to
            ' the overload that searches by AssemblyId.
            Return DataPortal.Fetch(Of AssemblyDetailInfo)(New SingleCriteria(Of AssemblyDetailInfo, Integer)(AssemblyId))
        End Function

        Public Shared Function GetObjectByProduct(ByVal ProductId As Integer) As AssemblyDetailInfo
            ' Using Object as the criteria type argument selects the other DataPortal_Fetch
            ' overload, which searches by product and current version instead of by assembly key.
            Return DataPortal.Fetch(Of AssemblyDetailInfo)(New SingleCriteria(Of Object, Integer)(ProductId))
        End Function


#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssemblyDetailInfo, Integer))
            ' Gets the platform connection through the company connection manager; the Using block
            ' disposes the manager when the fetch ends.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AssemblyId", _
                        "[ic].[Assembly]", "AssemblyId")
                    cmd.Parameters.AddWithValue("@AssemblyId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' Only the first row returned is read.
                        If dr.Read Then

                            With dr
                                ' Marks the object as backed by a real row before its columns are
                                ' loaded.
                                _isValid = True

                                LoadProperty(_IdProperty, .GetInteger("AssemblyId"))
                                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                                LoadProperty(_VersionProperty, .GetDecimal("Version"))
                                LoadProperty(_LeadTimeProperty, .GetDecimal("LeadTime"))
                                LoadProperty(_CanManufactureOnTheFlyProperty, .GetBoolean("CanManufactureOnTheFly"))
                                LoadProperty(_CanManufactureOnDeliveryProperty, .GetBoolean("CanManufactureOnDelivery"))
                                LoadProperty(_IsExplodableProperty, .GetBoolean("IsExplodable"))
                                LoadProperty(_CanManufactureProperty, .GetBoolean("CanManufacture"))
                            End With
                        Else
                            ' No row was found: the requested assembly id is kept, the other
                            ' fields get zero or False, and _isValid stays False.
                            LoadProperty(_IdProperty, criteria.Value)
                            LoadProperty(_ProductIdProperty, 0)
                            LoadProperty(_LeadTimeProperty, 0)
                            LoadProperty(_CanManufactureProperty, False)
                            LoadProperty(_CanManufactureOnTheFlyProperty, False)
                            LoadProperty(_CanManufactureOnDeliveryProperty, False)
                            LoadProperty(_IsExplodableProperty, False)
                            LoadProperty(_ActiveProperty, False)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Object, Integer))
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Only the row flagged CurrentVersion = 1 for the product is wanted; if more
                    ' than one row carries the flag, only the first one read is used.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId And {2} = 1", _
                        "[ic].[Assembly]", "ProductId", "CurrentVersion")
                    cmd.Parameters.AddWithValue("@ProductId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        If dr.Read Then

                            With dr
                                _isValid = True

                                LoadProperty(_IdProperty, .GetInteger("AssemblyId"))
                                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                                LoadProperty(_VersionProperty, .GetDecimal("Version"))
                                LoadProperty(_LeadTimeProperty, .GetDecimal("LeadTime"))
                                LoadProperty(_CanManufactureOnTheFlyProperty, .GetBoolean("CanManufactureOnTheFly"))
                                LoadProperty(_CanManufactureOnDeliveryProperty, .GetBoolean("CanManufactureOnDelivery"))
                                LoadProperty(_IsExplodableProperty, .GetBoolean("IsExplodable"))
                                LoadProperty(_CanManufactureProperty, .GetBoolean("CanManufacture"))
                            End With
                        Else
                            ' No current assembly exists for the product: Id is 0 and ProductId
                            ' keeps the requested value, so ProductDetails can still look the
                            ' product up.
                            LoadProperty(_IdProperty, 0)
                            LoadProperty(_ProductIdProperty, criteria.Value)
                            LoadProperty(_LeadTimeProperty, 0)
                            LoadProperty(_CanManufactureProperty, False)
                            LoadProperty(_CanManufactureOnTheFlyProperty, False)
                            LoadProperty(_CanManufactureOnDeliveryProperty, False)
                            LoadProperty(_IsExplodableProperty, False)
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
