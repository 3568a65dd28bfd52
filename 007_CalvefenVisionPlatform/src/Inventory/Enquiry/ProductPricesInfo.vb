' Loads a product's price rows from the platform database as read-only objects, each carrying an
' exclusive price and a tax-inclusive price worked out on load. ProductPricesInfoList runs the
' stored procedure [ic].[getProductPricesInfo] for either a plain product or a structured product.
' It then passes each reader row to ProductPricesInfo.GetObject, which fills the fields in
' Child_Fetch. The list is unlocked and stops raising change events while it fills, and is locked
' again at the end.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Constants
Imports System.Data.SqlClient
Namespace Inventory.Enquiry

    <Serializable()>
    Public Class ProductPricesInfo
        Inherits CalvefenReadOnlyBase(Of ProductPricesInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _ExclusivePrice As Decimal
        Public ReadOnly Property ExclusivePrice() As Decimal
            Get
                Return _ExclusivePrice
            End Get
        End Property

        ''' <summary>
        ''' Not read from a column: it is computed in Child_Fetch from the exclusive price plus the
        ''' tax for the row's tax code.
        ''' </summary>
        Private _InclusivePrice As Decimal
        Public ReadOnly Property InclusivePrice() As Decimal
            Get
                Return _InclusivePrice
            End Get
        End Property

        Private _TaxCode As String
        Public ReadOnly Property TaxCode() As String
            Get
                Return _TaxCode
            End Get
        End Property

        Private _Currency As String
        Public ReadOnly Property Currency() As String
            Get
                Return _Currency
            End Get
        End Property

#End Region

#Region " Construction "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Called once per row by ProductPricesInfoList.DataPortal_Fetch, so the reader must
        ''' already be positioned on a row by Read().
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductPricesInfo
            Return DataPortal.FetchChild(Of ProductPricesInfo)(edr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("Id")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _ExclusivePrice = .GetDecimal("ExclusivePrice")
                ' The tax code is kept as its code string from the TaxCodeCode column, while the
                ' TaxCodeId column is used only to compute the inclusive price below.
                _TaxCode = .GetString("TaxCodeCode")
                _Currency = .GetString("CurrencyCode")

                ' Tax is computed at maximum decimal precision and added before a single rounding
                ' to the sales price precision. For example, 10.00 exclusive with a tax total of
                ' 1.505 gives 11.505, which rounds to 11.51 at two places with AwayFromZero;
                ' banker's rounding would give 11.50.
                _InclusivePrice = Math.Round(_ExclusivePrice + TaxEngine.CalculateExclusiveTax(_ExclusivePrice, .GetInteger("TaxCodeId"), Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax(), DefaultManager.GetManager.IC.SalesPricePrecision(), MidpointRounding.AwayFromZero)

            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public Class ProductPricesInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductPricesInfoList, ProductPricesInfo)

#Region " Construction "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Returns the price rows for one ordinary product; the criteria's StructuredProduct flag
        ''' keeps its default False.
        ''' </summary>
        Friend Shared Function GetProductPriceList(ProductId As Integer) As ProductPricesInfoList
            Return DataPortal.Fetch(Of ProductPricesInfoList)(New ProductCriteria(ProductId))
        End Function

        ''' <summary>
        ''' Passes the same id through the same criteria class with StructuredProduct True, so the
        ''' stored procedure receives it under the structured-product parameter name.
        ''' </summary>
        Friend Shared Function GetStructuredProductList(StructuredProductId As Integer) As ProductPricesInfoList
            Return DataPortal.Fetch(Of ProductPricesInfoList)(New ProductCriteria(StructuredProductId, True))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
            ' The base list is read-only, so it must be unlocked before Add. Change events are
            ' suppressed so that binding consumers are not notified once per added row.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False


            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.CommandText = "[ic].[getProductPricesInfo]"

                    ' One stored procedure serves both cases, and only the parameter name tells it
                    ' which kind of id it has been given.
                    If criteria.StructuredProduct Then
                        cmd.Parameters.AddWithValue("@StructuredProductId", criteria.Id)
                    Else
                        cmd.Parameters.AddWithValue("@ProductId", criteria.Id)
                    End If


                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(ProductPricesInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using


            ' Restores the read-only state and events only after the Using blocks complete. An
            ' exception during the read therefore skips these two lines.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        <Serializable()>
        Private Class ProductCriteria
            Inherits CriteriaBase

            Private _Id As Integer
            Public ReadOnly Property Id() As Integer
                Get
                    Return _Id
                End Get
            End Property

            Private _StructuredProduct As Boolean
            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property
            Public Sub New(Id As Integer, Optional StructuredProduct As Boolean = False)

                Me._Id = Id
                Me._StructuredProduct = StructuredProduct

            End Sub


        End Class


#End Region

    End Class

End Namespace
