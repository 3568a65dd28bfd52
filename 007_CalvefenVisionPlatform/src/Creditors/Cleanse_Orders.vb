Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors
''' <summary>
''' Each instance holds one purchase order row from the cleanse query. Every value is read-only
''' except Include, which is why the class derives from the editable BusinessBase.
''' </summary>
<Serializable()> _
Public Class CleanseOrdersInfo
    Inherits BusinessBase(Of CleanseOrdersInfo)


#Region "Business Properties"

    ''' <summary>
    ''' Id holds the PurchaseOrderId column, not a row number.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
    Public ReadOnly Property AccountNumber() As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
    Public ReadOnly Property AccountName() As String
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderNumber)
    Public ReadOnly Property OrderNumber() As String
        Get
            Return GetProperty(_OrderNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _OrderStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderStatus)
    Public ReadOnly Property OrderStatus() As String
        Get
            Return GetProperty(_OrderStatusProperty)
        End Get
    End Property

    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
    Public ReadOnly Property Total() As Decimal
        Get
            Return GetProperty(_TotalProperty)
        End Get
    End Property

    ''' <summary>
    ''' At fetch time, Include is the inverse of PurchaseOrderLocked: locked orders start excluded,
    ''' all others start included. CanWriteProperty then refuses changes to it while the order is
    ''' locked.
    ''' </summary>
    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    Public Property Include() As Boolean
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property

    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
    Public ReadOnly Property CreatedOn() As Date
        Get
            Return GetProperty(_CreatedOnProperty)
        End Get
    End Property

    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
    Public ReadOnly Property CreatedBy() As String
        Get
            Return GetProperty(_CreatedByProperty)
        End Get
    End Property

    Private Shared ReadOnly _ModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.ModifiedOn)
    Public ReadOnly Property ModifiedOn() As Date
        Get
            Return GetProperty(_ModifiedOnProperty)
        End Get
    End Property

    Private Shared ReadOnly _ModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ModifiedBy)
    Public ReadOnly Property ModifiedBy() As String
        Get
            Return GetProperty(_ModifiedByProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
    Public ReadOnly Property Group() As Integer
        Get
            Return GetProperty(_GroupProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
    Public ReadOnly Property SortCode() As Integer
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' This flag drives three places: the starting Include value, the write guard in
    ''' CanWriteProperty, and the WarnOnLock rule.
    ''' </summary>
    Private Shared ReadOnly _PurchaseOrderLockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseOrderLocked)
    Public ReadOnly Property PurchaseOrderLocked() As Boolean
        Get
            Return GetProperty(_PurchaseOrderLockedProperty)
        End Get
    End Property

#End Region

#Region "factory methods"
    Private Sub New()
        'Prevent direct construction.
    End Sub

    ''' <summary>
    ''' The caller must already have positioned the reader with Read. Child_Fetch only copies the
    ''' current row and never advances the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CleanseOrdersInfo
        Return DataPortal.FetchChild(Of CleanseOrdersInfo)(edr)
    End Function


#End Region

#Region " Validation "
    ''' <summary>
    ''' Checks if a purchase order is locked
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns>Show Severity only</returns>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The rule is attached to OrderNumber, so the lock warning is reported against that
        ' property.
        ValidationRules.AddRule(AddressOf WarnOnLock, _OrderNumberProperty)
    End Sub

    ''' <summary>
    ''' The rule passes when PurchaseOrderLocked = Nothing. For a Boolean, Nothing is False, so the
    ''' rule passes for unlocked orders and is broken for locked ones. Its description and Warning
    ''' severity are set before the comparison, so every failure carries them. A Warning-severity
    ''' broken rule does not make the object invalid in CSLA.
    ''' </summary>
    Private Shared Function WarnOnLock(ByVal target As CleanseOrdersInfo, _
                                                  ByVal e As Csla.Validation.RuleArgs) As Boolean
        e.Description = "Record is locked"
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return target.PurchaseOrderLocked = Nothing
    End Function


#End Region

    ''' <summary>
    ''' Only Include is guarded. When PurchaseOrderLocked is True, the write is refused before the
    ''' base check runs, so a locked row's Include stays False. All other property names, and
    ''' Include on unlocked rows, fall through to the base answer.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If (propertyName.Equals(_IncludeProperty.Name)) Then
            If PurchaseOrderLocked Then Return False
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr

            ' Several property names differ from their columns: Id comes from PurchaseOrderId,
            ' AccountNumber from Code, AccountName from Name, ModifiedOn and ModifiedBy from the
            ' LastModified columns, Group from GroupId and SortCode from SortCodeId.
            LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
            LoadProperty(_AccountNumberProperty, .GetString("Code"))
            LoadProperty(_AccountNameProperty, .GetString("Name"))
            LoadProperty(_OrderNumberProperty, .GetString("PurchaseOrderNumber"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_OrderStatusProperty, .GetString("OrderStatus"))
            LoadProperty(_TotalProperty, .GetDecimal("Total"))
            LoadProperty(_ReferenceProperty, .GetString("Reference"))
            LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
            LoadProperty(_ModifiedOnProperty, .GetDateTime("LastModifiedOn"))
            LoadProperty(_ModifiedByProperty, .GetString("LastModifiedBy"))
            LoadProperty(_GroupProperty, .GetInteger("GroupId"))
            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
            LoadProperty(_PurchaseOrderLockedProperty, .GetBoolean("PurchaseOrderLocked"))
            ' The column is read again rather than the property just loaded; both hold the same
            ' value. Include is loaded, not set, so the fetched object does not start dirty.
            If .GetBoolean("PurchaseOrderLocked") Then
                LoadProperty(_IncludeProperty, False)
            Else
                LoadProperty(_IncludeProperty, True)
            End If
        End With

        ' LoadProperty raises no rules. Running CheckRules here makes WarnOnLock's warning present
        ' on locked rows as soon as they are loaded.
        ValidationRules.CheckRules()
    End Sub

#End Region

End Class


''' <summary>
''' This list holds one CleanseOrdersInfo per row returned by the cleanse procedure. It is filled
''' only through GetList.
''' </summary>
<Serializable()> _
Public Class CleanseOrdersInfoList
    Inherits BusinessListBase(Of CleanseOrdersInfoList, CleanseOrdersInfo)


#Region " Factory Methods "

    ''' <summary>
    ''' The four string filters are sent as table parameters. The date type and end date are sent as
    ''' plain values. The list is fetched with FetchChild, so the data portal runs Child_Fetch with
    ''' the criteria object.
    ''' </summary>
    Public Shared Function GetList(ByVal Suppliers As String, ByVal Groups As String, ByVal SortCodes As String, ByVal OrderDateType As Integer, ByVal EndDate As Date, ByVal OrderStatus As String) As CleanseOrdersInfoList
        Dim criteria As New WizardCriteria(Suppliers, Groups, SortCodes, OrderDateType, EndDate, OrderStatus)
        Return DataPortal.FetchChild(Of CleanseOrdersInfoList)(criteria)
    End Function
#End Region

#Region " Criteria "

    ''' <summary>
    ''' The criteria are private and immutable after construction. They only carry GetList's
    ''' arguments into Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class WizardCriteria
        Inherits CriteriaBase


        Private _Suppliers As String
        Public ReadOnly Property Suppliers() As String
            Get
                Return _Suppliers
            End Get
        End Property

        Private _groups As String
        Public ReadOnly Property Groups() As String
            Get
                Return _groups
            End Get
        End Property

        Private _sortcodes As String
        Public ReadOnly Property SortCodes() As String
            Get
                Return _sortcodes
            End Get
        End Property

        Private _datetype As Integer
        Public ReadOnly Property DateType() As Integer
            Get
                Return _datetype
            End Get
        End Property

        Private _enddate As Date
        Public ReadOnly Property EndDate() As Date
            Get
                Return _enddate
            End Get
        End Property

        Private _orderstatus As String
        Public ReadOnly Property OrderStatus() As String
            Get
                Return _orderstatus
            End Get
        End Property

        ''' <summary>
        ''' The parameter names are singular while the properties are plural. The values are stored
        ''' unchanged, with no parsing or checks.
        ''' </summary>
        Public Sub New(ByVal Supplier As String, ByVal Group As String, ByVal SortCode As String, ByVal OrderDateType As Integer, ByVal OrderEndDate As Date, ByVal OrderStatus As String)
            _Suppliers = Supplier
            _groups = Group
            _sortcodes = SortCode
            _datetype = OrderDateType
            _enddate = OrderEndDate
            _orderstatus = OrderStatus
        End Sub

    End Class

#End Region

#Region " Data Access - Retreival "

    Private Sub Child_Fetch(ByVal criteria As WizardCriteria)
        ' List-changed events are switched off while rows are added, so binding code does not
        ' react to each Add, and switched back on after the reader is closed.
        RaiseListChangedEvents = False
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[CR].[getOrdersToCleanse]"
                ' Suppliers, groups, sort codes and statuses go through AddTableParameter. The
                ' date type and end date go through AddWithValue.
                cmd.Parameters.AddTableParameter("@SupplierId", criteria.Suppliers)
                cmd.Parameters.AddTableParameter("@GroupId", criteria.Groups)
                cmd.Parameters.AddTableParameter("@SortCodeId", criteria.SortCodes)
                cmd.Parameters.AddTableParameter("@OrderStatus", criteria.OrderStatus)
                cmd.Parameters.AddWithValue("@DateType", criteria.DateType)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' The rows are added in the order the procedure returns them. Each row is
                    ' turned into a child by CleanseOrdersInfo.GetObject, which reads it and runs
                    ' its rules. No rows gives an empty list.
                    Do While edr.Read
                        Me.Add(CleanseOrdersInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
