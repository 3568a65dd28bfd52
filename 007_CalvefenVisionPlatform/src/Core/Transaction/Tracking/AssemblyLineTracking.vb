' Holds serial and lot number tracking for one assembly component line on top of TrackingBase.
' GetObject runs a data portal child fetch. Child_Fetch clones the component and loads both number
' lists, but only when the component exists and its product details report that tracking needs
' updating. A rule on serial numbers recomputes the quantity left to allocate.
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Validation

Namespace Core.Transaction.Tracking

    <Serializable()> _
    Public Class AssemblyLineTracking
        Inherits TrackingBase(Of AssemblyLineTracking)
        Implements IAssemblyLineTracking

#Region "Business Properties"

        ''' <summary>
        ''' NotUndoable keeps the cloned component out of the base object's undo snapshots.
        ''' </summary>
        <NotUndoable> _
        Private _TrackingComponentProperty As ITrackingAssemblyComponent
        Public ReadOnly Property TrackingComponent() As ITrackingAssemblyComponent Implements IAssemblyLineTracking.TrackingComponent
            Get
                Return Me._TrackingComponentProperty
            End Get
        End Property

        Public Overrides ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                Return TrackingComponent.ProductDetails
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
        End Sub

#End Region

#Region "Validation"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of AssemblyLineTracking)(AddressOf UpdateQuantityLeftToAllocate, _SerialNumbersProperty, 1)
        End Sub

        Private Shared Function UpdateQuantityLeftToAllocate(ByVal target As AssemblyLineTracking, ByVal e As RuleArgs) As Boolean
            ' LoadProperty stores the value without re-running rules. Because allocation is 0
            ' here, a component quantity of 4 gives 4 left. Returning True never breaks the rule.
            target.LoadProperty(_QuantityLeftToAllocateProperty, target.TrackingComponent.Quantity - target.GetQuantityAllocated())
            Return True
        End Function

#End Region

#Region "Factory Methods"

        Public Shared Function GetObject(ByVal component As ITrackingAssemblyComponent) As AssemblyLineTracking
            Return DataPortal.FetchChild(Of AssemblyLineTracking)(component)
        End Function

#End Region

#Region "Data Access"

        Private Sub Child_Fetch(ByVal component As ITrackingAssemblyComponent)
            If component IsNot Nothing AndAlso _
                component.ProductDetails.DoesTrackingNeedUpdating() Then
                ' Cloning keeps later edits to the caller's component out of this copy; the cast
                ' throws unless the component implements ICloneable.
                Me._TrackingComponentProperty = CType(CType(component, ICloneable).Clone(), ITrackingAssemblyComponent)
                Me.LoadProperty(_SerialNumbersProperty, SerialNumberTransactionInfoList.GetList(component))
                Me.LoadProperty(_LotNumbersProperty, LotNumberTransactionInfoList.GetList(component))
            End If
        End Sub

#End Region

        Protected Overrides Function GetQuantityAllocated() As Decimal
            Return 0
        End Function
    End Class

End Namespace
