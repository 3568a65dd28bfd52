' Several unrelated contracts: editable rule views for fixed assets, jobs and service items, each
' exposing an id, active flag and group details, plus a plain id, code and description lookup and
' a taxable-payment export. IJobRules also exposes a post-by method and a settable job group code,
' invoicing method and retention policy code. ITaxablePayment has only GetData and
' ProduceExportFile, which take no arguments and return nothing, so they work on state held by the
' implementation.
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.CashBook
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Service
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Public Interface IFixedAssetRules
  Inherits IEditableBusinessObject

  ReadOnly Property Id() As Integer
  ReadOnly Property IsActive() As Boolean
  ReadOnly Property GroupDetails() As FixedAssetGroupDetailInfo

End Interface

Public Interface IJobRules
  Inherits IEditableBusinessObject

  ReadOnly Property Id() As Integer
  ReadOnly Property IsActive() As Boolean
  ReadOnly Property GroupDetails() As JobGroupDetailInfo
  ReadOnly Property JobPostByMethod As JobPostByMethod
  Property JobGroupCode() As Integer
  Property JobInvoicingMethod() As JobInvoicingMethod
  Property RetentionPolicyCode() As Integer

End Interface

Public Interface ILookupInfo

  ReadOnly Property Id() As Integer
  ReadOnly Property Code() As String
  ReadOnly Property Description() As String

End Interface

Public Interface IServiceItemRules
  Inherits IEditableBusinessObject

  ReadOnly Property Id() As Integer
  ReadOnly Property IsActive() As Boolean
  ReadOnly Property GroupDetails() As ServiceGroupDetailInfo

End Interface

Public Interface ITaxablePayment

  Sub GetData()
  Sub ProduceExportFile()

End Interface
