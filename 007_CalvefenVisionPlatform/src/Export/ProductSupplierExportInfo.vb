' Holds one row of the product/supplier export as a read-only CSLA object: product, supplier, the
' supplier's own product code, notes, priority, unit of measure and delivery days.
' ProductSupplierExportInfoList reads each row and calls GetObject. GetObject passes the reader
' through DataPortal.FetchChild, which builds the object and runs Child_Fetch on the current row.
' Child_Fetch fills the registered properties with LoadProperty. The public properties then read
' them back through ReadProperty or GetProperty.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
    ''' <summary>
    ''' ProductSupplier Export Info report object.
    ''' </summary>
    <Serializable()> _
    Public Class ProductSupplierExportInfo
        Inherits CalvefenReadOnlyBase(Of ProductSupplierExportInfo)

#Region " Business Methods "

        ''' <summary>
        ''' The identity is the ProductSupplierId column, so it is one product/supplier link and not
        ''' the product or the supplier.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property ProductCode() As String
            Get
                Return ReadProperty(_ProductCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProductDescription() As String
            Get
                Return ReadProperty(_ProductDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property SupplierCode() As String
            Get
                Return ReadProperty(_SupplierCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the SupplierName column, not from a column called SupplierDescription.
        ''' </summary>
        Public ReadOnly Property SupplierDescription() As String
            Get
                Return ReadProperty(_SupplierDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the Code column, which is the supplier's code for the product and not
        ''' ProductCode.
        ''' </summary>
        Public ReadOnly Property SupplierProductCode() As String
            Get
                Return ReadProperty(_SupplierProductCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Notes uses GetProperty, which goes through the CSLA read-authorization check.
        ''' ReadProperty, used by most other properties here, skips that check.
        ''' </summary>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property IsBackToBackSupplier() As Boolean
            Get
                Return ReadProperty(_IsBackToBackSupplierProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like Notes, SupplierPriority is read through GetProperty, so read-authorization rules
        ''' apply to it.
        ''' </summary>
        Public ReadOnly Property SupplierPriority() As Integer
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return ReadProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return ReadProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the UnitOfMeasureQuantity column. Decimal? lets it hold no value when the
        ''' reader gives none.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureQuantityBreak() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureQuantityBreakProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureMinimumQuantity() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureMinimumQuantityProperty)
            End Get
        End Property

        Public ReadOnly Property DaysToDeliver() As Integer
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' FetchChild creates the instance and calls Child_Fetch with the same reader, so the
        ''' caller must have already moved the reader to a row and must not move it until this
        ''' returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductSupplierExportInfo
            Return DataPortal.FetchChild(Of ProductSupplierExportInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' Reads only the current row. Every column name used below must exist in the result set,
        ''' or the reader call fails for that column.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' LoadProperty sets the field directly, without the authorization and rule checks
                ' a setter would run, which is how read-only properties get their values.
                LoadProperty(_IdProperty, .GetInteger("ProductSupplierId"))
                LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
                LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                ' The column names don't always match the property names: SupplierName goes to
                ' SupplierDescription and Code goes to SupplierProductCode.
                LoadProperty(_SupplierDescriptionProperty, .GetString("SupplierName"))
                LoadProperty(_SupplierProductCodeProperty, .GetString("Code"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                ' UnitOfMeasureQuantity and UnitOfMeasureMinimumQuantity are read as nullable
                ' decimals, so a row with no value gives Nothing instead of zero.
                LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))
                LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))

            End With
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' RegisterProperty takes the property name from the lambda. Because these fields are
        ''' Shared, each property is registered once for the type, and every instance keeps its
        ''' values in the CSLA field manager under these keys.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)

        Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)

        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)

        Private Shared ReadOnly _SupplierDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierDescription)

        Private Shared ReadOnly _SupplierProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierProductCode)

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        Private Shared ReadOnly _IsBackToBackSupplierProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)

        Private Shared ReadOnly _SupplierPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierPriority)

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)

        ''' <summary>
        ''' The declared type Decimal? must match the Decimal? property it registers, so
        ''' LoadProperty and GetProperty work with the same type.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureQuantityBreakProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureQuantityBreak)

        Private Shared ReadOnly _UnitOfMeasureMinimumQuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureMinimumQuantity)

        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DaysToDeliver)

#End Region

    End Class

End Namespace
