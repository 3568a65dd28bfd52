' Holds one read-only serial-number transaction row, with product, location, customer and supplier
' flattened into "code (description)" text and a flag for whether the unit is available. The
' serial list builds one of these from the current row of a shared reader.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory.Enumerations

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class SerialNumbersInfo
        Inherits CalvefenReadOnlyBase(Of SerialNumbersInfo)

#Region " Business Methods "

        Public Overrides ReadOnly Property Id As Integer
        Public ReadOnly Property SerialNumber As String
        Public ReadOnly Property LotNumber As String
        Public ReadOnly Property Product As String
        Public ReadOnly Property UnitCost As Decimal
        Public ReadOnly Property Location As String
        Public ReadOnly Property Quantity As Integer
        Public ReadOnly Property Customer As String
        Public ReadOnly Property Supplier As String
        Public ReadOnly Property TransactionDate As Date
        Public ReadOnly Property TransactionType As String
        Public ReadOnly Property IsAvailable As Boolean

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Child fetch of the reader's current row; the caller advances the reader, and this object
        ''' only reads it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SerialNumbersInfo
            Return DataPortal.FetchChild(Of SerialNumbersInfo)(edr)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        ''' <summary>
        ''' Reads every column by name, so the result set must supply each one listed here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            _SerialNumber = edr.GetString("SerialNumber")
            _LotNumber = edr.GetString("LotNumber")

            ' Quantity is read as a whole number here, unlike the decimal quantity on lot rows.
            _Quantity = edr.GetInteger("Quantity")
            _UnitCost = edr.GetDecimal("UnitCost")

            _IsAvailable = edr.GetBoolean("IsAvailable")
            _TransactionDate = edr.GetDateTime("TransactionDate")
            _TransactionType = edr.GetString("TransactionType")

            ' Joined without an emptiness check: code "A1" with description "Bolt" gives "A1
            ' (Bolt)".
            _Product = $"{edr.GetString("ProductCode")} ({edr.GetString("ProductDescription")})"
            _Location = $"{edr.GetString("LocationCode")} ({edr.GetString("LocationDescription")})"

            Dim CustomerCode = edr.GetString("CustomerCode")
            Dim CustomerName = edr.GetString("CustomerName")

            ' Left empty only when both code and name are null or empty; code "C1" with no name
            ' still gives "C1 ()".
            _Customer =
                If(String.IsNullOrEmpty(CustomerCode) AndAlso String.IsNullOrEmpty(CustomerName), String.Empty,
                    $"{CustomerCode} ({CustomerName})")

            Dim SupplierCode = edr.GetString("SupplierCode")
            Dim SupplierName = edr.GetString("SupplierName")

            ' Supplier text follows the same rule as customer text.
            _Supplier =
                If(String.IsNullOrEmpty(SupplierCode) AndAlso String.IsNullOrEmpty(SupplierName), String.Empty,
                    $"{SupplierCode} ({SupplierName})")
        End Sub

#End Region

    End Class

End NameSpace
