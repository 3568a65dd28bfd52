' Provides read-only views of a product's customer codes. Each ProductCustomerDetailInfo keeps one
' row's code, notes and ids, and resolves its customer and unit of measure through DetailInfoCache
' on every read instead of storing them. ProductCustomerDetailInfoList loads all rows for a
' product Id through the data portal. It answers code lookups for a customer and unit, falling
' back to an entry whose unit Id is 0.
Imports Csla
Imports Csla.Core
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors

Namespace Inventory
'''<summary>
''' Represents a Product customer information
''' </summary>
<Serializable()> _
Public NotInheritable Class ProductCustomerDetailInfo
    Inherits CalvefenReadOnlyBase(Of ProductCustomerDetailInfo)

#Region "Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
        Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String) _
        (Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of CustomerDetailInfo) = _
    RegisterProperty(Of CustomerDetailInfo)(Function(c) c.Customer)
    Public ReadOnly Property Customer() As CustomerDetailInfo
        Get
            ' Looked up in the cache on every read, keyed by Id, which Child_Fetch loads from the
            ' CustomerId column.
            Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(Me.Id)
        End Get
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Notes)
    Public ReadOnly Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property

    Private _unitOfMeasureId As Integer
    Public ReadOnly Property UnitOfMeasure() As UnitOfMeasureDetailInfo
        Get
            ' Only the unit Id is kept in the object, and the detail comes from the cache on each
            ' read.
            Return DetailInfoCache.Getcache.GetObject(Of UnitOfMeasureDetailInfo)(Me._unitOfMeasureId)
        End Get

    End Property

#End Region

#Region "Constructor"

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region "Data Provision"

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductCustomerDetailInfo
        Return DataPortal.FetchChild(Of ProductCustomerDetailInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' Id holds the customer's Id rather than the row's ProductCustomerId, and Customer
            ' resolves through it.
            LoadProperty(_IdProperty, .GetInteger("CustomerId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
            Me._unitOfMeasureId = .GetInteger("UnitOfMeasureId")

        End With
    End Sub

#End Region

End Class

'''<summary>
''' Represents a list of Product customer information
''' </summary>
<Serializable()> _
Public NotInheritable Class ProductCustomerDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductCustomerDetailInfoList, ProductCustomerDetailInfo)

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region

#Region "Data Provision"

    Friend Shared Function GetList(ProductId As Integer) As ProductCustomerDetailInfoList
        Return Csla.DataPortal.FetchChild(Of ProductCustomerDetailInfoList)(ProductId)
    End Function

    ''' <summary>
    ''' Returns the code for a customer and unit, preferring an exact unit match over a catch-all
    ''' entry whose cached unit has Id 0. Sorting by unit Id in descending order puts any exact
    ''' match ahead of the 0 entry. Example: with entries for customer 12 under unit Ids 5 and 0, a
    ''' request for unit 5 returns the unit-5 code and a request for unit 7 returns the unit-0 code.
    ''' With no match the result is an empty string.
    ''' </summary>
    Public Function GetCustomerPartNumber(CustomerId As Integer, UnitOfMeasureId As Integer) As String
        Dim obj As ProductCustomerDetailInfo
        obj = Me.OrderByDescending(Function(productCustomer) productCustomer.UnitOfMeasure.Id) _
            .FirstOrDefault(Function(productCustomer) productCustomer.Customer.Id = CustomerId AndAlso (productCustomer.UnitOfMeasure.Id = UnitOfMeasureId OrElse productCustomer.UnitOfMeasure.Id = 0))

        If obj Is Nothing Then
            Return String.Empty
        Else
            Return obj.Code
        End If

    End Function

#Region "Data Access"

    Private Sub Child_Fetch(ProductId As Integer)
        ' The list is read-only once loaded, so it is opened for the Add calls below. List-changed
        ' events are held back until loading ends, then both settings are restored.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            With cm.Connection.CreateCommand

                .CommandType = CommandType.Text
                .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductCustomer]", "ProductId")
                .Parameters.AddWithValue("@ProductId", ProductId)

                ' Each row becomes one child through the data portal, and the child's Child_Fetch
                ' reads the columns.
                Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                    While edr.Read
                        Me.Add(ProductCustomerDetailInfo.GetObject(edr))
                    End While
                End Using

            End With
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

End Class
End Namespace
