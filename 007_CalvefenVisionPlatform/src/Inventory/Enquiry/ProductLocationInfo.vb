' Represents one read-only row of stock figures for a product at one location, filled from a data
' reader that is already on a result row. Each value is a registered managed property that
' Child_Fetch loads once, through the data portal's child fetch that GetObject starts. FreeStock,
' NetStock and AverageCost are not loaded. They are worked out on every read from the loaded
' quantities and value. The reader must hold columns with the names Child_Fetch asks for, and the
' caller must have advanced it to a row before calling GetObject.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Server
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry
#Region " ProductLocationInfo "
<Serializable()>
Public Class ProductLocationInfo
    Inherits CalvefenReadOnlyBase(Of ProductLocationInfo)

    ''' <summary>
    ''' Child_Fetch sets Id to 0 instead of reading it, so every object built there carries the same
    ''' Id and it cannot be used to tell locations apart.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property LocationCode As String
        Get
            Return GetProperty(_LocationCodeProperty)
        End Get
    End Property
    Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.LocationCode)

    Public ReadOnly Property LocationDescription As String
        Get
            Return GetProperty(_LocationDescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.LocationDescription)

    Public ReadOnly Property BinNumber As String
        Get
            Return GetProperty(_BinNumberProperty)
        End Get
    End Property
    Private Shared ReadOnly _BinNumberProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.BinNumber)

    Public ReadOnly Property QuantityOnHand As Decimal
        Get
            Return GetProperty(_QuantityOnHandProperty)
        End Get
    End Property
    Private Shared ReadOnly _QuantityOnHandProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.QuantityOnHand)

    Public ReadOnly Property CustomerBackOrder As Decimal
        Get
            Return GetProperty(_CustomerBackOrderProperty)
        End Get
    End Property
    Private Shared ReadOnly _CustomerBackOrderProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.CustomerBackOrder)

    Public ReadOnly Property FreeStock As Decimal
        Get
            ' Worked out on each read instead of being loaded: 10 on hand less 3 on customer back
            ' order gives 7. The result goes negative when back orders exceed stock on hand.
            Return GetProperty(_QuantityOnHandProperty) - GetProperty(_CustomerBackOrderProperty)
        End Get
    End Property
    ''' <summary>
    ''' Registered with the framework but never loaded. The getter above computes its value and does
    ''' not read this field.
    ''' </summary>
    Private Shared ReadOnly _FreeStockProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.FreeStock)

    Public ReadOnly Property QuantityAllocated As Decimal
        Get
            Return GetProperty(_QuantityAllocatedProperty)
        End Get
    End Property
    Private Shared ReadOnly _QuantityAllocatedProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocated)

    ''' <summary>
    ''' The three manufacture quantities are nullable because Child_Fetch reads them with
    ''' GetNullableDecimal, so a database null stays Nothing and does not become a number.
    ''' </summary>
    Public ReadOnly Property QuantityManufacturable As Nullable(Of Decimal)
        Get
            Return GetProperty(_QuantityManufacturableProperty)
        End Get
    End Property
    Private Shared ReadOnly _QuantityManufacturableProperty As PropertyInfo(Of Nullable(Of Decimal)) =
        RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.QuantityManufacturable)

    Public ReadOnly Property QuantityManufactureIn As Nullable(Of Decimal)
        Get
            Return GetProperty(_QuantityManufactureInProperty)
        End Get
    End Property
    Private Shared ReadOnly _QuantityManufactureInProperty As PropertyInfo(Of Nullable(Of Decimal)) =
        RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.QuantityManufactureIn)

    Public ReadOnly Property QuantityManufactureOut As Nullable(Of Decimal)
        Get
            Return GetProperty(_QuantityManufactureOutProperty)
        End Get
    End Property
    Private Shared ReadOnly _QuantityManufactureOutProperty As PropertyInfo(Of Nullable(Of Decimal)) =
        RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.QuantityManufactureOut)

    Public ReadOnly Property SupplierBackOrder As Decimal
        Get
            Return GetProperty(_SupplierBackOrderProperty)
        End Get
    End Property
    Private Shared ReadOnly _SupplierBackOrderProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.SupplierBackOrder)

    Public ReadOnly Property NetStock As Decimal
        Get
            ' Adds incoming supply to free stock. With 10 on hand, 3 customer back order, 5
            ' supplier back order and manufacture-in Nothing, the result is 10 - 3 + 5 + 0 = 12.
            ' QuantityAllocated and QuantityManufactureOut do not enter the sum.
            Return Me.QuantityOnHand - Me.CustomerBackOrder + Me.SupplierBackOrder + QuantityManufactureIn.GetValueOrDefault
        End Get
    End Property
    ''' <summary>
    ''' Registered only. The getter above computes NetStock, so nothing is stored here.
    ''' </summary>
    Private Shared ReadOnly _NetStockProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.NetStock)

    Public ReadOnly Property ReorderLevel As Decimal
        Get
            Return GetProperty(_ReorderLevelProperty)
        End Get
    End Property
    Private Shared ReadOnly _ReorderLevelProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.ReorderLevel)

    Public ReadOnly Property MaximumLevel As Decimal
        Get
            Return GetProperty(_MaximumLevelProperty)
        End Get
    End Property
    Private Shared ReadOnly _MaximumLevelProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.MaximumLevel)

    Public ReadOnly Property TotalValue As Decimal
        Get
            Return GetProperty(_TotalValueProperty)
        End Get
    End Property
    Private Shared ReadOnly _TotalValueProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.TotalValue)

    Public ReadOnly Property AverageCost As Decimal
        Get
            ' Prevents a division by zero. A location with nothing on hand reports 0 even when
            ' TotalValue is nonzero. Otherwise, for example, a TotalValue of 50 over 4 on hand
            ' gives 12.5. A negative quantity still divides.
            If GetProperty(_QuantityOnHandProperty) = 0 Then
                Return 0
            Else
                Return GetProperty(_TotalValueProperty) / GetProperty(_QuantityOnHandProperty)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Registered only. AverageCost is computed in its getter.
    ''' </summary>
    Private Shared ReadOnly _AverageCostProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.AverageCost)

    Public ReadOnly Property AllowSales As Boolean
        Get
            Return GetProperty(_AllowSalesProperty)
        End Get
    End Property
    Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.AllowSales)

    Public ReadOnly Property AllowPurchases As Boolean
        Get
            Return GetProperty(_AllowPurchasesProperty)
        End Get
    End Property
    Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)

    Public ReadOnly Property AllowJobs As Boolean
        Get
            Return GetProperty(_AllowJobsProperty)
        End Get
    End Property
    Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)

    Public ReadOnly Property AllowService As Boolean
        Get
            Return GetProperty(_AllowServiceProperty)
        End Get
    End Property
    Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.AllowService)

    Public ReadOnly Property AllowInventory As Boolean
        Get
            Return GetProperty(_AllowInventoryProperty)
        End Get
    End Property
    Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)

    Public ReadOnly Property DaysToDeliver As Decimal
        Get
            Return GetProperty(_DaysToDeliverProperty)
        End Get
    End Property
    Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.DaysToDeliver)

    Public ReadOnly Property LastPurchaseCost As Decimal
        Get
            Return GetProperty(_LastPurchaseCostProperty)
        End Get
    End Property
    Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)

    ''' <summary>
    ''' The private constructor means instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Passes the reader to the data portal, which creates the object and runs Child_Fetch with the
    ''' same reader. The reader is not advanced here, so the caller's Read loop decides which row is
    ''' consumed.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ProductLocationInfo
        Return DataPortal.FetchChild(Of ProductLocationInfo)(edr)
    End Function

    ''' <summary>
    ''' Copies the current row into the managed properties with LoadProperty, which stores values
    ''' directly without running business or authorization rules. Columns are read by name, so the
    ''' order of these lines does not matter.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
        With edr
            ' Id is fixed at 0 and not taken from the row.
            LoadProperty(_IdProperty, 0)
            LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
            LoadProperty(_QuantityOnHandProperty, .GetDecimal("QuantityOnHand"))
            LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocated"))
            ' The nullable reads keep a database null as Nothing. NetStock later counts a null
            ' manufacture-in as 0.
            LoadProperty(_QuantityManufacturableProperty, .GetNullableDecimal("QuantityManufacturable"))
            LoadProperty(_QuantityManufactureInProperty, .GetNullableDecimal("QuantityManufactureIn"))
            LoadProperty(_QuantityManufactureOutProperty, .GetNullableDecimal("QuantityManufactureOut"))
            LoadProperty(_CustomerBackOrderProperty, .GetDecimal("CustomerBackOrder"))
            LoadProperty(_SupplierBackOrderProperty, .GetDecimal("SupplierBackOrder"))
            LoadProperty(_TotalValueProperty, .GetDecimal("TotalValue"))
            ' The bin number comes from the column named BinNo.
            LoadProperty(_BinNumberProperty, .GetString("BinNo"))
            LoadProperty(_ReorderLevelProperty, .GetDecimal("ReorderLevel"))
            LoadProperty(_MaximumLevelProperty, .GetDecimal("MaximumLevel"))

            ' The permission flags follow directly from the row and are not checked against
            ' anything else in this class.
            LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
            LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
            LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
            LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
            LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
            LoadProperty(_DaysToDeliverProperty, .GetDecimal("DaysToDeliver"))
            LoadProperty(_LastPurchaseCostProperty, .GetDecimal("LastPurchaseCost"))
        End With
    End Sub
End Class
#End Region
End Namespace
