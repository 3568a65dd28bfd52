' Builds a read-only list of the products linked to a service model from an open data reader
' supplied by a caller. ServiceModelProductInfoList.GetList passes the reader to the data portal
' as a child fetch. Its Child_Fetch reads each remaining row and has
' ServiceModelProductInfo.GetObject copy two ids into a new item. An item stores only the product
' id; code, description and active flag are looked up in the shared detail cache on each access.
Imports Csla
Imports Csla.Data

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory.Enquiry

Namespace Service.Enquiry
    Public Class ServiceModelProductInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelProductInfo)

#Region " Fields "

        ''' <summary>
        ''' Filled from the ServiceModelId column, so Id identifies the owning model rather than the
        ''' product row.
        ''' </summary>
        Private _Id As Integer
        Private _ProductId As Integer

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private ReadOnly Property ProductId As Integer
            Get
                Return _ProductId
            End Get
        End Property

        ''' <summary>
        ''' Looked up in DetailInfoCache by ProductId on every read; Code, Description and Active
        ''' each go through this lookup.
        ''' </summary>
        Public ReadOnly Property Product As Inventory.ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(ProductId)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return Product.Code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Product.Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return Product.Active
            End Get
        End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Does not move the reader; it maps whichever row the caller's loop has just read.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceModelProductInfo
            Return DataPortal.FetchChild(Of ServiceModelProductInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies only the two ids; all product detail comes later through the cache.
        ''' </summary>
        Protected Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceModelId")
                _ProductId = .GetInteger("ProductId")
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class ServiceModelProductInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelProductInfoList, ServiceModelProductInfo)

#Region " Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ServiceModelProductInfoList
            Return DataPortal.FetchChild(Of ServiceModelProductInfoList)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads until Read returns False, so the reader has no rows left for the caller
        ''' afterwards.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Try
                Do While edr.Read
                    Me.Add(ServiceModelProductInfo.GetObject(edr))
                Loop
            Finally
                ' In the Finally block, so the list is locked and events restored even if loading
                ' an item throws.
                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

    End Class
End Namespace
