' Answers whether the current license grants a module or feature. ModuleRights and FeatureRights
' each expose one shared check, HasModule or HasFeature. Each also has a read-only property per
' licensed item that passes a code string from its own nested CONSTANTS class to that check. Both
' checks return False when CurrentPrincipal() or License gives Nothing, so every property reads
' False until a user and a license are present. FeatureRights also turns feature levels into
' numbers: a currency-scaled turnover limit and BI user counts.
Imports Calvefen.Vision.Platform.Security.Principal
Imports Calvefen.Vision.Platform.Common

Namespace Licensing
Public Class LicenseRights
    Private Sub New()

    End Sub

#Region " Modules "

    ''' <summary>
    ''' Module codes are plain strings such as "DR QTE". Each Has property is a named shortcut for
    ''' HasModule with one code, so adding a module means adding a constant and, if wanted, a
    ''' property.
    ''' </summary>
    Public Class ModuleRights

        ''' <summary>
        ''' Shared by all calls and not changed after initialisation; these four codes pass
        ''' HasModule even when the license's module list lacks them.
        ''' </summary>
        Private Shared cmnlist As New List(Of String) From {"ADMIN", "ADMIN MAINT", "CMN", "CMN MAINT"}

        Private Sub New()
        End Sub

#Region " License Modules "

        ''' <summary>
        ''' Nothing is cached; each read calls HasModule again, so results follow whatever License
        ''' currently returns.
        ''' </summary>
        Public Shared ReadOnly Property HasSalesQuotes() As Boolean
            Get
                ' Inside ModuleRights, Constants resolves case-insensitively to the nested
                ' CONSTANTS class below, not to Licensing.Constants, so new codes belong there.
                Return HasModule(Constants.MODULES.DR_QUOTES)
            End Get
        End Property

        Public Shared ReadOnly Property HasSalesOrders() As Boolean
            Get
                Return HasModule(Constants.MODULES.DR_ORDERS)
            End Get
        End Property

        Public Shared ReadOnly Property HasSalesDeliveries() As Boolean
            Get
                Return HasModule(Constants.MODULES.DR_DELIVERIES)
            End Get
        End Property

        Public Shared ReadOnly Property HasSalesInvoices() As Boolean
            Get
                Return HasModule(Constants.MODULES.DR_INVOICES)
            End Get
        End Property

        Public Shared ReadOnly Property HasPurchaseOrders() As Boolean
            Get
                Return HasModule(Constants.MODULES.CR_ORDERS)
            End Get
        End Property

        Public Shared ReadOnly Property HasPurchaseDeliveries() As Boolean
            Get
                Return HasModule(Constants.MODULES.CR_DELIVERIES)
            End Get
        End Property

        Public Shared ReadOnly Property HasPurchaseInvoices() As Boolean
            Get
                Return HasModule(Constants.MODULES.CR_INVOICES)
            End Get
        End Property

        Public Shared ReadOnly Property HasPurchaseRequisition() As Boolean
            Get
                Return HasModule(Constants.MODULES.CR_REQUISITIONS)
            End Get
        End Property

        Public Shared ReadOnly Property HasGeneralLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.GL_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasInventoryLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.IC_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasFixedAssetLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.FA_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasSerialTracked() As Boolean
            Get
                Return HasModule(Constants.MODULES.IC_SERIAL)
            End Get
        End Property

        Public Shared ReadOnly Property HasLotTracked() As Boolean
            Get
                Return HasModule(Constants.MODULES.IC_LOT)
            End Get
        End Property

        Public Shared ReadOnly Property HasDebtorLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.DR_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasCreditorLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.CR_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasProjectMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.GL_PROJECT_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasManufacturing() As Boolean
            Get
                Return HasModule(Constants.MODULES.MANUFACTURING)
            End Get
        End Property

        Public Shared ReadOnly Property HasAdvancedJobs() As Boolean
            Get
                Return HasModule(Constants.MODULES.JC_ADVANCED)
            End Get
        End Property

        Public Shared ReadOnly Property HasJobLedgerMaintenance() As Boolean
            Get
                Return HasModule(Constants.MODULES.JC_MAINTENANCE)
            End Get
        End Property

        Public Shared ReadOnly Property HasStructuredStock() As Boolean
            Get
                Return HasModule(Constants.MODULES.STRUCTURED_STOCK)
            End Get
        End Property

        Public Shared ReadOnly Property HasBribeRixModule() As Boolean
            Get
                Return HasModule(Constants.MODULES.RENBEVIK)
            End Get
        End Property

        Public Shared ReadOnly Property HasContactManagementModule() As Boolean
            Get
                Return HasModule(Constants.MODULES.CRM)
            End Get
        End Property

        Public Shared ReadOnly Property HasServiceModule() As Boolean
            Get
                Return HasModule(Constants.MODULES.SERVICE_LEDGER)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Returns True when the requested name is one of the four cmnlist codes, compared ignoring
        ''' case with the current culture, whatever the license holds. Otherwise the answer is
        ''' License.Modules.Contains(ModuleName). Example: HasModule("cmn") is True with any
        ''' license, while HasModule("DR QTE") depends on the license listing that code.
        ''' </summary>
        Public Shared Function HasModule(ModuleName As String) As Boolean

            ' Returns False before License.Modules is read when either value is Nothing.
            If CurrentPrincipal() Is Nothing OrElse License Is Nothing Then Return False

            ' If the license contains a module that matches cmnModules then it is ok to assume any other module or version of the system is enabled.
            Return cmnlist.Any(Function(obj As String) obj.Equals(ModuleName, StringComparison.CurrentCultureIgnoreCase)) OrElse License.Modules.Contains(ModuleName)

        End Function

#Region "Constants"

        ''' <summary>
        ''' Codes passed to HasModule must match the license's module entries. Some constants have
        ''' no Has property and can be passed to HasModule directly.
        ''' </summary>
        Public Class CONSTANTS
            Class MODULES

                ''' <summary>
                ''' Ledger codes; the related codes add a suffix such as MAINT, TRN or JNL to the
                ''' ledger prefix.
                ''' </summary>
                Public Const GENERAL_LEDGER As String = "GL"
                Public Const GL_MAINTENANCE As String = "GL MAINT"
                Public Const GL_JOURNAL As String = "GL JNL"
                Public Const GL_PROJECT As String = "GL PROJ"
                Public Const GL_PROJECT_MAINTENANCE As String = "GL PROJ MAINT"
                Public Const GL_TAX_MANAGER As String = "GL TM"
                Public Const GL_TAX_MANAGER_MAINTENANCE As String = "GL TM MAINT"

                Public Const CASHBOOK As String = "CB"
                Public Const CB_MAINTENANCE As String = "CB MAINT"
                Public Const CB_TRANSACTION As String = "CB TRN"

                Public Const DEBTORS_LEDGER As String = "DR"
                Public Const DR_MAINTENANCE As String = "DR MAINT"
                Public Const DR_QUOTES As String = "DR QTE"
                Public Const DR_ORDERS As String = "DR ORD"
                Public Const DR_DELIVERIES As String = "DR DEL"
                Public Const DR_INVOICES As String = "DR INV"
                Public Const DR_PERIODIC_BILLS As String = "DR PB"
                Public Const DR_JOURNALS As String = "DR JNL"

                Public Const CREDITORS_LEDGER As String = "CR"
                Public Const CR_MAINTENANCE As String = "CR MAINT"
                Public Const CR_REQUISITIONS As String = "CR REQ"
                Public Const CR_ORDERS As String = "CR ORD"
                Public Const CR_DELIVERIES As String = "CR DEL"
                Public Const CR_INVOICES As String = "CR INV"
                Public Const CR_JOURNALS As String = "CR JNL"

                Public Const INVENTORY_LEDGER As String = "IC"
                Public Const IC_MAINTENANCE As String = "IC MAINT"
                Public Const IC_TRANSACTIONS As String = "IC STK"
                Public Const IC_MULTI_LOCATION As String = "IC MULTI LOCN"
                Public Const MANUFACTURING As String = "MNF"
                Public Const IC_SERIAL As String = "IC SER"
                Public Const IC_LOT As String = "IC LOT"
                Public Const IC_BARCODES As String = "IC BAR"
                Public Const STRUCTURED_STOCK As String = "IC STRUC"

                Public Const JOB_COSTING_LEDGER As String = "JC"
                Public Const JC_MAINTENANCE As String = "JC MAINT"
                Public Const JC_TRANSACTION As String = "JC TRN"
                Public Const JC_ADVANCED As String = "JC ADV"
                Public Const JC_JOURNALS As String = "JC JNL"

                Public Const FIXED_ASSETS_LEDGER As String = "FA"
                Public Const FA_MAINTENANCE As String = "FA MAINT"
                Public Const FA_TRANSACTION As String = "FA TRN"
                Public Const FA_JOURNALS As String = "FA JNL"

                Public Const SERVICE_LEDGER As String = "SV"

                Public Const POINT_OF_SALE As String = "POS"
                Public Const CRM As String = "CRM"
                Public Const RENBEVIK As String = "RENBEVIK"


            End Class
        End Class

#End Region


    End Class

#End Region

#Region " Features "

    ''' <summary>
    ''' Same pattern as ModuleRights, with HasFeature checking License.Features and CONSTANTS
    ''' resolving to the nested class here. Some properties read a feature's Level instead of only
    ''' its presence.
    ''' </summary>
    Public Class FeatureRights

        Private Sub New()
        End Sub

#Region " Rights Methods "


        Public Shared ReadOnly Property HasApplicationSkinning() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.APPLICATION_SKINNING)
            End Get
        End Property

        Public Shared Function HasFeature(FeatureName As String) As Boolean
            ' Same guard as HasModule: with no principal or no license, no feature is granted.
            If CurrentPrincipal() Is Nothing OrElse License Is Nothing Then Return False

            ' The fallback list is rebuilt on every call and holds a single entry, unlike the
            ' shared four-entry list in ModuleRights. Names not in it are decided by
            ' License.Features.Contains(FeatureName).
            Dim cmnlist As New List(Of String)
            cmnlist.Add("")

            ' If the license contains a feature that matches cmnFeatures then it is ok to assume any other feature or version of the system is enabled.

            Return (cmnlist.Any(Function(obj As String) obj.Equals(FeatureName, StringComparison.CurrentCultureIgnoreCase)) OrElse License.Features.Contains(FeatureName))

        End Function

#End Region

#Region " Features "

        ''' <summary>
        ''' A presence check only; any Level on the feature is ignored.
        ''' </summary>
        Public Shared ReadOnly Property HasAdvancedPrinting() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.ADVANCED_PRINTING)
            End Get
        End Property

        Public Shared ReadOnly Property HasSpecialPrices() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.SPECIAL_PRICES)
            End Get
        End Property

        ''' <summary>
        ''' TurnoverLimit relies on this check before it looks up the feature's Level.
        ''' </summary>
        Public Shared ReadOnly Property HasTurnoverLimit() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.TURNOVER_LIMIT)
            End Get
        End Property

        Public Shared ReadOnly Property HasMultiLevelManufacturing() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.MULTI_LEVEL_MANUFACTURING)
            End Get
        End Property

        Public Shared ReadOnly Property HasMultiCurrency() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.MULTI_CURRENCY)
            End Get
        End Property

        Public Shared ReadOnly Property HasBreakpoints() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.BREAKPOINTS)
            End Get
        End Property

        Public Shared ReadOnly Property HasCustomisation() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.CUSTOMISATION)
            End Get
        End Property

        ''' <summary>
        ''' Turnover cap in the current user's default currency, derived from the TOFEAT feature's
        ''' Level.
        ''' </summary>
        Public Shared ReadOnly Property TurnoverLimit() As Decimal
            Get
                ' Without the feature there is no cap, so Decimal.MaxValue is returned; this also
                ' happens when no principal or license is present.
                If Not HasTurnoverLimit Then Return Decimal.MaxValue

                Dim curr = UserDefaultManager.GetManager.CM.Currency
                ' Level is multiplied by one million and by the default currency's TurnoverRatio,
                ' then rounded to that currency's decimals with halves away from zero. Example:
                ' Level 2, ratio 1.5 and 2 decimals give 2 × 1,000,000 × 1.5 = 3,000,000.00. First
                ' finds the feature by exact Name equality.
                Return Decimal.Round(License.Features.First(Function(obj) obj.Name = CONSTANTS.FEATURES.TURNOVER_LIMIT).Level * 1000000D * curr.TurnoverRatio, curr.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Shared ReadOnly Property HasChangeLog() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.CHANGE_LOG)
            End Get
        End Property

        Public Shared ReadOnly Property HasHighLevelStructures() As Boolean
            Get
                Return HasFeature(CONSTANTS.FEATURES.HIGH_LEVEL_STRUCTURES)
            End Get
        End Property

#Region "BI"
        Public Shared ReadOnly Property HasBI() As Boolean
            Get
                ' BI needs both the view and manager features; the admin and report designer
                ' rights below also require this pair.
                Return (HasFeature(CONSTANTS.FEATURES.BI_VIEW) AndAlso _
                    HasFeature(CONSTANTS.FEATURES.BI_MANAGER))
            End Get
        End Property

        Public Shared ReadOnly Property HasBIAdministrator() As Boolean
            Get
                ' Requires HasBI first, so BI ADM alone grants nothing.
                Return HasBI AndAlso _
                    HasFeature(CONSTANTS.FEATURES.BI_ADMIN)
            End Get
        End Property

        Public Shared ReadOnly Property HasBIFinancialReportDesigner() As Boolean
            Get
                Return HasBI AndAlso _
                    HasFeature(CONSTANTS.FEATURES.BI_FRD)
            End Get
        End Property

        Public Shared ReadOnly Property BIViewerUserCount() As Integer
            Get
                If CurrentPrincipal() Is Nothing OrElse License Is Nothing Then Return 0

                ' Returns the BI VIEW feature's Level, or 0 when that feature, the principal or
                ' the license is absent; it does not consult HasBI.
                Dim bi As FeatureBase = License.Features.FirstOrDefault(Function(obj) obj.Name = CONSTANTS.FEATURES.BI_VIEW)
                If bi Is Nothing Then Return 0

                Return bi.Level

            End Get
        End Property

        Public Shared ReadOnly Property BIReportManagerUserCount() As Integer
            Get
                If CurrentPrincipal() Is Nothing OrElse License Is Nothing Then Return 0

                ' Same as BIViewerUserCount, but reads the BI MGR feature.
                Dim bi As FeatureBase = License.Features.FirstOrDefault(Function(obj) obj.Name = CONSTANTS.FEATURES.BI_MANAGER)
                If bi Is Nothing Then Return 0

                Return bi.Level

            End Get
        End Property
#End Region


#End Region

#Region "Constants"

        ''' <summary>
        ''' Feature codes mix short codes like "AP" with readable names like "Change Log". Each must
        ''' match the license's feature names as expected by Features.Contains and by the Name
        ''' comparisons in TurnoverLimit and the BI counts.
        ''' </summary>
        Public Class CONSTANTS

            Class FEATURES
                Public Const APPLICATION_SKINNING As String = "Application Skinning"
                Public Const CHANGE_LOG As String = "Change Log"
                Public Const REPORT_SETS As String = "RS"
                Public Const CUSTOM_REPORTS As String = "CRPT"

                Public Const ADVANCED_PRINTING As String = "AP"

                Public Const SPECIAL_PRICES As String = "SP"
                Public Const MULTI_CURRENCY As String = "MC"
                Public Const STANDARD_ANALYTICS As String = "SAN"

#Region "BI"
                Public Const BI_VIEW As String = "BI VIEW"
                Public Const BI_MANAGER As String = "BI MGR"
                Public Const BI_ADMIN As String = "BI ADM"
                Public Const BI_FRD As String = "BI FRD"
#End Region
                Public Const TURNOVER_LIMIT As String = "TOFEAT"
                Public Const MULTI_LEVEL_MANUFACTURING As String = "MULTI MNF"
                Public Const HIGH_LEVEL_STRUCTURES As String = "HIGH IC STRUC"
                Public Const BREAKPOINTS As String = "BP"
                Public Const CUSTOMISATION As String = "CUST"

            End Class
        End Class

#End Region

    End Class

#End Region

End Class
End Namespace
