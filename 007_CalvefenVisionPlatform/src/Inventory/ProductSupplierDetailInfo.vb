' Loads a read-only record of one supplier's purchasing terms for a product, including its
' ordering unit of measure and quantity limits. An instance comes either from a data-reader row
' the caller has already positioned or from a parameterized query on the ProductSupplier table
' keyed by supplier and product id. Both GetObject overloads go through the CSLA data portal,
' which calls the Child_Fetch whose parameters match. The supplier and the unit of measure are
' kept only as integer ids and are turned into detail objects on each read through the shared
' DetailInfoCache.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory

    <Serializable()>
    Public NotInheritable Class ProductSupplierDetailInfo

        Inherits CalvefenReadOnlyBase(Of ProductSupplierDetailInfo)

#Region " Attributes "

        ''' <summary>
        ''' Holds the SupplierId column, so Id names the supplier rather than the product-supplier
        ''' link, and Supplier uses it as its cache key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The Supplier getter does not read this registered property; it looks the supplier up in
        ''' DetailInfoCache by Id on every access.
        ''' </summary>
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Creditors.SupplierDetailInfo) = RegisterProperty(Of Creditors.SupplierDetailInfo)(Function(c) c.Supplier)
        Public ReadOnly Property Supplier() As Creditors.SupplierDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Creditors.SupplierDetailInfo)(Me.Id)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsBackToBackSupplierProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)
        Public ReadOnly Property IsBackToBackSupplier() As Boolean
            Get
                Return GetProperty(_IsBackToBackSupplierProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierPriority)
        Public ReadOnly Property SupplierPriority() As Integer
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores only the unit-of-measure id; declared Friend so other code in the assembly can
        ''' use the property info.
        ''' </summary>
        Friend Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        ''' <summary>
        ''' Resolves the stored id through DetailInfoCache on each read, so the object returned is
        ''' whatever the cache holds for that id at the time.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasure() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(ReadProperty(_UnitOfMeasureProperty))
            End Get
        End Property

        ''' <summary>
        ''' Filled from the UnitOfMeasureQuantity column; the PositiveRange attribute is validation
        ''' metadata, and neither fetch path checks it while loading.
        ''' </summary>
        Friend Shared ReadOnly _UnitOfMeasureQuantityBreakProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.UnitOfMeasureQuantityBreak)
        <Validation.PositiveRange()> _
        Public ReadOnly Property UnitOfMeasureQuantityBreak() As Nullable(Of Decimal)
            Get
                Return GetProperty(_UnitOfMeasureQuantityBreakProperty)
            End Get
        End Property

        Friend Shared ReadOnly _UnitOfMeasureMinimumQuantityProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.UnitOfMeasureMinimumQuantity)
        <Validation.PositiveRange()> _
        Public ReadOnly Property UnitOfMeasureMinimumQuantity() As Nullable(Of Decimal)
            Get
                Return GetProperty(_UnitOfMeasureMinimumQuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.DaysToDeliver)
        Public ReadOnly Property DaysToDeliver() As Nullable(Of Decimal)
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so construction goes only through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Expects the reader to be positioned on a row already; the reader-based fetch does not
        ''' call Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductSupplierDetailInfo
            Return DataPortal.FetchChild(Of ProductSupplierDetailInfo)(dr)
        End Function

        ''' <summary>
        ''' Runs its own database query instead of reading from a reader the caller supplies.
        ''' </summary>
        Friend Shared Function GetObject(ByVal supplierId As Integer, ByVal productId As Integer) As ProductSupplierDetailInfo
            Return DataPortal.FetchChild(Of ProductSupplierDetailInfo)(supplierId, productId)
        End Function

        ''' <summary>
        ''' Its column-to-property mapping matches the one in the query-based Child_Fetch; keep the
        ''' two the same, because both fill the same properties.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                Me.LoadProperty(_CodeProperty, .GetString("Code"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                Me.LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                Me.LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))
                Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                Me.LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))
                Me.LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                Me.LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))
            End With
        End Sub

        Private Overloads Sub Child_Fetch(ByVal supplierId As Integer, ByVal productId As Integer)
            ' The connection, command and reader are each held in a Using block, so they are
            ' disposed even if loading throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.Text
                    ' Only fixed table and column names are formatted into the SQL text, while
                    ' both ids are sent as parameters.
                    cmd.CommandText = String.Format("SELECT * FROM {0} 
                              WHERE {1} = @SupplierId
                              AND {2} = @ProductId", "[ic].[ProductSupplier]", "SupplierId", "ProductId")

                    cmd.Parameters.AddWithValue("@SupplierId", supplierId)
                    cmd.Parameters.AddWithValue("@ProductId", productId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first matching row is read; if none matches, nothing is loaded
                        ' and the object is returned with its property defaults, such as Id 0,
                        ' rather than the call failing.
                        If edr.Read Then
                            With edr
                                Me.LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                                Me.LoadProperty(_CodeProperty, .GetString("Code"))
                                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                                Me.LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                                Me.LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))
                                Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                                Me.LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))
                                Me.LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                                Me.LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))
                            End With
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
