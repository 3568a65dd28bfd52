' Holds a read-only summary of one product, filled from a row supplied by a parent list's reader,
' with the related sort code, product group, structured product and base unit given as ready-made
' display strings beside their ids. GetObject passes the reader to the data portal, which calls
' Child_Fetch to copy the columns. The extended custom fields are loaded from the same reader only
' when ExtendedPropertyInfoList allows access, and are reached through the
' IExtendedPropertyInfoList implementation.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports System.Text
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductInfo : Inherits CalvefenReadOnlyBase(Of ProductInfo) : Implements IExtendedPropertyInfoList

#Region "Business Properties and methods"

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _SortCodeId As Integer
        ''' <summary>
        ''' Display string in the form "Code (Description)", or empty when the product has no sort
        ''' code.
        ''' </summary>
        Private _SortCode As String
        Private _ProductGroupId As Integer
        Private _ProductGroup As String
        Private _StructuredProductId As Integer
        Private _StructuredProduct As String
        Private _BaseUnitOfMeasureId As Integer
        Private _BaseUnitOfMeasure As String
        Private _CostingMethod As String
        Private _IsDiminishingStock As Boolean
        Private _IsSerialTracked As Boolean
        Private _IsLotTracked As Boolean
        Private _IsActive As Boolean
        Private _ExtendedDescription As String
        ''' <summary>
        ''' Stays Nothing when access to extended properties was denied at fetch time, so
        ''' ExtendedProperties can return Nothing.
        ''' </summary>
        Private _ExtendedProperties As CustomFields(Of ProductInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property SortCodeId As Integer
            Get
                Return _SortCodeId
            End Get
        End Property
        Public ReadOnly Property SortCode As String
            Get
                Return _SortCode
            End Get
        End Property

        Public ReadOnly Property ProductGroupId As Integer
            Get
                Return _ProductGroupId
            End Get
        End Property

        Public ReadOnly Property ProductGroup As String
            Get
                Return _ProductGroup
            End Get
        End Property

        Public ReadOnly Property StructuredProductId As Integer
            Get
                Return _StructuredProductId
            End Get
        End Property

        Public ReadOnly Property StructuredProduct As String
            Get
                Return _StructuredProduct
            End Get
        End Property

        Public ReadOnly Property BaseUnitOfMeasureId As Integer
            Get
                Return _BaseUnitOfMeasureId
            End Get
        End Property

        Public ReadOnly Property BaseUnitOfMeasure As String
            Get
                Return _BaseUnitOfMeasure
            End Get
        End Property

        Public ReadOnly Property CostingMethod As String
            Get
                Return _CostingMethod
            End Get
        End Property

        Public ReadOnly Property IsDiminishingStock As Boolean
            Get
                Return _IsDiminishingStock
            End Get
        End Property

        Public ReadOnly Property IsSerialTracked As Boolean
            Get
                Return _IsSerialTracked
            End Get
        End Property

        Public ReadOnly Property IsLotTracked As Boolean
            Get
                Return _IsLotTracked
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _IsActive
            End Get
        End Property

        Public ReadOnly Property ExtendedDescription As String
            Get
                Return _ExtendedDescription
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#End Region

#Region "Constructor to prevent usage"

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Used by a parent list while it iterates a reader; the reader must already be positioned
        ''' on a product row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductInfo

            Return DataPortal.FetchChild(Of ProductInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' The id is read first because the custom field fetch at the end of the method needs
            ' it.
            _Id = edr.GetInteger("ProductId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _IsActive = edr.GetBoolean("IsActive")
            _SortCodeId = edr.GetInteger("SortCodeId")
            ' A sort code id of 0 or less means no sort code is set, so the display string is left
            ' empty and the SortCode and SortDescription columns are not read; for example, id 5
            ' with code "A1" and description "Fast" gives "A1 (Fast)".
            If _SortCodeId <= 0 Then
                _SortCode = String.Empty
            Else
                _SortCode = String.Format("{0} ({1})", edr.GetString("SortCode"), edr.GetString("SortDescription"))
            End If
            _ProductGroupId = edr.GetInteger("ProductGroupId")
            ' Unlike the other related values, the product group string is built without checking
            ' its id first.
            _ProductGroup = String.Format("{0} ({1})", edr.GetString("ProductGroupCode"), edr.GetString("ProductGroupDescription"))
            _IsDiminishingStock = edr.GetBoolean("IsDiminishingStock")
            _IsSerialTracked = edr.GetBoolean("IsSerialTracked")
            _IsLotTracked = edr.GetBoolean("IsLotTracked")
            _CostingMethod = edr.GetString("CostingMethod")
            _StructuredProductId = edr.GetInteger("StructuredProductId")
            If _StructuredProductId <= 0 Then
                _StructuredProduct = String.Empty
            Else
                ' The structured product string puts the description first and the code in
                ' parentheses, the reverse order of the other display strings.
                _StructuredProduct = String.Format("{0} ({1})", edr.GetString("StructuredProductDescription"), edr.GetString("StructuredProductCode"))
            End If
            _BaseUnitOfMeasureId = edr.GetInteger("UnitOfMeasureId")
            ' The base unit id comes from the UnitOfMeasureId column and follows the same rule:
            ' empty for ids of 0 or less, otherwise "Code (Description)".
            If _BaseUnitOfMeasureId <= 0 Then
                _BaseUnitOfMeasure = String.Empty
            Else
                _BaseUnitOfMeasure = String.Format("{0} ({1})", edr.GetString("BaseUnitOfMeasureCode"), edr.GetString("BaseUnitOfMeasureDescription"))
            End If
            _ExtendedDescription = edr.GetString("ExtendedDescription")


            ' Custom fields are fetched as a child using the product id and the same reader, and
            ' only when access is allowed; otherwise _ExtendedProperties keeps its default of
            ' Nothing.
            If Enquiry.ExtendedPropertyInfoList.CanAccess Then
                _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProductInfo))(_Id, edr)
            End If


        End Sub

#End Region

    End Class

End Namespace
