' Represents one product row in a standard-cost revaluation: the user enters a new cost, and the
' difference from the current standard cost becomes inventory postings. A parent
' StandardCostWizardProductList creates each row through GetObject, which reads ProductId, Code,
' Description, StandardCost and IsDiminishingStock from the caller's reader. Editing NewCost runs
' a rule that marks the row Included. InventoryPosting then builds one StockAdjustment posting for
' each location with stock, taking the reference and date from the list's RootParent. Product
' location details are fetched lazily, the first time they are used.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Finance

Namespace Inventory

    <Serializable()> _
    Public Class StandardCostWizardProduct
        Inherits CalvefenGeneralBusinessBase(Of StandardCostWizardProduct)
        Implements ITransactionLine
        Implements IICTransactionLine

#Region " Properties "

        ''' <summary>
        ''' Holds the ProductId column, which is also used to look up product details and stock and
        ''' is the product id on each posting.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
          RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
          RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
          RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Loaded from StandardCost and never changed here; each posting amount is based on NewCost
        ''' minus this value.
        ''' </summary>
        Public ReadOnly Property CurrentCost() As Decimal
            Get
                Return GetProperty(_CurrentCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _CurrentCostProperty As PropertyInfo(Of Decimal) = _
          RegisterProperty(Of Decimal)(Function(c) c.CurrentCost)

        ''' <summary>
        ''' The Range attribute limits NewCost to 0 through Decimal.MaxValue; setting it through
        ''' SetProperty also runs NewCostChanged.
        ''' </summary>
        <Validation.Range(0, Decimal.MaxValue, ErrorMessage:="Must be a positive value")> _
        Public Property NewCost() As Decimal
            Get
                Return GetProperty(_NewCostProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_NewCostProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _NewCostProperty As PropertyInfo(Of Decimal) = _
          RegisterProperty(Of Decimal)(Function(c) c.NewCost)

        ''' <summary>
        ''' Only included rows produce postings; NewCostChanged sets this field directly instead of
        ''' going through the setter.
        ''' </summary>
        Public Property Included() As Boolean
            Get
                Return GetProperty(_IncludedProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludedProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _IncludedProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.Included)

        Public ReadOnly Property IsDiminishingStock() As Boolean
            Get
                Return GetProperty(_IsDiminishingStockProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(c) c.IsDiminishingStock)

        ''' <summary>
        ''' Fetched on first read with ProductDetailInfo.GetObject(Id) and then kept in the field
        ''' manager, so Id must be loaded before this is read; later reads run no query.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                If Not FieldManager.FieldExists(_ProductDetailsProperty) Then
                    LoadProperty(_ProductDetailsProperty, ProductDetailInfo.GetObject(Id))
                End If
                Return GetProperty(_ProductDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of ProductDetailInfo) = _
          RegisterProperty(Of ProductDetailInfo)(Function(c) c.ProductDetails)

#End Region

#Region " ICTransactionLine "

        ''' <summary>
        ''' Rebuilt on every read, so each enumeration creates new posting objects; a row that is
        ''' not included returns an empty list.
        ''' </summary>
        Public ReadOnly Property InventoryPosting() As System.Collections.Generic.IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get

                Dim returnValue As New List(Of IPostICTransactionLine)
                ' The parent must be a StandardCostWizardProductList, or DirectCast throws
                ' InvalidCastException; its root supplies the Reference and TransactionDate for
                ' every posting.
                Dim scw = DirectCast(Parent, StandardCostWizardProductList).RootParent

                If Included Then

                    For Each locationDetail In ProductDetails.ProductLocations

                        Dim StockOnHand = locationDetail.GetStockOnHand(Id)

                        ' Locations with zero stock are skipped because their movement would be 0;
                        ' negative stock still posts, with the sign of the movement reversed.
                        If StockOnHand = 0 Then
                            Continue For
                        End If

                        ' Example: stock 3, NewCost 1.005 and CurrentCost 1.00 give 3 × 0.005 =
                        ' 0.015, which rounds away from zero to 0.02 with a 2-decimal currency; a
                        ' cost decrease gives a negative movement.
                        Dim costMovement = Decimal.Round(StockOnHand * (NewCost - CurrentCost), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)


                        ' The movement goes in the value argument while the quantity arguments
                        ' stay 0, so the posting changes stock value and not quantity; Reference
                        ' is passed twice.
                        returnValue.Add(ICPosting.NewObject(Id, locationDetail.Id, 0, 0, costMovement, 0, 0, 0, Description, scw.Reference, scw.Reference, scw.TransactionDate, Enumerations.TransactionType.StockAdjustment, 0, 0))

                    Next

                End If

                Return returnValue

            End Get
        End Property
        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Throw New NotImplementedException("This feature does not exist")
        End Function
        Public Sub DoProcess() Implements ITransactionLine.DoProcess
        End Sub
        ''' <summary>
        ''' Private, but reachable through ITransactionLine.MarkAsDirty, which this maps onto CSLA's
        ''' MarkDirty.
        ''' </summary>
        Private Overloads Sub MarkTransactionLineAsDirty() Implements ITransactionLine.MarkAsDirty
            MyBase.MarkDirty()
        End Sub

        Public Property Notes() As String Implements ITransactionLine.Notes

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Ties NewCostChanged to NewCost, so changing the cost ticks the row for inclusion.
            ValidationRules.AddRule(Of StandardCostWizardProduct)(AddressOf NewCostChanged, _NewCostProperty)
        End Sub

        ''' <summary>
        ''' Never reports a broken rule, and does nothing unless RuleState is None. Otherwise it
        ''' ticks Included through LoadProperty, which skips SetProperty and so runs no rules for
        ''' Included.
        ''' </summary>
        Private Shared Function NewCostChanged(target As StandardCostWizardProduct, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.None Then
                Return True
            End If
            target.LoadProperty(_IncludedProperty, True)
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so rows are created only by GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' FetchChild runs Child_Fetch on the reader's current row; moving the reader to the next
        ''' row is the caller's job.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As StandardCostWizardProduct
            Return DataPortal.FetchChild(Of StandardCostWizardProduct)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the current row; NewCost and Included keep their type defaults, 0 and False,
        ''' until the user edits the row.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_CurrentCostProperty, .GetDecimal("StandardCost"))
                LoadProperty(_IsDiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
            End With

        End Sub

#End Region

    End Class

End Namespace
