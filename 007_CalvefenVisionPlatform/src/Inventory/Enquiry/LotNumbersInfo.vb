' Holds one read-only lot-number movement row for display, with product, location, customer and
' supplier already joined into "code (description)" text. The lot list calls GetObject once per
' row while it walks a shared reader. Child_Fetch therefore reads only the reader's current row
' and never advances it.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory.Enumerations

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class LotNumbersInfo
        Inherits CalvefenReadOnlyBase(Of LotNumbersInfo)

#Region " Business Methods "

        Public Overrides ReadOnly Property Id As Integer
        Public ReadOnly Property LotNumber As String
        Public ReadOnly Property UseByDate As Date?
        Public ReadOnly Property Product As String
        Public ReadOnly Property Location As String
        Public ReadOnly Property UnitCost As Decimal
        Public ReadOnly Property Customer As String
        Public ReadOnly Property Supplier As String
        Public ReadOnly Property TransactionDate As Date
        Public ReadOnly Property TransactionType As String
        Public ReadOnly Property Quantity As Decimal

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Runs Child_Fetch as a data-portal child fetch on the reader's current row, so the caller
        ''' must already have called Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LotNumbersInfo
            Return DataPortal.FetchChild(Of LotNumbersInfo)(edr)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            _LotNumber = edr.GetString("LotNumber")

            ' A stored value equal to Date.MinValue becomes Nothing on the next line, so a missing
            ' use-by date shows as empty rather than as the minimum date.
            _UseByDate = edr.GetDateTime("UseByDate")
            _UseByDate = If(_UseByDate.Value = Date.MinValue, Nothing, _UseByDate)

            _Quantity = edr.GetDecimal("Quantity")
            _UnitCost = edr.GetDecimal("UnitCost")

            _TransactionDate = edr.GetDateTime("TransactionDate")
            _TransactionType = edr.GetString("TransactionType")


            ' Joined with no emptiness check, so code "A1" with description "Bolt" gives "A1
            ' (Bolt)".
            _Product = $"{edr.GetString("ProductCode")} ({edr.GetString("ProductDescription")})"
            _Location = $"{edr.GetString("LocationCode")} ({edr.GetString("LocationDescription")})"

            Dim CustomerCode = edr.GetString("CustomerCode")
            Dim CustomerName = edr.GetString("CustomerName")

            ' Empty only when code and name are both null or empty; if just one is present the
            ' pattern still applies, so code "C1" with no name gives "C1 ()".
            _Customer =
                If(String.IsNullOrEmpty(CustomerCode) AndAlso String.IsNullOrEmpty(CustomerName), String.Empty,
                   $"{CustomerCode} ({CustomerName})")

            Dim SupplierCode = edr.GetString("SupplierCode")
            Dim SupplierName = edr.GetString("SupplierName")

            ' Same rule as the customer text, applied to the supplier columns.
            _Supplier =
                If(String.IsNullOrEmpty(SupplierCode) AndAlso String.IsNullOrEmpty(SupplierName), String.Empty,
                   $"{SupplierCode} ({SupplierName})")
        End Sub

#End Region

    End Class

End NameSpace
