' Holds the filter choices for the order-cleansing wizard and fetches the matching orders.
' GetObject checks access, and then the data portal runs DataPortal_Create. That seeds every
' string filter with "-2", the end date with the current time and the date type with Transaction.
' A caller adjusts the filter properties and then calls BuildSourceList, which passes them to
' CleanseOrdersInfoList.GetList and stores the result in Orders. Until then Orders holds nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.SharedSecurity.Rules
Imports System.Security.Principal

Namespace Debtors
    <Serializable()> _
    Public Class CleanseOrdersWizard
        Inherits CalvefenBusinessBase(Of CleanseOrdersWizard)

        Public Enum CleanseOrderOrderStatus
            Saved = 0
            InProgress = 1
            NotStarted = 2
        End Enum

        Public Enum CleanseOrderDateType
            Transaction = 0
            Creation = 1
            LastModified = 2
        End Enum

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of CleanseOrderDateType) = RegisterProperty(Of CleanseOrderDateType)(
    Function(c) c.DateType)
        Public Property DateType() As CleanseOrderDateType
            Get
                Return GetProperty(_DateTypeProperty)
            End Get
            Set(ByVal Value As CleanseOrderDateType)
                SetProperty(_DateTypeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Status, customers, groups, industries, territories and sort codes are all kept as
        ''' strings, which the list fetch forwards as they are. They start as "-2" from
        ''' DataPortal_Create.
        ''' </summary>
        Private Shared ReadOnly _OrderStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.OrderStatus)
        <ReportRequired()> _
        Public Property OrderStatus() As String
            Get
                Return GetProperty(_OrderStatusProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_OrderStatusProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.Customers)
        <ReportRequired()> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CustomersProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.Groups)
        <ReportRequired()> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_GroupsProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.Industries)
        <ReportRequired()> _
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_IndustriesProperty, Value)
            End Set
        End Property


        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.Territories)
        <ReportRequired()> _
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TerritoriesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.SortCodes)
        <ReportRequired()> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SortCodesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Orders has no public setter and is filled only by BuildSourceList. DataPortal_Create
        ''' never loads it, so it stays Nothing on a new wizard.
        ''' </summary>
        Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of CleanseOrdersInfoList) = RegisterProperty(Of CleanseOrdersInfoList)(
    Function(c) c.Orders)
        Public ReadOnly Property Orders() As CleanseOrdersInfoList
            Get
                Return GetProperty(_OrdersProperty)
            End Get
        End Property

        ''' <summary>
        ''' The private constructor forces creation through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' When CanAccess returns False, no object is created and a SecurityException is thrown
        ''' naming the "Edit" action and this type, giving "User not authorised to Edit a
        ''' CleanseOrdersWizard".
        ''' </summary>
        Public Overloads Shared Function GetObject() As CleanseOrdersWizard
            If CanAccess() Then
                Return DataPortal.Create(Of CleanseOrdersWizard)()
            End If
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CleanseOrdersWizard).Name))
        End Function

        ''' <summary>
        ''' Only the base class rules apply, because the With block adds none of its own.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
            End With
        End Sub

        ''' <summary>
        ''' Defers wholly to the base check and adds no per-property restriction.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' A fetch loads just the Id from the criteria. The filters and Orders are left at their
        ''' type defaults, not the values DataPortal_Create seeds.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CleanseOrdersWizard, Integer))
            LoadProperty(_IdProperty, criteria.Value)
        End Sub

        ''' <summary>
        ''' LoadProperty sets the defaults directly, without the authorization check and change
        ''' notifications that SetProperty performs, so seeding does not count as a user edit.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_OrderStatusProperty, "-2")
            LoadProperty(_EndDateProperty, Date.Now)
            LoadProperty(_DateTypeProperty, CleanseOrderDateType.Transaction)

            ' The base create runs after the seeding, so anything it does on a new object sees
            ' these values.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Each call fetches a fresh list from the database and replaces Orders through
        ''' SetProperty, so bound views get a change notification for Orders. Filter changes made
        ''' afterwards do not affect Orders until this is called again. Arguments follow GetList's
        ''' order, with territories before industries.
        ''' </summary>
        Public Sub BuildSourceList()
            SetProperty(_OrdersProperty, CleanseOrdersInfoList.GetList(Me.Customers, Me.Groups, Me.SortCodes, Me.Territories, Me.Industries, Me.DateType, Me.EndDate, Me.OrderStatus))
        End Sub
    End Class
End Namespace
