' Editable customer view used by rules, with every member read-only: code, active flag, group,
' sales representative, location, analysis and tax code details, tax status and number, and the
' head office id. Postal and physical addresses are flattened into five strings each rather than
' IAddress objects.
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common

Namespace Core
  Public Interface ICustomerRules
    Inherits IEditableBusinessObject

    ReadOnly Property Id() As Integer
    ReadOnly Property Code() As String
    ReadOnly Property GroupDetails() As CustomerGroupDetailInfo
    ReadOnly Property SalesRepresentativeDetails() As SalesRepresentativeDetailInfo
    ReadOnly Property SalesLocationDetails() As LocationDetailInfo
    ReadOnly Property AnalysisCodeDetails() As AnalysisCodeDetailInfo
    ReadOnly Property TaxCodeDetails() As TaxCodeDetailInfo
    ReadOnly Property IsActive() As Boolean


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
    ''' <summary>
    ''' TaxStatus is the CustomerTaxStatus enum, while TaxNumber is a String.
    ''' </summary>
    ReadOnly Property TaxStatus() As CustomerTaxStatus
    ReadOnly Property TaxNumber() As String

    ReadOnly Property HeadOffice() As Integer

  End Interface
End Namespace
