Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Cashbook.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace Cashbook

    ''' <summary>
    ''' Business object representing a cashbook template line split
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CashbookTemplateLineSplit
        Inherits CashbookTemplateLine

#Region " Business Methods "

        ' :NOTE: When properties are being overridden they
        ' must be registered against their own type as the
        ' compiler does not pick up the shared from the
        ' inherited object.

        ''' <summary>
        ''' The cashbook template line split lines
        ''' </summary>
        Public Overrides ReadOnly Property SplitLines() As Transaction.ICashbookLineList
            Get
                ' ReadProperty skips the per-property authorization check that GetProperty
                ' applies, so the sub-line list can always be read here, even though
                ' CanWriteProperty below locks almost every property.
                Return MyBase.ReadProperty(_SplitLinesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The root parent of the cashbook template lines where the parent has not been defined yet
        ''' </summary>
        Public ReadOnly Property RootParent() As CashbookTemplate
            Get
                ' Without a parent, or when the parent list has no root template yet, this returns
                ' Nothing. Callers must handle that, for example on a split that has not been
                ' added to a template list.
                If Not IsNothing(Parent) Then
                    ' The parent is assumed to be a CashbookTemplateLineList. A parent of any
                    ' other type makes the CType throw instead of returning Nothing.
                    If Not IsNothing(CType(Parent, CashbookTemplateLineList).RootParent) Then
                        Return CType(Parent, CashbookTemplateLineList).RootParent
                    End If
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the currency details
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
            Get
                ' A split always reports the base currency, so its amounts are never shown or
                ' converted at a foreign rate.
                Return BaseCurrencyDetails
            End Get
        End Property

        ' :NOTE: Splits don't update amounts in foreign
        ' values or base rate so they will always be in base

        ''' <summary>
        ''' The base deposit amount to relate to transactions
        ''' </summary>
        Public Overrides ReadOnly Property BaseDeposit() As Decimal
            Get
                ' This reads the field registered against the split type, not the base class's
                ' field of the same name. Values must be loaded into this property for the split
                ' to report them.
                Return MyBase.GetProperty(_BaseDepositProperty)
            End Get
        End Property
        Protected Shared ReadOnly _BaseDepositProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(GetType(CashbookTemplateLineSplit), New PropertyInfo(Of Decimal)("BaseDeposit"))

        ''' <summary>
        ''' The base payment amount to relate to transactions
        ''' </summary>
        Public Overrides ReadOnly Property BasePayment() As Decimal
            Get
                Return MyBase.GetProperty(_BasePaymentProperty)
            End Get
        End Property
        Protected Shared ReadOnly _BasePaymentProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(GetType(CashbookTemplateLineSplit), New PropertyInfo(Of Decimal)("BasePayment"))

        ''' <summary>
        ''' The discount amount recorded
        ''' </summary>
        Public Overrides ReadOnly Property BaseDiscountAmount() As Decimal
            Get
                Return MyBase.GetProperty(_BaseDiscountAmountProperty)
            End Get
        End Property
        Protected Shared ReadOnly _BaseDiscountAmountProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(GetType(CashbookTemplateLineSplit), New PropertyInfo(Of Decimal)("BaseDiscountAmount"))

#Region " Check Rules "
        ''' <summary>
        ''' Validating a split also validates every sub-line with the same state, so a broken
        ''' sub-line is reported through its split.
        ''' </summary>
        Public Overrides Sub CheckRules(ByVal state As Validation.ValidationRuleState)
            MyBase.CheckRules(state)

            ' SplitLines is Nothing until Child_Create or Child_Fetch has loaded it. Validating
            ' before that checks only the split itself.
            If Not IsNothing(SplitLines) Then
                For Each l_Line As CashbookTemplateLine In CType(SplitLines, CashbookTemplateLineList)
                    l_Line.CheckRules(state)
                Next
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Sub-line changes are pushed up into the split's own totals.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' A deletion raises no property name, so every parent property is recalculated. The
            ' Return stops the same event from also taking the per-property path below.
            If e.ChildObject Is SplitLines AndAlso Not e.ListChangedArgs Is Nothing AndAlso _
                    e.ListChangedArgs.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
                Me.UpdateParentProperties()
                Return
            End If

            If Not e.PropertyChangedArgs Is Nothing Then
                ' Only the property named in the change is recalculated, not the whole set.
                UpdateParentProperties(e.PropertyChangedArgs.PropertyName)
            End If
        End Sub

        ''' <summary>
        ''' On a split, only the account type can be written, and only while it has no sub-lines.
        ''' Every other property is read-only and the base rule is never consulted. For example, a
        ''' split with two sub-lines refuses every write.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_AccountTypeProperty.Name) Then
                If SplitLines Is Nothing OrElse SplitLines.Count = 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only from the factory methods through the
        ''' data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation

            ' :NOTE: Disable IEditable object support as do not
            ' want line values to be reset

            MyBase.New()
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CashbookTemplateLineSplit
            ' The SPLIT line type is passed in so Child_Fetch hands it to OnFetch along with the
            ' reader.
            Return DataPortal.FetchChild(Of CashbookTemplateLineSplit)(edr, CashbookTransactionLineType.SPLIT)
        End Function

        Friend Shared Function NewObject() As CashbookTemplateLineSplit
            Return DataPortal.CreateChild(Of CashbookTemplateLineSplit)()
        End Function

        Friend Shared Function NewObject(ByVal source As CashbookTemplateLine) As CashbookTemplateLineSplit
            Return DataPortal.CreateChild(Of CashbookTemplateLineSplit)(source)
        End Function

        Private Overloads Sub Child_Create()

            ' The type and an empty sub-line list are loaded before the base creation runs. A new
            ' split therefore never has SplitLines as Nothing.
            MyBase.LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.SPLIT)
            MyBase.LoadProperty(_SplitLinesProperty, CashbookTemplateLineList.NewSplitList())
            ' Objects are immediately saved to set the sequence identifier
            ' unless newly created having been imported
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As CashbookTemplateLine)

            ' The type is forced to SPLIT whatever the source line's type is. Sub-lines start as
            ' an empty list here rather than being copied from the source.
            MyBase.LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.SPLIT)
            MyBase.LoadProperty(_SplitLinesProperty, CashbookTemplateLineList.NewSplitList())
            ' Objects are immediately saved to set the sequence identifier
            ' unless newly created having been imported
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch( _
                ByVal edr As ExtendedSafeDataReader, _
                ByVal AccountType As CashbookTransactionLineType)
            ' OnFetch must run first because it loads Me.Id, and the sub-lines are fetched by that
            ' Id.
            OnFetch(edr, AccountType)
            MyBase.LoadProperty(_SplitLinesProperty, CashbookTemplateLineList.GetSplitList(Me.Id))
        End Sub

        Private Overloads Sub Child_Insert( _
                ByVal parent As CashbookTemplate)
            ' The overloads without a line argument pass Nothing, so insert and update share one
            ' code path.
            OnInsertUpdate(parent, Nothing)
        End Sub

        Private Overloads Sub Child_Insert( _
                ByVal parent As CashbookTemplate, _
                ByVal line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        Private Overloads Sub Child_Update( _
                ByVal parent As CashbookTemplate)
            OnInsertUpdate(parent, Nothing)
        End Sub

        Private Overloads Sub Child_Update( _
                ByVal parent As CashbookTemplate, _
                ByVal line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As CashbookTemplate)
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' The line argument is ignored, so deleting a split works the same either way.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As CashbookTemplate, ByVal line As CashbookTemplateLine)
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' The split line's amounts are the totals of its sub-lines.
        ''' </summary>
        Private Overloads Sub UpdateParentProperties(ByVal propertyName As String)
            If Me.SplitLines Is Nothing Then Return
            Dim lines = Me.SplitLines.Cast(Of CashbookTemplateLine)().ToList()
            LoadProperty(_DepositProperty, lines.Sum(Function(l) l.Deposit))
            LoadProperty(_PaymentProperty, lines.Sum(Function(l) l.Payment))
            LoadProperty(_DiscountAmountProperty, lines.Sum(Function(l) l.DiscountAmount))
            LoadProperty(_TaxProperty, lines.Sum(Function(l) l.Tax))
        End Sub

        Protected Overrides Sub UpdateParentProperties()
            ' This forwards String.Empty in place of a property name. It is the call
            ' OnChildChanged makes after a sub-line is deleted.
            UpdateParentProperties(String.Empty)
        End Sub

#End Region

    End Class

End Namespace
