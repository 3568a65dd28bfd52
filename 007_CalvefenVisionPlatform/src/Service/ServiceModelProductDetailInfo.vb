Imports Csla
Imports Csla.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Technical

Namespace Service

    ''' <summary>
    ''' Light-weight, read-only information object, used when retrieving a 
    ''' list of <see cref="ServiceModelProduct"/>s
    ''' </summary>
    ''' <remarks>
    ''' This read-only object is used to display information about a 
    ''' <see cref="ServiceModelProduct"/> when retrieving
    ''' a list of <see cref="ServiceModelProduct"/> objects.  It could be
    ''' used when retrieving a single ServiceModelProductDetailInfo (as opposed to retrieving
    ''' a single <see cref="ServiceModelProduct"/> object), though little performance gain
    ''' would be observed, as little relational data is normalized.
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class ServiceModelProductDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelProductDetailInfo)

#Region " Business Methods "

        ''' <summary>
        ''' No column feeds IsValid; Child_Fetch sets it true for every row it loads.
        ''' </summary>
        Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IsValid)
        ''' <summary>
        ''' Gets a value indicating whether this
        ''' <see cref="ServiceModelProductDetailInfo"/> is valid
        ''' and represnts a complete and valid 
        ''' ServiceModelProductDetailInfo. 
        ''' </summary>
        ''' <value><c>true</c> if this instance is valid; otherwise, <c>false</c>.</value>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return GetProperty(_IsValidProperty)
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Obtains a reference to this ServiceModelProductDetailInfo
        ''' object's unique Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductId stays private; callers reach the product through Product.
        ''' </summary>
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        ''' <summary>
        ''' Obtains the Id of the referenced product.
        ''' </summary>
        Private ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reference to Product
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Product As ProductDetailInfo
            Get
                ' The product is resolved from the detail cache on each access. It can therefore
                ' differ from the Code, Description and Active loaded with this row.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(ProductId)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Obtains a reference to the Code.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Obtains a reference to the Description.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Obtains a reference to the Active.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents direct creation of objects.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Factory method. Gets a <see cref="ServiceModelProductDetailInfo"/> 
        ''' object based on the given <paramref name="edr">DataReader</paramref>.
        ''' </summary>
        ''' <param name="edr">DataReader to use to hydrate object.</param>
        ''' <returns>A reference to the hydrated <see cref="ServiceModelProductDetailInfo"/>.</returns>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelProductDetailInfo
            ' Reads the reader's current row; the caller calls Read and keeps ownership of the
            ' reader.
            Return DataPortal.FetchChild(Of ServiceModelProductDetailInfo)(edr)
        End Function
#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceModelProductDetailInfo"/> object from a Data Reader.
        ''' </summary>
        ''' <param name="edr">DataReader to use to hydrate object.</param>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

                With edr
                    LoadProperty(_IsValidProperty, True)
                    ' This Id is the link row's ServiceModelProductId. The product's own Id is
                    ' loaded separately as ProductId.
                    LoadProperty(_IdProperty, .GetInteger("ServiceModelProductId"))
                    LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                    LoadProperty(_CodeProperty, .GetString("Code"))
                    LoadProperty(_DescriptionProperty, .GetString("Description"))
                    LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                End With

        End Sub

#End Region

    End Class

End Namespace
