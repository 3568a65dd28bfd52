Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common.Enquiry

    ''' <summary>
    ''' Order lines waiting for stock allocation, for one customer or one product over a date
    ''' range. The lines are fetched on first read and again after InvalidateData.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AllocateStockHistory
        Inherits CalvefenBusinessBase(Of AllocateStockHistory)
        Implements Platform.Enquiry.IInvalidateViewData

        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of AllocateStockLineInfoList) = RegisterProperty(Of AllocateStockLineInfoList)(Function(c) c.LineList)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return If(CustomerId <> 0, CustomerId, ProductId)
            End Get
        End Property

        Public ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Public ReadOnly Property ProductId As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        Public Property StartDate As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineList As AllocateStockLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    Dim products As New List(Of Integer)
                    If ProductId <> 0 Then products.Add(ProductId)
                    LoadProperty(_LineListProperty, AllocateStockLineInfoList.GetList(StartDate, EndDate, CustomerId, products))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

        Private Sub New()
        End Sub

        Public Shared Function GetObjectByCustomer(customerId As Integer) As AllocateStockHistory
            Return Create(customerId, 0)
        End Function

        Public Shared Function GetObjectByProduct(productId As Integer) As AllocateStockHistory
            Return Create(0, productId)
        End Function

        ''' <summary>
        ''' The range starts as the last month up to the system date, as the sales histories do.
        ''' </summary>
        Private Shared Function Create(customerId As Integer, productId As Integer) As AllocateStockHistory
            Dim result As New AllocateStockHistory
            result.LoadProperty(_CustomerIdProperty, customerId)
            result.LoadProperty(_ProductIdProperty, productId)
            result.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            result.LoadProperty(_StartDateProperty, result.EndDate.AddMonths(-1))
            Return result
        End Function

    End Class

End Namespace
