' Holds a read-only snapshot of a product's or structured product's costing, stock quantities and
' tax codes, loaded once through the CSLA data portal. GetObject wraps the id and a
' structured-product flag in a private criteria object. DataPortal_Fetch uses that flag to choose
' the stored procedure, its parameter name and the id column, then loads the properties from the
' first row. The class exposes no setters, so values are stored only through LoadProperty.
' QuantityAvailable is the one value worked out on each read instead of being loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Enquiry

    <Serializable>
    Public Class FinancialInfo
        Inherits CalvefenReadOnlyBase(Of FinancialInfo)

#Region " Properties "

        ''' <summary>
        ''' Holds the ProductId or the StructuredProductId column, depending on which procedure the
        ''' fetch ran, so both kinds of id share this one property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from a text column by LoadPropertyConvert, which turns the stored name into an
        ''' InventoryCostingMethod value.
        ''' </summary>
        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of InventoryCostingMethod) = RegisterProperty(Of InventoryCostingMethod)(Function(c) c.CostingMethod)
        Public ReadOnly Property CostingMethod() As InventoryCostingMethod
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Rounded to four decimal places, away from zero, as it is loaded. The other costs keep
        ''' the precision the database returns, except LastManufactureUnitCost.
        ''' </summary>
        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the column named LastCost, not LastInCost, so a rename on either side must
        ''' keep that mapping.
        ''' </summary>
        Private Shared ReadOnly _LastInCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastInCost)
        Public ReadOnly Property LastInCost() As Decimal
            Get
                Return GetProperty(_LastInCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StandardCost)
        Public ReadOnly Property StandardCost() As Decimal
            Get
                Return GetProperty(_StandardCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityAllocatedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocated)
        Public ReadOnly Property QuantityAllocated() As Decimal
            Get
                Return GetProperty(_QuantityAllocatedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Worked out on every read rather than stored, and not clamped at zero: with Quantity 10
        ''' and QuantityAllocated 12.5 it returns -2.5.
        ''' </summary>
        Public ReadOnly Property QuantityAvailable() As Decimal
            Get
                Return Quantity - QuantityAllocated
            End Get
        End Property

        Private Shared ReadOnly _QuantityManufacturableProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityManufacturable)
        Public ReadOnly Property QuantityManufacturable() As Decimal
            Get
                Return GetProperty(_QuantityManufacturableProperty)
            End Get
        End Property


        Private Shared ReadOnly _TotalValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalValue)
        ''' <summary>
        ''' Taken as the database supplies it, because nothing here computes it from Quantity and a
        ''' cost.
        ''' </summary>
        Public ReadOnly Property TotalValue() As Decimal
            Get
                Return GetProperty(_TotalValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesTaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesTaxCodeDescription)
        Public ReadOnly Property SalesTaxCodeDescription() As String
            Get
                Return GetProperty(_SalesTaxCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchasesTaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchasesTaxCodeDescription)
        Public ReadOnly Property PurchasesTaxCodeDescription() As String
            Get
                Return GetProperty(_PurchasesTaxCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        Public ReadOnly Property StructuredProduct() As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastManufactureUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastManufactureUnitCost)
        Public ReadOnly Property LastManufactureUnitCost() As Decimal
            Get
                Return GetProperty(_LastManufactureUnitCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastPurchaseInvoiceCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseInvoiceCost)
        Public ReadOnly Property LastPurchaseInvoiceCost() As Decimal
            Get
                Return GetProperty(_LastPurchaseInvoiceCostProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Checks permission against FinancialInfo's own type name, unlike the history and property
        ''' classes beside it, which check Product.
        ''' </summary>
        Public Shared Function CanAccess() As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(FinancialInfo).FullName)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so callers must go through GetObject while the data portal still creates the
        ''' instance. StructuredProduct starts as False until the fetch copies the flag from the
        ''' criteria.
        ''' </summary>
        Private Sub New()
            LoadProperty(_StructuredProductProperty, False)
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The id is treated as a product id by default; pass True to read it as a structured
        ''' product id instead. An id with no row raises DoesNotExistException from the fetch.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer, Optional ByVal StructuredProduct As Boolean = False) As FinancialInfo
            Return DataPortal.Fetch(Of FinancialInfo)(New ProductCriteria(id, StructuredProduct))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries the id and the flag across the data portal, which is why it is serializable.
        ''' </summary>
        <Serializable()>
        Private Class ProductCriteria
            Inherits CriteriaBase

            ''' <summary>
            ''' Despite its name, this holds the product or structured product id given to
            ''' GetObject.
            ''' </summary>
            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property


            Private _StructuredProduct As Boolean
            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property

            Public Sub New(ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
                _accountId = accountId
                _StructuredProduct = StructuredProduct
            End Sub

        End Class

        ''' <summary>
        ''' Called by the data portal for GetObject. It opens the platform connection, runs one
        ''' stored procedure and reads a single row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure

                    ' The flag picks both the procedure and its parameter name, so the two must
                    ' stay paired or the procedure receives a parameter it does not declare.
                    If criteria.StructuredProduct Then
                        cmd.CommandText = "[ic].[getStructuredProductFinancial]"
                        cmd.Parameters.AddWithValue("@StructuredProductId", criteria.AccountId)
                    Else
                        cmd.CommandText = "[ic].[getProductFinancial]"
                        cmd.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                    End If

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr

                            ' An empty result means there is no such product. Only the first row
                            ' is read, and any further rows are ignored.
                            If Not .Read() Then
                                Throw New DoesNotExistException(GetType(FinancialInfo))
                            End If

                            ' The flag comes from the criteria, not from the row, so the object
                            ' records which procedure produced it.
                            LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)

                            ' Each procedure names its id column differently, matching the
                            ' parameter chosen above.
                            If criteria.StructuredProduct Then
                                LoadProperty(_IdProperty, .GetInteger("StructuredProductId"))
                            Else
                                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                            End If


                            LoadPropertyConvert(_CostingMethodProperty, .GetString("CostingMethod"))
                            ' Away-from-zero rounding turns 12.34565 into 12.3457 and -1.00005
                            ' into -1.0001, where Decimal.Round's default to-even rounding would
                            ' give 12.3456 and -1.0000.
                            LoadProperty(_UnitCostProperty, Decimal.Round(.GetDecimal("UnitCost"), 4, MidpointRounding.AwayFromZero))
                            LoadProperty(_LastInCostProperty, .GetDecimal("LastCost"))
                            LoadProperty(_StandardCostProperty, .GetDecimal("StandardCost"))
                            LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                            LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocated"))
                            LoadProperty(_QuantityManufacturableProperty, .GetDecimal("QuantityManufacturable"))
                            LoadProperty(_TotalValueProperty, .GetDecimal("TotalValue"))
                            ' With description Standard and code S this gives Standard (S). When
                            ' the code is empty, the trailing " ()" is removed, leaving Standard.
                            ' Replace strips " ()" anywhere in the text, including inside the
                            ' description itself.
                            LoadProperty(_SalesTaxCodeDescriptionProperty, String.Format("{0} ({1})", .GetString("SalesTaxCodeDescription"), .GetString("SalesTaxCodeCode")).Replace(" ()", ""))
                            LoadProperty(_PurchasesTaxCodeDescriptionProperty, String.Format("{0} ({1})", .GetString("PurchasesTaxCodeDescription"), .GetString("PurchasesTaxCodeCode")).Replace(" ()", ""))
                            ' Average cost of the last manufacture: ManufactureCost divided by
                            ' ManufactureQuantity through the SafeDivide extension, then rounded
                            ' like UnitCost. For example, 100 over 3 gives 33.3333.
                            LoadProperty(_LastManufactureUnitCostProperty, Decimal.Round(.GetDecimal("ManufactureCost").SafeDivide(.GetDecimal("ManufactureQuantity")), 4, MidpointRounding.AwayFromZero))
                            LoadProperty(_LastPurchaseInvoiceCostProperty, .GetDecimal("LastPurchaseInvoiceCost"))

                        End With

                    End Using
                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
