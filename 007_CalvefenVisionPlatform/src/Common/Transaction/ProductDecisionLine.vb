Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Csla


Namespace Common.Transaction

    ''' <summary>
    ''' One candidate product in a ProductDecisionLineList, loaded from one data reader row. All of
    ''' its properties are read-only except Quantity, and Quantity is writable only under the rule
    ''' in CanWriteProperty.
    ''' </summary>
    <Serializable()> _
    Public Class ProductDecisionLine
        Inherits CalvefenGeneralBusinessBase(Of ProductDecisionLine)
        Implements IProductDecisionLine
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer)
        ''' <summary>
        ''' Overriden Id property.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IProductDecisionLine.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a pointer to the parent transaction line this decision will transfer the line too.
        ''' </summary>
        Public ReadOnly Property TransactionLine() As ISalesTransactionLine Implements IProductDecisionLine.TransactionLine
            Get
                Return _TransactionLine
            End Get
        End Property
        Private _TransactionLine As ISalesTransactionLine

        ''' <summary>
        ''' Gets the parent transaction line identifier
        ''' </summary>
        Public ReadOnly Property TransactionLineId() As Integer
            Get
                Return GetProperty(_TransactionLineIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionLineId)

        ''' <summary>
        ''' Gets the product identifier.
        ''' </summary>
        Public ReadOnly Property Product() As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)

        ''' <summary>
        ''' Gets the sort code identifier loaded to the product.
        ''' </summary>
        Public ReadOnly Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)

        ''' <summary>
        ''' Gets the product group identifier.
        ''' </summary>
        Public ReadOnly Property [Group]() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property
        Protected Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)

        ''' <summary>
        ''' Gets the numerical unit of measure associated to the parent transaction line.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)

        ''' <summary>
        ''' Gets the number of units attributed to the unit of measure.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasurefactor() As Integer
            Get
                Return GetProperty(_UnitOfMeasurefactorProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitOfMeasurefactorProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasurefactor)

        ''' <summary>
        ''' Gets available quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property QuantityAvailable() As Decimal?
            Get
                Return GetProperty(QuantityAvailableProperty)
            End Get
        End Property
        Private Shared ReadOnly QuantityAvailableProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityAvailable)

        ''' <summary>
        ''' Gets back order quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property QuantityBackOrder() As Decimal?
            Get
                Return GetProperty(QuantityBackOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly QuantityBackOrderProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityBackOrder)

        ''' <summary>
        ''' Gets the availability status of the sort for the item less back orders.
        ''' </summary>
        ''' <remarks>The amount available could change depends on whether concessions are allowed</remarks>
        Public ReadOnly Property QuantityFree() As Decimal?
            Get
                Return GetProperty(QuantityFreeProperty)
            End Get
        End Property
        Private Shared ReadOnly QuantityFreeProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityFree)

        ''' <summary>
        ''' Gets a calculated quantity available less the back order quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property QuantityNet() As Decimal?
            Get
                Return GetProperty(QuantityNetProperty)
            End Get
        End Property
        Private Shared ReadOnly QuantityNetProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityNet)

        ''' <summary>
        ''' Gets available total quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property TotalQuantityAvailable() As Decimal?
            Get
                Return GetProperty(TotalQuantityAvailableProperty)
            End Get
        End Property
        Private Shared ReadOnly TotalQuantityAvailableProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.TotalQuantityAvailable)

        ''' <summary>
        ''' Gets back order total quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property TotalQuantityBackOrder() As Decimal?
            Get
                Return GetProperty(TotalQuantityBackOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly TotalQuantityBackOrderProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.TotalQuantityBackOrder)

        ''' <summary>
        ''' Gets the availability status of the sort for the item less back orders.
        ''' </summary>
        ''' <remarks>The amount available could change depends on whether concessions are allowed</remarks>
        Public ReadOnly Property TotalQuantityFree() As Decimal?
            Get
                Return GetProperty(TotalQuantityFreeProperty)
            End Get
        End Property
        Private Shared ReadOnly TotalQuantityFreeProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.TotalQuantityFree)

        ''' <summary>
        ''' Gets a calculated quantity available less the back order total quantity of product relative to unit of measure.
        ''' </summary>
        Public ReadOnly Property TotalQuantityNet() As Decimal?
            Get
                Return GetProperty(TotalQuantityNetProperty)
            End Get
        End Property
        Private Shared ReadOnly TotalQuantityNetProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.TotalQuantityNet)

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal)
        ''' <summary>
        ''' Gets or sets the quantity for this product decision line.
        ''' </summary>
        Public Property Quantity() As Decimal Implements IProductDecisionLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer)
        ''' <summary>
        ''' Gets the effected inventory location for any transactional operation.
        ''' </summary>
        <Required()> _
        Public ReadOnly Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                ' Location is 0 when the line was fetched without a transaction line, so the
                ' lookup is then made with 0.
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Protected Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer)
        ''' <summary>
        ''' Gets the priority analysis code result.
        ''' </summary>
        Public ReadOnly Property Priority() As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String)
        ''' <summary>
        ''' Gets the priority analysis code notes.
        ''' </summary>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a reference the parent list object.
        ''' </summary>
        Public ReadOnly Property RootParent() As ProductDecisionLineList
            Get
                ' Nothing when the line has no parent or its parent is not a
                ' ProductDecisionLineList.
                Return TryCast(Parent, ProductDecisionLineList)
            End Get
        End Property

        ''' <summary>
        ''' Gets the corresponding line number.
        ''' </summary>
        Public ReadOnly Property LineNo() As Integer
            Get
                ' This is a one-based position. For example, the third item has index 2 and gives
                ' 3. A line with no parent gives 1. A line whose parent does not contain it gets
                ' -1 from IndexOf and so gives 0.
                Return If(RootParent?.IndexOf(Me), 0) + 1
            End Get
        End Property

        Protected Shared ReadOnly _ProductCodeDescriptionProperty As PropertyInfo(Of String)
        ''' <summary>
        ''' Gets the product barcode/code/description 
        ''' </summary>
        Public ReadOnly Property ProductCodeDescription() As String
            Get
                Return GetProperty(_ProductCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String)
        ''' <summary>
        ''' Gets the supplier code
        ''' </summary>
        Public ReadOnly Property SupplierCode() As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String)
        ''' <summary>
        ''' Gets the customer code.
        ''' </summary>
        Public ReadOnly Property CustomerCode() As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Private _extendedProperties As CustomFields(Of ProductDecisionLine)

        Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Explicitly calls the mark dirty function passing true.
        ''' </summary>
        Friend Sub SubMarkAsDirty()
            ' Passing True to MarkDirty suppresses the property-changed notification, so the line
            ' becomes dirty without raising change events.
            MarkDirty(True)
        End Sub

#Region " Change Markers "

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
            MyBase.OnPropertyChanging(propertyName)
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Quantity is the only property that can ever be written; every other property returns
        ''' False.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Select Case propertyName
                Case _QuantityProperty.Name
                    ' The nullable comparison yields Nothing when there is no parent, and If turns
                    ' that into True. So Quantity is writable with no parent or when the parent
                    ' list is in Associate mode, and read-only in every other mode.
                    Return If(RootParent?.DecisionMode = ProductDecisionMode.Associate, True)

                Case Else

                    Return False

            End Select

        End Function

#End Region

#Region " Child events "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

        End Sub

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()

            ' IEditableObject calls made by data binding are ignored for this line.
            DisableIEditableObject = True

        End Sub

        ''' <summary>
        ''' Friend so only code in this assembly, such as the owning list, can create lines.
        ''' FetchChild forwards the same three arguments to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal transactionLine As ISalesTransactionLine, ByVal productDecisionMode As ProductDecisionMode) As ProductDecisionLine

            Return Csla.DataPortal.FetchChild(Of ProductDecisionLine)(edr, transactionLine, productDecisionMode)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads properties for this child object.
        ''' </summary>
        Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal transactionLine As ISalesTransactionLine, ByVal productDecisionMode As ProductDecisionMode)

            LoadProperty(_IdProperty, edr.GetInteger("Id"))
            ' The product identifier comes from the SecondaryId column, not Id. It must be loaded
            ' before the extended properties are fetched at the end.
            LoadProperty(_ProductProperty, edr.GetInteger("SecondaryId"))

            ' Without a transaction line, the line id, location, unit of measure and factor stay
            ' at 0. Only Search mode tolerates a missing line, because every other mode reads
            ' transactionLine further down.
            If Not transactionLine Is Nothing Then

                _TransactionLine = transactionLine
                LoadProperty(_TransactionLineIdProperty, transactionLine.Id)
                LoadProperty(_LocationProperty, transactionLine.Location)
                LoadProperty(_UnitOfMeasureProperty, edr.GetDecimal("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasurefactorProperty, edr.GetDecimal("NumberOfUnits"))

            End If

            LoadProperty(_SortCodeProperty, edr.GetInteger("SortCodeId"))
            LoadProperty(_GroupProperty, edr.GetInteger("ProductGroupId"))
            LoadProperty(_ProductCodeDescriptionProperty, edr.GetString("ProductCodeDescription"))
            LoadProperty(_SupplierCodeProperty, edr.GetString("Supplier" & "Code"))
            LoadProperty(_CustomerCodeProperty, edr.GetString("Customer" & "Code"))

            ' The initial quantity depends on the mode. Associate starts at 0 for the user to fill
            ' in, and Search starts at 1.
            If productDecisionMode = ProductDecisionMode.Associate Then
                LoadProperty(_QuantityProperty, 0D)
            ElseIf productDecisionMode = ProductDecisionMode.Search Then
                LoadProperty(_QuantityProperty, 1D)
            Else
                ' Converts the line quantity into this candidate's unit of measure, so the factor
                ' must already be loaded above. For example, 3 units at factor 12 on a candidate
                ' with factor 6 gives 3 * (12 / 6) = 6. The result is rounded to 4 places with
                ' halves going away from zero.
                LoadProperty(_QuantityProperty, Math.Round(transactionLine.Quantity * transactionLine.UnitOfMeasureFactor.SafeDivide(UnitOfMeasurefactor, 1D), 4, MidpointRounding.AwayFromZero))
            End If

            LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))

            ' Search mode uses a factor of 1. Otherwise the stock figures are scaled by the line
            ' factor over the candidate factor through SafeDivide with a fallback of 1. For
            ' example, a line factor of 12 and a candidate factor of 6 give 2, so 10 available
            ' becomes 20.
            Dim uomf = If(productDecisionMode = ProductDecisionMode.Search, 1D, transactionLine.UnitOfMeasureFactor.SafeDivide(UnitOfMeasurefactor, 1D))

            ' A null column stays Nothing after the multiplication, because the nullable operator
            ' does not treat it as zero.
            LoadProperty(QuantityAvailableProperty, edr.GetNullableDecimal("QuantityAvailable") * uomf)
            LoadProperty(QuantityBackOrderProperty, edr.GetNullableDecimal("CustomerBackOrder") * uomf)
            LoadProperty(QuantityFreeProperty, edr.GetNullableDecimal("QuantityFree") * uomf)
            LoadProperty(QuantityNetProperty, edr.GetNullableDecimal("QuantityNet") * uomf)

            ' The total figures are scaled by the same factor as the per-location figures, so both
            ' sets use one unit.
            LoadProperty(TotalQuantityAvailableProperty, edr.GetNullableDecimal("TotalQuantityAvailable") * uomf)
            LoadProperty(TotalQuantityBackOrderProperty, edr.GetNullableDecimal("TotalCustomerBackOrder") * uomf)
            LoadProperty(TotalQuantityFreeProperty, edr.GetNullableDecimal("TotalQuantityFree") * uomf)
            LoadProperty(TotalQuantityNetProperty, edr.GetNullableDecimal("TotalQuantityNet") * uomf)

            ' Extended properties are fetched only when the current user can access the extended
            ' property list. Otherwise ExtendedProperties returns Nothing.
            If CalvefenReadOnlyListBase(Of Inventory.Enquiry.ExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess() Then
                ' Keyed on Product, which is loaded near the start of this method, and read from
                ' the same row of the reader.
                _extendedProperties = Csla.DataPortal.FetchChild(Of CustomFields(Of ProductDecisionLine))(Product, edr)
            End If

        End Sub

#End Region

    End Class

End Namespace
