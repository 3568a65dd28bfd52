' Editable account view for rule checks: a read-only id, sort and analysis codes, tax code details
' and bank branch, with a settable tax code and settable active, journal and auto-posting flags.
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common

Namespace Core
  Public Interface IAccountRules
    Inherits IEditableBusinessObject

    ReadOnly Property Id() As Integer
    ReadOnly Property SortCode() As Integer
    ReadOnly Property AnalysisCode() As Integer
    ReadOnly Property TaxCodeDetails() As TaxCodeDetailInfo
    ReadOnly Property BankBranchNumber() As String
    Property TaxCode() As Integer
    Property Active() As Boolean
    Property AllowJournal() As Boolean
    Property AllowAutoPosting() As Boolean

  End Interface
End Namespace
