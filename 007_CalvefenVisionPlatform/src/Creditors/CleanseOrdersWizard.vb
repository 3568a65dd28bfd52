Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors
''' <summary>
''' Holds the wizard's filter settings for clearing old purchase orders. BuildSourceList turns the
''' current filters into the Orders list.
''' </summary>
<Serializable()>
Public Class CleanseOrdersWizard
    Inherits CalvefenBusinessBase(Of CleanseOrdersWizard)
#Region " Business Properties and Methods "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    ''' <summary>
    ''' Gets the <see cref="Id"/> field value
    ''' </summary>
    Public Overrides ReadOnly Property Id As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of CleanseOrderDateType) = RegisterProperty(Of CleanseOrderDateType)(Function(c) c.DateType)
    ''' <summary>
    ''' Gets or sets the <see cref="DateType"/> field value
    ''' </summary>
    Public Property DateType() As CleanseOrderDateType
        Get
            Return GetProperty(_DateTypeProperty)
        End Get
        Set(ByVal value As CleanseOrderDateType)
            SetProperty(_DateTypeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    ''' <summary>
    ''' Gets or sets the <see cref="EndDate"/> field value
    ''' </summary>
    Public Property EndDate() As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OrderStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderStatus)
    ''' <summary>
    ''' Gets or sets the <see cref="OrderStatus"/> field value
    ''' </summary>
    <ReportRequired()>
    Public Property OrderStatus() As String
        Get
            Return GetProperty(_OrderStatusProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_OrderStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
    ''' <summary>
    ''' Gets or sets the <see cref="Suppliers"/> field value
    ''' </summary>
    <ReportRequired()>
    Public Property Suppliers() As String
        Get
            Return GetProperty(_SuppliersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SuppliersProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
    ''' <summary>
    ''' Gets or sets the <see cref="Groups"/> field value
    ''' </summary>
    <ReportRequired()>
    Public Property Groups() As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
    ''' <summary>
    ''' Gets or sets the <see cref="SortCodes"/> field value
    ''' </summary>
    <ReportRequired()>
    Public Property SortCodes() As String
        Get
            Return GetProperty(_SortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of CleanseOrdersInfoList) = RegisterProperty(Of CleanseOrdersInfoList)(Function(c) c.Orders)
    ''' <summary>
    ''' Gets the <see cref="Orders"/> field value
    ''' </summary>
    Public ReadOnly Property Orders() As CleanseOrdersInfoList
        Get
            Return GetProperty(_OrdersProperty)
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Creates a new CleanseOrdersWizard object
    ''' </summary>
    ''' <returns><see cref="CleanseOrdersWizard"/></returns>
    Public Shared Function GetObject() As CleanseOrdersWizard
        ' The access check runs before the data portal is called, so a user who fails it gets a
        ' SecurityException and no object is created.
        If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CleanseOrdersWizard).Name))
        Return DataPortal.Create(Of CleanseOrdersWizard)()
    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        With ValidationRules

        End With
    End Sub

#End Region

#Region " Authorization Rules "

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Only Id is loaded from the criteria and every filter keeps its type default. GetObject goes
    ''' through Create, so this path is reached only by an explicit Fetch with SingleCriteria.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CleanseOrdersWizard, Int32))
        LoadProperty(_IdProperty, criteria.Value)
    End Sub

    Protected Overrides Sub DataPortal_Create()
        ' Each string filter starts as "-2". BuildSourceList passes it to GetList unchanged unless
        ' the caller sets another value.
        LoadProperty(_SuppliersProperty, "-2")
        LoadProperty(_GroupsProperty, "-2")
        LoadProperty(_SortCodesProperty, "-2")
        LoadProperty(_OrderStatusProperty, "-2")
        ' EndDate defaults to the moment of creation and DateType defaults to Transaction.
        ' LoadProperty sets these without marking the object dirty or running rules.
        LoadProperty(_EndDateProperty, DateTime.Now)
        LoadProperty(_DateTypeProperty, CleanseOrderDateType.Transaction)
        MyBase.DataPortal_Create()
    End Sub
#End Region

#Region "Methods"
    Public Sub BuildSourceList()
        ' Orders holds nothing until this runs. Each call replaces the whole list using the filter
        ' values current at that moment, so later filter changes need another call.
        SetProperty(_OrdersProperty, CleanseOrdersInfoList.GetList(Me.Suppliers, Me.Groups, Me.SortCodes, Me.DateType, Me.EndDate, Me.OrderStatus))
    End Sub
#End Region

#Region "Helper Classes"
    ''' <summary>
    ''' Selects which stored date is compared with EndDate when the list is built.
    ''' </summary>
    Public Enum CleanseOrderDateType
        ''' <summary>
        ''' Checks the delivery date on the line item.
        ''' </summary>
        Transaction
        ''' <summary>
        ''' Checks the order creation date.
        ''' </summary>
        Creation
        ''' <summary>
        ''' Checks the date the order was last modified.
        ''' </summary>
        LastModified
    End Enum

    Public Enum CleanseOrderOrderStatus
        Saved
        InProgress
        NotStarted
    End Enum
#End Region
End Class
End Namespace
