' Declares 32 dashboard detail types spread over the AD, CB, CRM, CR, DR, FA, GL, IC and JC
' namespaces, and they differ only in name. Each one is sealed and serializable, passes itself as
' the type argument of DashboardDetailInfoBase, and overrides Id to return 0. Each also hides its
' only constructor behind Private. Repeated Namespace blocks with the same name merge into one
' namespace, so splitting them per class does not change any full type name.
Imports Calvefen.Vision.Platform.Common

Namespace Dashboard.AD

    ''' <summary>
    ''' Passing the class itself as the base's type argument means anything the base declares in
    ''' terms of its type parameter refers to DatabaseManagementDetailInfo.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DatabaseManagementDetailInfo
        Inherits DashboardDetailInfoBase(Of DatabaseManagementDetailInfo)

        ''' <summary>
        ''' Constant 0, the same value every type in this file returns, so Id cannot tell these
        ''' types apart. A lookup keyed by Id alone would put all 32 under one key.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The only constructor is Private, so no code outside this class can use New on it, and
        ''' nothing declared inside the class calls it.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.AD

    ''' <summary>
    ''' Second AD type. Its base, DashboardDetailInfoBase(Of PerformanceAndIntegrityDetailInfo), is
    ''' a different closed type from the one above, so any Shared members of the base are held
    ''' separately for each class.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PerformanceAndIntegrityDetailInfo
        Inherits DashboardDetailInfoBase(Of PerformanceAndIntegrityDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CB

    ''' <summary>
    ''' The only type in Dashboard.CB. It declares no fields, so serializing it writes nothing of
    ''' its own beyond what the base contributes.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CashPositionDetailInfo
        Inherits DashboardDetailInfoBase(Of CashPositionDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    ''' <summary>
    ''' First of the eight CRM types. Each later CRM block reopens the same namespace, so all eight
    ''' sit side by side in Dashboard.CRM.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ActivityAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of ActivityAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Private also keeps the constructor from derived classes, which NotInheritable already
        ''' rules out.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    <Serializable()> _
    Public NotInheritable Class CaseFileAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of CaseFileAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    ''' <summary>
    ''' "Rolling" in the name is the only difference; the body matches every other class in this
    ''' file.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LeadAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of LeadAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    <Serializable()> _
    Public NotInheritable Class OpenLeadsDetailInfo
        Inherits DashboardDetailInfoBase(Of OpenLeadsDetailInfo)

        ''' <summary>
        ''' Returns 0 for every instance, with no backing field to set.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    <Serializable()> _
    Public NotInheritable Class OpenOpportunitiesDetailInfo
        Inherits DashboardDetailInfoBase(Of OpenOpportunitiesDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    <Serializable()> _
    Public NotInheritable Class OpportunityAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of OpportunityAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    ''' <summary>
    ''' Adds no state, so a serialized instance carries only what the base class contributes.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OutstandingActivitiesDetailInfo
        Inherits DashboardDetailInfoBase(Of OutstandingActivitiesDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CRM

    <Serializable()> _
    Public NotInheritable Class OutstandingCaseFilesDetailInfo
        Inherits DashboardDetailInfoBase(Of OutstandingCaseFilesDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CR

    ''' <summary>
    ''' First of four CR types, none of which overrides anything but Id.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AccountsPayableDetailInfo
        Inherits DashboardDetailInfoBase(Of AccountsPayableDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CR

    <Serializable()> _
    Public NotInheritable Class PurchaseAnalysisDetailInfo
        Inherits DashboardDetailInfoBase(Of PurchaseAnalysisDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CR

    <Serializable()> _
    Public NotInheritable Class PurchaseAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of PurchaseAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.CR

    ''' <summary>
    ''' Last CR type. Purchase analysis, its Rolling form and purchase performance are three
    ''' separate types despite identical bodies.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PurchasePerformanceDetailInfo
        Inherits DashboardDetailInfoBase(Of PurchasePerformanceDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.DR

    ''' <summary>
    ''' First of four DR types, which mirror the CR set (payable and receivable, purchase and sales)
    ''' but share no code beyond the generic base.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AccountsReceivableDetailInfo
        Inherits DashboardDetailInfoBase(Of AccountsReceivableDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.DR

    <Serializable()> _
    Public NotInheritable Class SalesAnalysisDetailInfo
        Inherits DashboardDetailInfoBase(Of SalesAnalysisDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.DR

    <Serializable()> _
    Public NotInheritable Class SalesAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of SalesAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.DR

    <Serializable()> _
    Public NotInheritable Class SalesPerformanceDetailInfo
        Inherits DashboardDetailInfoBase(Of SalesPerformanceDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.FA

    ''' <summary>
    ''' FA has two types, a position view and its Rolling counterpart, each with its own closed base
    ''' type.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class FixedAssetPositionDetailInfo
        Inherits DashboardDetailInfoBase(Of FixedAssetPositionDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.FA

    <Serializable()> _
    Public NotInheritable Class FixedAssetPositionRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of FixedAssetPositionRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.GL

    ''' <summary>
    ''' Three GL types follow, covering performance, its Rolling form and position. Each needs its
    ''' own class because the base is generic over the deriving type.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class FinancialPerformanceDetailInfo
        Inherits DashboardDetailInfoBase(Of FinancialPerformanceDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.GL

    <Serializable()> _
    Public NotInheritable Class FinancialPerformanceRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of FinancialPerformanceRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.GL

    <Serializable()> _
    Public NotInheritable Class FinancialPositionDetailInfo
        Inherits DashboardDetailInfoBase(Of FinancialPositionDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.IC

    ''' <summary>
    ''' Five IC types start here, covering inventory performance and position, product and assembly
    ''' sales, and manufacturing position.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class InventoryPerformanceDetailInfo
        Inherits DashboardDetailInfoBase(Of InventoryPerformanceDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.IC

    <Serializable()> _
    Public NotInheritable Class InventoryPositionDetailInfo
        Inherits DashboardDetailInfoBase(Of InventoryPositionDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.IC

    <Serializable()> _
    Public NotInheritable Class ProductSalesDetailInfo
        Inherits DashboardDetailInfoBase(Of ProductSalesDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.IC

    ''' <summary>
    ''' AssemblySalesDetailInfo, like the rest, offers no public way to create an instance.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AssemblySalesDetailInfo
        Inherits DashboardDetailInfoBase(Of AssemblySalesDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.IC

    <Serializable()> _
    Public NotInheritable Class ManufacturingPositionDetailInfo
        Inherits DashboardDetailInfoBase(Of ManufacturingPositionDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.JC

    ''' <summary>
    ''' Three JC types close the file. &lt;Serializable()&gt; is repeated on every class because
    ''' SerializableAttribute is not inherited from a base class by derived types.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobCostAnalysisDetailInfo
        Inherits DashboardDetailInfoBase(Of JobCostAnalysisDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.JC

    <Serializable()> _
    Public NotInheritable Class JobCostAnalysisRollingDetailInfo
        Inherits DashboardDetailInfoBase(Of JobCostAnalysisRollingDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub New()

        End Sub

    End Class

End Namespace

Namespace Dashboard.JC

    <Serializable()> _
    Public NotInheritable Class JobOutstandingDetailInfo
        Inherits DashboardDetailInfoBase(Of JobOutstandingDetailInfo)

        ''' <summary>
        ''' The final Id override; like all the others it returns 0.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Same Private parameterless constructor as every class here, so construction rules are
        ''' uniform across all 32 types.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class

End Namespace
