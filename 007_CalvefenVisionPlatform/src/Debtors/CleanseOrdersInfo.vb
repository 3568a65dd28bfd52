Imports Csla
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    ''' <summary>
    ''' One order row in the cleanse list. A locked order carries a warning and cannot have Include
    ''' changed.
    ''' </summary>
    <Serializable()> _
    Public Class CleanseOrdersInfo
        Inherits BusinessBase(Of CleanseOrdersInfo)

        ''' <summary>
        ''' Each property is registered with a lambda, so CSLA takes the property name from the
        ''' expression; CanWriteProperty later compares against that registered name. Every property
        ''' here except Include has a getter only, so its value is set solely through LoadProperty
        ''' in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(
    Function(c) c.Id)
        Public ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountNumber is filled from the "Code" column and AccountName from the "Name" column,
        ''' not from columns with matching names.
        ''' </summary>
        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.AccountName)
        Public ReadOnly Property AccountName() As String
            Get
                Return GetProperty(_AccountNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.OrderNumber)
        Public ReadOnly Property OrderNumber() As String
            Get
                Return GetProperty(_OrderNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionDate comes from the reader's GetDateTime and is kept as returned, with no
        ''' conversion to another time zone.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(
    Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrderStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.OrderStatus)
        Public ReadOnly Property OrderStatus() As String
            Get
                Return GetProperty(_OrderStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' Total is a Decimal, so amounts keep exact decimal places rather than floating-point
        ''' rounding.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Include is the only writable property. It is the per-row flag a user changes to pick
        ''' which orders take part in the cleanse.
        ''' </summary>
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
    Function(c) c.Include)
        Public Property Include() As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                ' SetProperty checks CanWriteProperty before it stores the value, so the lock
                ' check below applies here. A successful write marks the object dirty and runs the
                ' rules attached to Include. The lock rule is attached to OrderNumber, so it is
                ' not re-run by this write.
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' CreatedOn is declared as Date, which in Visual Basic is the same type as DateTime used
        ''' by the other date properties.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(
    Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _ModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(
    Function(c) c.ModifiedOn)
        Public ReadOnly Property ModifiedOn() As DateTime
            Get
                Return GetProperty(_ModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _ModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
    Function(c) c.ModifiedBy)
        Public ReadOnly Property ModifiedBy() As String
            Get
                Return GetProperty(_ModifiedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' Group, Industry, Territory and SortCode hold the integer ids read from the GroupId,
        ''' IndustryId, TerritoryId and SortCodeId columns, not display text.
        ''' </summary>
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(
    Function(c) c.Group)
        Public ReadOnly Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(
    Function(c) c.Industry)
        Public ReadOnly Property Industry() As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(
    Function(c) c.Territory)
        Public ReadOnly Property Territory() As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(
    Function(c) c.SortCode)
        Public ReadOnly Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesOrderLocked drives three things: the WarnOnLock rule, the write refusal for Include
        ''' in CanWriteProperty, and the starting value of Include in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _SalesOrderLockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
    Function(c) c.SalesOrderLocked)
        Public ReadOnly Property SalesOrderLocked() As Boolean
            Get
                Return GetProperty(_SalesOrderLockedProperty)
            End Get
        End Property

        ''' <summary>
        ''' The private constructor means callers cannot use New. Instances come only from the data
        ''' portal through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row. This method does not call Read.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CleanseOrdersInfo
            ' FetchChild creates the instance as a child object and passes edr on to Child_Fetch.
            ' A caller that loops over rows calls Read and then this method once per row.
            Return DataPortal.FetchChild(Of CleanseOrdersInfo)(edr)
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' Calling the base first keeps any rules it registers alongside the lock warning.
            MyBase.AddBusinessRules()
            With ValidationRules
                ' The rule is attached to OrderNumber, so the lock warning appears against that
                ' column.
                .AddRule(AddressOf WarnOnLock, _OrderNumberProperty)
            End With
        End Sub

        ''' <summary>
        ''' Returns False for a locked order, which records a Warning-severity broken rule. Because
        ''' it is a warning, it does not make the object invalid. The description and severity are
        ''' set on every run, but they only show when the rule fails.
        ''' </summary>
        Private Shared Function WarnOnLock(ByVal target As CleanseOrdersInfo, e As Csla.Validation.RuleArgs) As Boolean
            e.Description = "Record is locked"
            e.Severity = Csla.Validation.RuleSeverity.Warning
            ' Worked cases: with SalesOrderLocked True this returns False, so the "Record is
            ' locked" warning is recorded against OrderNumber. With SalesOrderLocked False it
            ' returns True and no warning is listed.
            Return (Not target.SalesOrderLocked)
        End Function

        ''' <summary>
        ''' The comparison is an exact, case-sensitive match on the property name. Only Include is
        ''' ever refused here, and only while SalesOrderLocked is True. The other properties have no
        ''' setters, so they never reach this check through SetProperty.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Refusing writes to Include keeps a locked order from being ticked through
            ' SetProperty. LoadProperty skips this check, which is why Child_Fetch can still set
            ' Include.
            If propertyName.Equals(_IncludeProperty.Name) AndAlso SalesOrderLocked Then
                ' For a locked row, Include therefore stays at the False value that Child_Fetch
                ' loaded.
                Return False
            Else
                ' For unlocked rows and for every other property name, the decision is left to the
                ' base class's own write check.
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The column names must match the result set of [DR].[getOrdersToCleanse]. LastModifiedOn
        ''' and LastModifiedBy feed ModifiedOn and ModifiedBy.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' LoadProperty does not mark the object dirty and does not run rules. A freshly
            ' fetched row is therefore unchanged until Include is written through its setter.
            With edr
                ' The Id is the SalesOrderId, so rows in the list are identified by sales order
                ' rather than by account.
                LoadProperty(_IdProperty, .GetInteger("SalesOrderId"))
                LoadProperty(_AccountNumberProperty, .GetString("Code"))
                LoadProperty(_AccountNameProperty, .GetString("Name"))
                LoadProperty(_OrderNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_OrderStatusProperty, .GetString("OrderStatus"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_ModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_ModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_GroupProperty, .GetInteger("GroupId"))
                LoadProperty(_IndustryProperty, .GetInteger("IndustryId"))
                LoadProperty(_TerritoryProperty, .GetInteger("TerritoryId"))
                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                ' SalesOrderLocked is loaded before Include, so the lock state is in place before
                ' any later code asks CanWriteProperty about Include.
                LoadProperty(_SalesOrderLockedProperty, .GetBoolean("SalesOrderLocked"))
                ' Reads the same column again, so Include always loads as Not SalesOrderLocked.
                ' Locked orders start unticked and unlocked orders start ticked.
                If .GetBoolean("SalesOrderLocked") Then
                    ' Example: a row whose SalesOrderLocked column is 1 gets Include False and the
                    ' lock warning. Its Include can then never be set to True through the setter.
                    LoadProperty(_IncludeProperty, False)
                Else
                    LoadProperty(_IncludeProperty, True)
                End If
            End With
            ' Required because LoadProperty does not run rules. Without this call, the lock
            ' warning would not appear until OrderNumber changed.
            ValidationRules.CheckRules()
        End Sub

    End Class
End Namespace
