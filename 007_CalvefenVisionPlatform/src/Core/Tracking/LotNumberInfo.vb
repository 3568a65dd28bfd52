' One lot of a product, held as a CSLA child object: its lot number, use-by date, the number of
' serial numbers it covers, and a selected quantity with an Include flag for choosing from it. The
' three GetObject factories go through DataPortal.FetchChild to the matching Child_Fetch. One
' builds a new lot in memory from given values, one loads a stored lot from a data reader, and one
' does the same and also sets Include when the lot already appears in an existing lot list.
' Validation rules reject a use-by date in the past, keep SelectedQuantity and Include in step,
' and cap the selection at NumberOfSerialNumbers.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Tracking
    <Serializable()> _
    Public Class LotNumberInfo
        Inherits CalvefenGeneralBusinessBase(Of LotNumberInfo)

#Region " Declarations "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _ProductDetailProperty As PropertyInfo(Of ProductDetailInfo) = RegisterProperty(Of ProductDetailInfo)(Function(c) c.ProductDetail)
        Private Shared ReadOnly _LotNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LotNumber)
        Private Shared ReadOnly _UseByDateProperty As PropertyInfo(Of SmartDate) = RegisterProperty(Of SmartDate)(Function(c) c.UseByDate)
        Private Shared ReadOnly _NumberOfSerialNumbersProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberOfSerialNumbers)
        ''' <summary>
        ''' Declared Friend, unlike the other property fields, so other code in the assembly can
        ''' refer to this property through its PropertyInfo.
        ''' </summary>
        Friend Shared _SelectedQuantityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SelectedQuantity)
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
#End Region

#Region " Properties "

        ''' <summary>
        ''' Overrides the base Id to read the registered Id property. That property is filled from
        ''' GetNextId for new lots, or from LotNumberId when the lot is read from a data reader.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property ProductDetail As ProductDetailInfo
            Get
                Return GetProperty(_ProductDetailProperty)
            End Get
        End Property

        <Required()> _
        <StringLength(25)> _
        Public Property LotNumber As String
            Get
                Return GetProperty(_LotNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LotNumberProperty, value)
            End Set
        End Property

        Public Property UseByDate As SmartDate
            Get
                Return GetProperty(_UseByDateProperty)
            End Get
            Set(ByVal value As SmartDate)
                SetProperty(_UseByDateProperty, value)
            End Set
        End Property

        Public ReadOnly Property NumberOfSerialNumbers() As Integer
            Get
                Return GetProperty(_NumberOfSerialNumbersProperty)
            End Get
        End Property

        Public Property SelectedQuantity As Integer
            Get
                Return GetProperty(_SelectedQuantityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SelectedQuantityProperty, value)
            End Set
        End Property

        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of LotNumberInfo)(AddressOf ValidUseByDate, _UseByDateProperty, 1)

            ' The same rule is attached to both properties and checks e.PropertyName to tell which
            ' one changed.
            ValidationRules.AddRule(Of LotNumberInfo)(AddressOf UpdateQuantityAndInclude, _SelectedQuantityProperty, 1)
            ValidationRules.AddRule(Of LotNumberInfo)(AddressOf UpdateQuantityAndInclude, _IncludeProperty, 1)

            ValidationRules.AddRule(Of LotNumberInfo)(AddressOf ValidQuantity, _SelectedQuantityProperty, 1)

        End Sub

        ''' <summary>
        ''' An empty date always passes. Otherwise the date part must not be earlier than the system
        ''' date from the user default manager: with a system date of the 10th, the 9th fails and
        ''' the 10th passes.
        ''' </summary>
        Private Shared Function ValidUseByDate(ByVal target As LotNumberInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target.UseByDate.IsEmpty Then
                If target.UseByDate.Date < UserDefaultManager.GetManager.CM.SystemDate Then
                    e.Severity = Csla.Validation.RuleSeverity.Error
                    e.Description = "The use by date must be in the future."
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Keeps the two fields consistent in both directions. A quantity of 3 sets Include to True
        ''' and a quantity of 0 sets it to False, while any change to Include, on or off, resets the
        ''' quantity to 0. LoadProperty is used because it does not run rules, so the two properties
        ''' do not keep triggering each other.
        ''' </summary>
        Private Shared Function UpdateQuantityAndInclude(ByVal target As LotNumberInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If e.PropertyName.Equals(_SelectedQuantityProperty.Name) Then
                target.LoadProperty(_IncludeProperty, target.SelectedQuantity > 0)
            ElseIf e.PropertyName.Equals(_IncludeProperty.Name) Then
                target.LoadProperty(_SelectedQuantityProperty, 0)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Severity is left at the RuleArgs default. With 5 serial numbers, selecting 5 passes and
        ''' selecting 6 is broken.
        ''' </summary>
        Private Shared Function ValidQuantity(ByVal target As LotNumberInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.SelectedQuantity > target.NumberOfSerialNumbers Then
                e.Description = "Selected quantity cannot be more than the number available"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructor "

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal productDetail As ProductDetailInfo,
                                         ByVal lotNumber As String,
                                         ByVal useByDate As SmartDate,
                                         ByVal serialNumberQuantity As Integer) As LotNumberInfo
            ' Routes to the four-argument Child_Fetch, which builds the lot from its arguments
            ' without reading any data.
            Return DataPortal.FetchChild(Of LotNumberInfo)(productDetail, lotNumber, useByDate, serialNumberQuantity)
        End Function

        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader,
                                         ByVal quantityToAllocate As Integer,
                                         ByVal existingLotNumbers As Transaction.Tracking.LotNumberTransactionInfoList) As LotNumberInfo
            ' Routes to the three-argument Child_Fetch, passing the reader and both extra
            ' arguments through unchanged.
            Return DataPortal.FetchChild(Of LotNumberInfo)(edr, quantityToAllocate, existingLotNumbers)
        End Function

        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As LotNumberInfo
            Return DataPortal.FetchChild(Of LotNumberInfo)(edr)
        End Function

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Create a new lot number
        ''' </summary>
        Private Sub Child_Fetch(ByVal productDetail As ProductDetailInfo,
                                ByVal lotNumber As String,
                                ByVal useByDate As SmartDate,
                                ByVal serialNumberQuantity As Integer)
            ' Values go straight in through LoadProperty, so no validation rule runs while the
            ' object is built. The Id comes from GetNextId rather than from stored data.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ProductDetailProperty, productDetail)
            LoadProperty(_LotNumberProperty, lotNumber)
            LoadProperty(_UseByDateProperty, useByDate)
            LoadProperty(_NumberOfSerialNumbersProperty, serialNumberQuantity)
        End Sub

        ''' <summary>
        ''' Fetch a lot number from the data reader
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("LotNumberId"))
                ' The product is resolved from SourceProductId through ProductDetailInfo.GetObject
                ' for each row read.
                LoadProperty(_ProductDetailProperty, Inventory.ProductDetailInfo.GetObject(.GetInteger("SourceProductId")))
                LoadProperty(_LotNumberProperty, .GetString("LotNumber"))
                LoadProperty(_UseByDateProperty, .GetSmartDate("UseByDate"))
                ' The stored Quantity becomes SelectedQuantity. Because LoadProperty skips rules,
                ' Include is not derived from it here.
                LoadProperty(Of Integer)(_SelectedQuantityProperty, .GetInteger("Quantity"))
            End With
        End Sub

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader,
                                ByVal quantityToAllocate As Integer,
                                ByVal existingLotNumbers As Transaction.Tracking.LotNumberTransactionInfoList)
            ' Loads the shared fields first, then sets Include by an exact, case-sensitive match
            ' of this row's lot number against the existing list. A Nothing list leaves Include at
            ' its default of False.
            Child_Fetch(edr)
            If existingLotNumbers IsNot Nothing Then
                LoadProperty(_IncludeProperty, existingLotNumbers.Any(Function(l) l.LotNumber.Equals(edr.GetString("LotNumber"))))
            End If
        End Sub

#End Region

    End Class

End Namespace
