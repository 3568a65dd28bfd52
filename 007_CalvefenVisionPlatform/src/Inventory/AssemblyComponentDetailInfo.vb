' Holds one read-only component line of an assembly's bill of materials. It is loaded either alone
' through GetObject by component row id, or as a child row while AssemblyComponentDetailInfoList
' reads its query. Fetch copies the row's columns into registered properties. Product,
' unit-of-measure and active details are looked up on demand from DetailInfoCache using the stored
' product id. Components lazily loads the component product's own component list, which lets
' GetEstimatedCost recurse through nested on-the-fly assemblies and apply quantity, wastage and
' unit-of-measure scaling at each level.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory
<Serializable()> _
Public NotInheritable Class AssemblyComponentDetailInfo
    Inherits CalvefenReadOnlyBase(Of AssemblyComponentDetailInfo)

#Region " Shared Fields "

#Region " Id "

    ''' <summary>
    ''' Holds the component's product id, which Fetch reads from the ProductId column rather than
    ''' the component row id; ProductDetails and Components both key on it.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

#End Region

#Region " Code "

    ''' <summary>
    ''' Code, ProductDescription and IsActive are read from the cached product record on every
    ''' access, while Description is the component row's own text.
    ''' </summary>
    Public ReadOnly Property Code() As String
        Get
            Return ProductDetails.Code
        End Get
    End Property

#End Region

#Region " Description "

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ProductDescription() As String
        Get
            Return ProductDetails.Description
        End Get
    End Property

#End Region

#Region " Estimated Cost "

    ''' <summary>
    ''' Returns this component's cost for building assemblyQuantity of the parent, rounded to 4
    ''' places away from zero. The parent quantity is multiplied by BaseQuantity before being passed
    ''' on. The result is scaled by Quantity grossed up for wastage and by UnitOfMeasureFactor. For
    ''' example, Quantity 2 with WastagePercentage 20 gives SafeDivide(2, 0.8) = 2.5 times the cost.
    ''' A wastage of 100 makes the divisor zero, which is left to SafeDivide.
    ''' </summary>
    Public Function GetEstimatedCost(ByVal locationId As Integer, ByVal assemblyQuantity As Decimal) As Decimal
        ' Only an assembly product whose costing method is not Standard, and which this row marks
        ' as manufacturable on the fly, is costed by summing its children's GetEstimatedCost. A
        ' Standard-costed assembly or any plain product uses the product's unit cost at locationId
        ' for the scaled quantity instead.
        If ProductDetails.IsAssembly AndAlso (ProductDetails.CostingMethod <> Enumerations.InventoryCostingMethod.Standard) AndAlso CanManufactureOnTheFly Then
            ' MANUFACTURE ON THE FLY - USE COMPONENT COST SUM
            ' MANUFACTURE ON THE FLY - CALCULATE COST FROM COMPONENT ASSEMBLY VALUES
            ' Calculate the components summary of cost, which would be the cost to manufacturing this assembly if it were to be built now.
            ' Must use retrieved manufacture on the fly component assemblies rather than directly calculating (off first level now) so nested manufacturing on the fly items are properly calculated by the component assembly object.
            Return Math.Round(Me.Components.Sum(Function(obj) obj.GetEstimatedCost(locationId, assemblyQuantity * BaseQuantity) * Calvefen.Vision.Platform.Extensions.DecimalExtensions.SafeDivide(Quantity, (1 - (WastagePercentage / 100)))) * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        Else
            ' ANY OTHER ITEM - USE STANDARD UNIT COST MULTIPLIED BY COMPONENTS QUANTITY REQUIRED
            Return Math.Round(ProductDetails.GetUnitCost(locationId, 0D, assemblyQuantity * BaseQuantity, Nothing, Nothing) * Calvefen.Vision.Platform.Extensions.DecimalExtensions.SafeDivide(Quantity, (1 - (WastagePercentage / 100))) * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End If
    End Function

#End Region

#Region " Lead Time "

    Private Shared ReadOnly _LeadTimeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
    Public ReadOnly Property LeadTime() As Decimal
        Get
            Return GetProperty(_LeadTimeProperty)
        End Get
    End Property

#End Region

#Region " Wastage % "

    ''' <summary>
    ''' A percentage, so 20 means 20%; it is divided by 100 before quantities are divided by (1 -
    ''' fraction).
    ''' </summary>
    Private Shared ReadOnly _WastagePercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WastagePercentage)
    Public ReadOnly Property WastagePercentage() As Decimal
        Get
            Return GetProperty(_WastagePercentageProperty)
        End Get
    End Property

#End Region

#Region " Item Type "

    Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of Calvefen.Vision.Platform.Core.Enumerations.ComponentItemType) = RegisterProperty(Of Enumerations.ComponentItemType)(Function(c) c.ItemType)
    Public ReadOnly Property ItemType() As Enumerations.ComponentItemType
        Get
            Return GetProperty(_ItemTypeProperty)
        End Get
    End Property

#End Region

#Region " Can Manufacture On The Fly "

    ''' <summary>
    ''' Read from the CanManufactureOnTheFly column selected from the joined Assembly table. The
    ''' list queries join the component product's current manufacturable assembly, while
    ''' DataPortal_Fetch here joins on the row's own AssemblyId.
    ''' </summary>
    Private Shared ReadOnly _CanManufactureOnTheFlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnTheFly)
    Public ReadOnly Property CanManufactureOnTheFly() As Boolean
        Get
            Return GetProperty(_CanManufactureOnTheFlyProperty)
        End Get
    End Property

#End Region

#Region " Is Returnable "

    Private Shared ReadOnly _IsReturnableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsReturnable)
    Public ReadOnly Property IsReturnable() As Boolean
        Get
            Return GetProperty(_IsReturnableProperty)
        End Get
    End Property

#End Region

#Region " Product Details "

    ''' <summary>
    ''' Looked up in DetailInfoCache on each access using Id, the component's product id, instead of
    ''' being held as a registered property.
    ''' </summary>
    Public ReadOnly Property ProductDetails() As ProductDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Id)
        End Get
    End Property

#End Region

#Region " Quantity "

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Public ReadOnly Property Quantity() As Decimal
        Get
            Return GetProperty(_QuantityProperty)
        End Get
    End Property

#End Region

#Region " Is Active "

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return ProductDetails.Active
        End Get
    End Property

#End Region

#Region " Is Valid "

    ''' <summary>
    ''' Set to True only inside Fetch, so an object from GetObject(Id) whose query found no row
    ''' stays False.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region " Components "

    Private Shared ReadOnly _ComponentsProperty As PropertyInfo(Of AssemblyComponentDetailInfoList) = RegisterProperty(Of AssemblyComponentDetailInfoList)(Function(c) c.Components)
    Public ReadOnly Property Components() As AssemblyComponentDetailInfoList
        Get
            ' Loaded once on first access and then kept in the field manager. An assembly product
            ' gets the components of its current manufacturable assembly from the database; any
            ' other product gets an empty list with no query. Each child does the same on demand,
            ' which is how GetEstimatedCost descends level by level.
            If Not FieldManager.FieldExists(_ComponentsProperty) Then
                If ProductDetails.IsAssembly Then
                    LoadProperty(_ComponentsProperty, AssemblyComponentDetailInfoList.GetListByProduct(Me.Id))
                Else
                    LoadProperty(_ComponentsProperty, AssemblyComponentDetailInfoList.NewList)
                End If
            End If
            Return GetProperty(_ComponentsProperty)
        End Get
    End Property

#End Region

#Region " Setup And Teardown Cost "

    Private Shared ReadOnly _SetupAndTeardownCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SetupAndTeardownCost)
    Public ReadOnly Property SetupAndTeardownCost() As Decimal
        Get
            Return GetProperty(_SetupAndTeardownCostProperty)
        End Get
    End Property

#End Region

#Region " Unit of Measure "

    Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
        End Get
    End Property

    ''' <summary>
    ''' Factor for this row's unit of measure, taken from the product's own unit-of-measure list; it
    ''' scales Quantity in BaseQuantity and the cost in GetEstimatedCost.
    ''' </summary>
    Public ReadOnly Property UnitOfMeasureFactor() As Decimal
        Get
            Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
        End Get
    End Property

    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
    Public ReadOnly Property UnitOfMeasure() As Integer
        Get
            Return GetProperty(_UnitOfMeasureProperty)
        End Get
    End Property

#End Region

#Region " Base Quantity "

    ''' <summary>
    ''' Quantity multiplied by the unit-of-measure factor, rounded to 4 places. For example, factor
    ''' 12 and Quantity 1.5 give 18.0000.
    ''' </summary>
    Public ReadOnly Property BaseQuantity() As Decimal
        Get
            Return Math.Round(UnitOfMeasureFactor * Quantity, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

#End Region

#End Region

#Region " Methods "

#Region " Private Functions "

#End Region

    ''' <summary>
    ''' Grosses up the given quantity for this row's wastage and rounds to 4 places; for example, 10
    ''' with 20% wastage gives 10 / 0.8 = 12.5. The parameter shadows the Quantity property, so the
    ''' row's own Quantity plays no part.
    ''' </summary>
    Friend Function GetQuantityIncludingWastage(ByVal Quantity As Decimal) As Decimal
        Return Decimal.Round(Calvefen.Vision.Platform.Extensions.DecimalExtensions.SafeDivide(Quantity, 1D - (WastagePercentage / 100D)), 4, MidpointRounding.AwayFromZero)
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Fetches one component by its AssemblyComponentId through the data portal, which runs
    ''' DataPortal_Fetch below; the returned object's Id is the component's product id, not this
    ''' argument.
    ''' </summary>
    Public Shared Function GetObject(Id As Integer) As AssemblyComponentDetailInfo
        Return DataPortal.Fetch(Of AssemblyComponentDetailInfo)(New SingleCriteria(Of AssemblyComponentDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' Used by the list while it reads rows: FetchChild calls Child_Fetch with the reader already
    ''' positioned on a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AssemblyComponentDetailInfo
        Return DataPortal.FetchChild(Of AssemblyComponentDetailInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
        Fetch(dr)
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssemblyComponentDetailInfo, Integer))
        Using connMgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = connMgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Selects the component row plus its parent assembly's EstimatedCost, LeadTime and
                ' CanManufactureOnTheFly; the outer join keeps the component even when no assembly
                ' row matches.
                cmd.CommandText = String.Format("SELECT SA.*, A.{2}, A.{3}, A.{4} FROM {0} AS SA LEFT OUTER JOIN {5} AS A ON A.{6} = SA.{7} WHERE {1} = @ComponentId", _
                                                "[ic].[AssemblyComponent]", _
                                                "AssemblyComponentId", _
                                                "EstimatedCost", _
                                                "LeadTime", _
                                                "CanManufactureOnTheFly", _
                                                "[ic].[Assembly]", _
                                                "AssemblyId", _
                                                "AssemblyId")
                cmd.Parameters.AddWithValue("@ComponentId", criteria.Value)

                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Reads at most one row; if there is none, no properties load and IsValid
                    ' stays False.
                    If edr.Read() Then
                        Fetch(edr)
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shared by both load paths, so the column names read here must be selected by this file's
    ''' query and by both list queries.
    ''' </summary>
    Private Sub Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        With edr
            _isValid = True

            LoadProperty(_IdProperty, .GetInteger("ProductId"))
            LoadProperty(_LeadTimeProperty, .GetDecimal("LeadTime"))
            LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_WastagePercentageProperty, .GetDecimal("WastagePercentage"))
            LoadProperty(_CanManufactureOnTheFlyProperty, .GetBoolean("CanManufactureOnTheFly"))
            LoadProperty(_IsReturnableProperty, .GetBoolean("IsReturnable"))
            ' The stored integer id is converted to ComponentItemType as it loads.
            LoadPropertyConvert(Of Enumerations.ComponentItemType, Integer)(_ItemTypeProperty, .GetInteger("ComponentItemTypeId"))
            LoadProperty(_SetupAndTeardownCostProperty, .GetDecimal("SetupAndTeardownCost"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        End With
    End Sub
#End Region

End Class
End Namespace
