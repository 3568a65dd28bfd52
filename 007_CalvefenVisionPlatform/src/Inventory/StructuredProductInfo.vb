' Holds a read-only snapshot of one structured product row, filled once from a data reader and
' exposed only through getters. GetObject hands the reader to the CSLA data portal, which creates
' the instance through the private constructor and runs Child_Fetch. Child_Fetch reads each field
' by column name and builds the sort code, product group and product structure display texts in a
' "code (description)" form. The reader must already be positioned on a row.
Namespace Inventory

    ''' <summary>
    ''' Represents Structured Products information.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProductInfo
        Inherits Core.CalvefenReadOnlyBase(Of StructuredProductInfo)

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property


        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Private _sortCodeId As Integer
        Public ReadOnly Property SortCodeId() As Integer
            Get
                Return _sortCodeId
            End Get
        End Property

        Private _sortCode As String
        Public ReadOnly Property SortCode() As String
            Get
                Return _sortCode
            End Get
        End Property

        Private _productGroupId As Integer
        Public ReadOnly Property ProductGroupId() As Integer
            Get
                Return _productGroupId
            End Get
        End Property

        Private _productGroup As String
        Public ReadOnly Property ProductGroup() As String
            Get
                Return _productGroup
            End Get
        End Property
        Private _isActive As Boolean
        Public ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property

        ''' <summary>
        ''' The private constructor stops instances from being created outside the data portal, so
        ''' GetObject is the only way to obtain one.
        ''' </summary>
        Private Sub New()
        End Sub

        Private _extendedDescription As String
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return _extendedDescription
            End Get
        End Property

        Private _productStructureId As Integer
        Public ReadOnly Property ProductStructureId() As Integer
            Get
                Return _productStructureId
            End Get
        End Property

        Private _productStructure As String
        Public ReadOnly Property ProductStructure() As String
            Get
                Return _productStructure
            End Get
        End Property

#End Region

#Region "Data Access"

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As StructuredProductInfo
            ' FetchChild runs Child_Fetch on a new instance, passing dr through. The caller
            ' advances the reader, and this call only reads the current row.
            Return Csla.DataPortal.FetchChild(Of StructuredProductInfo)(dr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                ' The column is named StructuredProductId, not Id, so renaming either side breaks
                ' the mapping.
                _Id = .GetInteger("StructuredProductId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
                _sortCodeId = .GetInteger("SortCodeId")
                ' A SortCodeId of zero or below means there is no sort code, so SortCode stays
                ' empty instead of reading " ()". For example, id 5 with code "A1" and description
                ' "Bulk" gives "A1 (Bulk)".
                _sortCode = If(_sortCodeId <= 0, String.Empty, String.Format("{0} ({1})", .GetString("SortCode"), .GetString("SortDescription")))

                _productGroupId = .GetInteger("ProductGroupId")
                ' Unlike the sort code, this text is formatted whatever ProductGroupId holds, and
                ' the product structure text below follows the same pattern.
                _productGroup = String.Format("{0} ({1})", .GetString("ProductGroupCode"), .GetString("ProductGroupDescription"))
                _extendedDescription = .GetString("ExtendedDescription")
                _productStructureId = .GetInteger("ProductStructureId")
                _productStructure = String.Format("{0} ({1})", .GetString("ProductStructureCode"), .GetString("ProductStructureDescription"))
            End With
        End Sub

#End Region

End Class
End Namespace
