' Editable supplier view used by rules, with every member read-only: code, active flag, tax number
' and status, analysis, purchase location, group and tax code details, bank branch and head office
' id. Postal and physical addresses are kept as five strings each, as in ICustomerRules.
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common

Namespace Core
  Public Interface ISupplierRules
    Inherits IEditableBusinessObject

    ReadOnly Property Id() As Integer
    ReadOnly Property Code() As String
    ReadOnly Property IsActive() As Boolean
    ReadOnly Property TaxNumber() As String
    ReadOnly Property AnalysisCodeDetails() As AnalysisCodeDetailInfo
    ''' <summary>
    ''' Partly qualified type names resolve through the enclosing Calvefen.Vision.Platform
    ''' namespace.
    ''' </summary>
    ReadOnly Property PurchaseLocationDetails() As Inventory.LocationDetailInfo
    ReadOnly Property GroupDetails() As Creditors.SupplierGroupDetailInfo
    ReadOnly Property BankBranchNumber() As String
    ''' <summary>
    ''' TaxStatus uses SupplierTaxStatus, not the customer enum.
    ''' </summary>
    ReadOnly Property TaxStatus() As Enumerations.SupplierTaxStatus

    ReadOnly Property TaxCodeDetails() As TaxCodeDetailInfo

    ReadOnly Property PostalStreet() As String
    ReadOnly Property PostalSuburb() As String
    ReadOnly Property PostalState() As String
    ReadOnly Property PostalPostCode() As String
    ReadOnly Property PostalCountry() As String

    ReadOnly Property PhysicalStreet() As String
    ReadOnly Property PhysicalSuburb() As String
    ReadOnly Property PhysicalState() As String
    ReadOnly Property PhysicalPostCode() As String
    ReadOnly Property PhysicalCountry() As String

    ReadOnly Property HeadOffice() As Integer

  End Interface
End Namespace
