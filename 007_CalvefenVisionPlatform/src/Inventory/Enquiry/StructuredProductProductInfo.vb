' Holds a read-only snapshot of one product row that belongs to a structured product, together
' with the structure values assigned to that product, and presents it as an enquiry detail of
' object type Product. Child_Fetch loads the row fields from a data reader and then looks up the
' product's structure list by Id, so the Id must be loaded before the structures. Later,
' GenerateProductDetails rebuilds Code, Description and ExtendedDescription. It starts from the
' parent structured product's text and appends, for each segment, the matching structure value. It
' does this only for the parts whose Enforce flag is set.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.CoreData
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Text

Namespace Inventory.Enquiry

    <Serializable()> _
    Public NotInheritable Class StructuredProductProductInfo
        Inherits CalvefenReadOnlyBase(Of StructuredProductProductInfo)
        Implements Core.IEnquiryDetail

#Region " Properties "


        ''' <summary>
        ''' Child_Fetch loads this key first because the Structures lookup uses it, and ObjectId
        ''' also returns it.
        ''' </summary>
        Friend Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' This key is Friend rather than Private, so other types in the assembly can use it too.
        ''' </summary>
        Friend Shared _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public Overrides ReadOnly Property Id() As Integer
            Get

                Return GetProperty(_IdProperty)

            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get

                Return GetProperty(_CodeProperty)

            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get

                Return GetProperty(_DescriptionProperty)

            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription() As String
            Get

                Return GetProperty(_ExtendedDescriptionProperty)

            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get

                Return GetProperty(_ActiveProperty)

            End Get
        End Property

        ''' <summary>
        ''' Holds the structure values chosen for this product. GenerateProductDetails picks one
        ''' entry per segment by StructureTypeId. It is a read-only collection built once, at fetch
        ''' time.
        ''' </summary>
        Private Shared ReadOnly _StructuresProperty As PropertyInfo(Of ReadOnlyCollection(Of StructureInfo)) = RegisterProperty(Of ReadOnlyCollection(Of StructureInfo))(Function(c) c.Structures)
        Public ReadOnly Property Structures() As ReadOnlyCollection(Of StructureInfo)
            Get

                Return GetProperty(_StructuresProperty)

            End Get
        End Property

        ''' <summary>
        ''' Together with the two flags below, this decides which texts GenerateProductDetails
        ''' rebuilds. When all three are False, the stored Code and descriptions are left exactly as
        ''' loaded.
        ''' </summary>
        Private Shared ReadOnly _EnforceCodeStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceCodeStructure)
        Public ReadOnly Property EnforceCodeStructure As Boolean
            Get

                Return GetProperty(_EnforceCodeStructureProperty)

            End Get
        End Property

        Private Shared ReadOnly _EnforceDescriptionStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceDescriptionStructure)
        Public ReadOnly Property EnforceDescriptionStructure As Boolean
            Get

                Return GetProperty(_EnforceDescriptionStructureProperty)

            End Get
        End Property

        Private Shared ReadOnly _EnforceExtendedDescriptionStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceExtendedDescriptionStructure)
        Public ReadOnly Property EnforceExtendedDescriptionStructure As Boolean
            Get

                Return GetProperty(_EnforceExtendedDescriptionStructureProperty)

            End Get
        End Property

        Private Shared ReadOnly _SettingsManagedByProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SettingsManagedByProduct)
        Public ReadOnly Property SettingsManagedByProduct As Boolean
            Get

                Return GetProperty(_SettingsManagedByProductProperty)

            End Get
        End Property


#End Region

#Region " Business Methods "

        ''' <summary>
        ''' A product row carries no transaction or line context. The transaction members of
        ''' IEnquiryDetail therefore return fixed zero or Nothing values, and only ObjectId and
        ''' ObjectType identify the row.
        ''' </summary>
        Public ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.Id
            End Get
        End Property

        Public ReadOnly Property ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Product
            End Get
        End Property

        Public ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty ' Until we record this in future
            End Get
        End Property

        ''' <summary>
        ''' This is declared Private, so the member can only be reached through an IEnquiryDetail
        ''' reference, not through the class itself.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Each text is built as the parent's base text followed by one part per segment, in
        ''' segment order. For example, parent Code "TS" with segments whose separator is "-" and
        ''' structure codes "RED" and "L" gives "TS-RED-L". Parent Description "Shirt" with
        ''' structure descriptions "Red" and "Large" gives "Shirt Red Large". When
        ''' GenerateNotCreatedOnly is True, nothing changes.
        ''' </summary>
        Friend Sub GenerateProductDetails(ByVal Parent As StructuredProduct, ByVal GenerateNotCreatedOnly As Boolean)

            ' If there are no structures specified then we treat Code and Description as Manually Entered values - no need to process
            If Me.EnforceCodeStructure OrElse Me.EnforceDescriptionStructure OrElse Me.EnforceExtendedDescriptionStructure Then

                ' Only generate if not editing
                If Not GenerateNotCreatedOnly Then

                    ' Seeding each builder with the parent's text makes every generated value
                    ' begin with the structured product's own code or description.
                    Dim sbCode As New StringBuilder(Parent.Code)
                    Dim sbDescription As New StringBuilder(Parent.Description)
                    Dim sbExtendedDescription As New StringBuilder(Parent.ExtendedDescription)

                    For Each s As ProductStructureSegmentDetailInfo In Parent.ProductStructureDetail.Segments

                        ' First throws InvalidOperationException when this product has no
                        ' structure for a segment's type, which stops generation for the product.
                        ' If several structures match, only the first is used.
                        Dim [structure] As StructureInfo = Me.Structures.First(Function(obj As StructureInfo) obj.StructureTypeId = s.StructureType.Id)

                        ' Build Code
                        If Me.EnforceCodeStructure Then
                            ' The separator goes before each part, so it also sits between the
                            ' parent code and the first segment's code.
                            sbCode.Append(s.Separator).Append([structure].Code)
                        End If

                        ' Build Description
                        If Me.EnforceDescriptionStructure Then
                            sbDescription.Append(" "c).Append([structure].Description)
                        End If

                        ' Build ExtendedDescription
                        If Me.EnforceExtendedDescriptionStructure Then
                            sbExtendedDescription.Append(" "c).Append([structure].ExtendedDescription)
                        End If

                    Next

                    ' Assign Code
                    Dim productCode As String = sbCode.ToString
                    ' LoadProperty is used because the class exposes no setters. The value is
                    ' replaced only when it differs from the current one under case-sensitive
                    ' comparison. A Nothing current Code never equals the built string, so it
                    ' always gets loaded.
                    If Me.EnforceCodeStructure AndAlso Not productCode.Equals(Me.Code) Then
                        LoadProperty(_CodeProperty, productCode)
                    End If

                    ' Assign Description
                    Dim productDescription As String = sbDescription.ToString
                    If Me.EnforceDescriptionStructure AndAlso Not productDescription.Equals(Me.Description) Then
                        LoadProperty(_DescriptionProperty, productDescription)
                    End If

                    ' Assign Extended Description
                    If Me.EnforceExtendedDescriptionStructure Then
                        Dim productExtendedDescription As String = sbExtendedDescription.ToString()
                        ' Only the extended description is trimmed at the end. This removes
                        ' trailing spaces left by empty structure extended descriptions: "Shirt"
                        ' followed by an empty value builds "Shirt " and ends up as "Shirt".
                        productExtendedDescription = productExtendedDescription.TrimEnd()
                        If Not productExtendedDescription.Equals(Me.ExtendedDescription) Then
                            LoadProperty(_ExtendedDescriptionProperty, productExtendedDescription)
                        End If
                    End If

                End If
            End If

        End Sub


#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' The private constructor means instances come only through the data portal, via
        ''' GetObject.
        ''' </summary>
        Private Sub New()


        End Sub

        ''' <summary>
        ''' The data portal passes the reader to Child_Fetch, so the reader must already be
        ''' positioned on the product row to load.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StructuredProductProductInfo

            Return DataPortal.FetchChild(Of StructuredProductProductInfo)(edr)

        End Function

        Private Sub Child_Fetch(ByVal dr As Data.ExtendedSafeDataReader)

            With dr

                ' The column names must match the [ic].[Product] row that the list's query reads.
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_EnforceCodeStructureProperty, .GetBoolean("EnforceCodeStructure"))
                LoadProperty(_EnforceDescriptionStructureProperty, .GetBoolean("EnforceDescriptionStructure"))
                LoadProperty(_EnforceExtendedDescriptionStructureProperty, .GetBoolean("EnforceExtendedDescriptionStructure"))
                LoadProperty(_SettingsManagedByProductProperty, .GetBoolean("SettingsManagedByProduct"))
                ' This is loaded last because it needs Id, and it runs once for each product row
                ' read.
                LoadProperty(_StructuresProperty, StructureInfoList.GetProductStructureList(Me.Id).ToList.AsReadOnly)

            End With

        End Sub

#End Region

    End Class

End Namespace
