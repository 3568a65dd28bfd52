' Holds the selection criteria for periodic billing, a transaction date and a numbering choice,
' together with the customer list those criteria produce. PeriodicBillWizard starts with default
' criteria and builds its SourceList through PeriodicBillWizardInfoList.GetList. It discards that
' list whenever any criterion changes, while edits inside the list are reported as a change to the
' list itself. PeriodicBillWizardInfo is one customer row from the list query, and its Include
' flag starts true and is its only editable value. Validation requires auto numbering to be
' enabled, and the wizard reports a fixed lock identity.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    <Serializable()> _
    Public Class PeriodicBillWizard
        Inherits CalvefenGeneralBusinessBase(Of PeriodicBillWizard)
        Implements ILockableObject


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overloaded Id Property
        ''' as we wont be overloading this.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' TransactionDate is a required property.
        ''' </summary>
        <Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Selects which numbering scheme the bills will use; DataPortal_Create picks a default
        ''' from the auto-number settings.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of PeriodicBillList.TransactionNumbering) = RegisterProperty(Of PeriodicBillList.TransactionNumbering)(Function(c) c.TransactionNumber)
        ''' <summary>
        ''' Transaction Number for Periodic Bills
        ''' </summary>
        <Required()> _
        Public Property TransactionNumber() As PeriodicBillList.TransactionNumbering
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(value As PeriodicBillList.TransactionNumbering)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

#Region " Criteria "

        ''' <summary>
        ''' Each criterion is a string passed unchanged to the stored procedure as a table parameter
        ''' by BuildPeriodicBillWizardList, and DataPortal_Create starts every one at "-2".
        ''' </summary>
        Private Shared ReadOnly _SchedulesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Schedules)
        ''' <summary>
        ''' Gets or sets the Schedules
        ''' </summary>
        <Required()> _
        Public Property Schedules() As String
            Get
                Return GetProperty(_SchedulesProperty)
            End Get
            Set(value As String)
                SetProperty(_SchedulesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        ''' <summary>
        ''' Gets or sets the customers
        ''' </summary>
        <Required()> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' Gets or sets the Groups
        ''' </summary>
        <Required()> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        '''  Gets or sets the SortCodes
        ''' </summary>
        <Required()> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        ''' <summary>
        ''' Gets or sets the Industries
        ''' </summary>
        <Required()> _
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        ''' <summary>
        ''' Gets or sets the Territories
        ''' </summary>
        <Required()> _
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stays Nothing until BuildPeriodicBillWizardList runs, and OnPropertyChanged resets it to
        ''' Nothing whenever any other property changes.
        ''' </summary>
        Private Shared ReadOnly _PeriodicBillWizardListProperty As PropertyInfo(Of PeriodicBillWizardInfoList) = RegisterProperty(Of PeriodicBillWizardInfoList)(Function(c) c.SourceList)
        ''' <summary>
        ''' Sourcelist from the periodic bill wizard.
        ''' </summary>
        Public ReadOnly Property SourceList() As PeriodicBillWizardInfoList
            Get
                Return GetProperty(_PeriodicBillWizardListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Any change except one to the list itself clears SourceList, so the list has to be
        ''' rebuilt against the new criteria. The name check also stops recursion: clearing the list
        ''' raises a change for the list property, which then passes through here without clearing
        ''' again.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            If Not propertyName.Equals(_PeriodicBillWizardListProperty.Name) Then
                SetProperty(_PeriodicBillWizardListProperty, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Changes inside the list, such as toggling Include on a row, are raised again as a change
        ''' to the list property. Because OnPropertyChanged ignores that name, the list survives its
        ''' own edits while change notification and rules still run for the wizard.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is PeriodicBillWizardInfoList OrElse TypeOf e.ChildObject Is PeriodicBillWizardInfo Then
                PropertyHasChanged(_PeriodicBillWizardListProperty.Name)
            End If
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Both common date rules attach to TransactionDate; the numbering rule never reads the
        ''' chosen TransactionNumber value and checks only the auto-number settings.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of PeriodicBillWizard)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of PeriodicBillWizard)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(Of PeriodicBillWizard)(AddressOf ValidTransactionNumbering, _TransactionNumberProperty)
        End Sub

        ''' <summary>
        ''' Passes when the auto generator is enabled for either PeriodicBillWizard or SalesInvoice;
        ''' otherwise it fails with an error-severity message, which leaves the wizard invalid.
        ''' </summary>
        Private Shared Function ValidTransactionNumbering(target As PeriodicBillWizard, e As Csla.Validation.RuleArgs) As Boolean
            If Common.TransactionAutoNumber.UseAutoGenerator(GetType(PeriodicBillWizard)) OrElse Common.TransactionAutoNumber.UseAutoGenerator(GetType(SalesInvoice)) Then
                Return True
            Else
                e.Description = "Please activate auto numbering for periodic billing"
                e.Severity = RuleSeverity.Error
                Return False
            End If
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Access is checked before anything is created, and a denied user gets a SecurityException
        ''' naming the Edit action. Creation runs DataPortal_Create below instead of reading stored
        ''' data.
        ''' </summary>
        Public Shared Function GetObject() As PeriodicBillWizard
            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(PeriodicBillWizard).Name))
            End If
            Return DataPortal.Create(Of PeriodicBillWizard)()
        End Function

        ''' <summary>
        ''' Overloaded Create statement to capture add event
        ''' as the object is new.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' With auto numbering on for periodic bills the default is
            ' AutomaticPeriodicBillNumbering; otherwise it falls back to
            ' AutomaticDocumentNumbering.
            If Common.TransactionAutoNumber.UseAutoGenerator(GetType(PeriodicBill)) Then
                LoadProperty(_TransactionNumberProperty, PeriodicBillList.TransactionNumbering.AutomaticPeriodicBillNumbering)
            Else
                LoadProperty(_TransactionNumberProperty, PeriodicBillList.TransactionNumbering.AutomaticDocumentNumbering)
            End If

            ' The transaction date defaults to the user's system date.
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            ' All six criteria start at the same "-2" value. LoadProperty sets them without
            ' raising property changes, so the defaults neither reach OnPropertyChanged nor reset
            ' the list.
            LoadProperty(_SchedulesProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Queries with the current criteria and replaces SourceList. SetProperty raises a change
        ''' only for the list property, which OnPropertyChanged leaves alone, so the fresh list is
        ''' kept.
        ''' </summary>
        Public Sub BuildPeriodicBillWizardList()
            SetProperty(_PeriodicBillWizardListProperty, PeriodicBillWizardInfoList.GetList(Me.TransactionDate, Me.Schedules, Me.Customers, Me.Groups, Me.SortCodes, Me.Industries, Me.Territories))
        End Sub

#End Region

#Region " Locking "

        ''' <summary>
        ''' Used to describe the lock on an object.
        ''' </summary>
        Private ReadOnly Property _Description() As String Implements ILockableObject.Description
            Get
                ' Fixed text reported as the lock's description.
                Return "Periodic Bill Processing"
            End Get
        End Property

        ''' <summary>
        ''' Returns a non used Id
        ''' </summary>
        Private ReadOnly Property _Id() As Integer Implements ILockableObject.Id
            Get
                ' Always 1, so every wizard instance reports the same lock identity.
                Return 1
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One customer row in the wizard list, filled once from the reader. Include is its only
    ''' registered property and the only one with a setter; the other values live in plain fields.
    ''' </summary>
    <Serializable()> _
    Public Class PeriodicBillWizardInfo
        Inherits CalvefenBusinessBase(Of PeriodicBillWizardInfo)
        Private _Id As Integer
        Private _accountNumber As String
        Private _accountName As String
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        Private _group As Integer
        Private _industry As Integer
        Private _territory As Integer
        Private _sortCode As Integer

        ''' <summary>
        ''' Overloaded identity associated with the customer
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Customer AccountNumber
        ''' </summary>
        Public ReadOnly Property AccountNumber() As String
            Get
                Return _accountNumber
            End Get
        End Property

        ''' <summary>
        ''' Customer AccountName
        ''' </summary>
        Public ReadOnly Property AccountName() As String
            Get
                Return _accountName
            End Get
        End Property

        ''' <summary>
        ''' Value Indicating if the
        ''' Customer should be included in the bill list.
        ''' </summary>
        Public Property Include() As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Group, industry, territory and sort code hold the ids read from the GroupId, IndustryId,
        ''' TerritoryId and SortCodeId columns.
        ''' </summary>
        Public ReadOnly Property Group() As Integer
            Get
                Return _group
            End Get
        End Property

        Public ReadOnly Property Industry() As Integer
            Get
                Return _industry
            End Get
        End Property

        Public ReadOnly Property Territory() As Integer
            Get
                Return _territory
            End Get
        End Property

        Public ReadOnly Property SortCode() As Integer
            Get
                Return _sortCode
            End Get
        End Property


#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' FetchChild creates the instance as a child object and calls Child_Fetch with the reader
        ''' on the current row.
        ''' </summary>
        Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As PeriodicBillWizardInfo
            Return DataPortal.FetchChild(Of PeriodicBillWizardInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("CustomerId")
                _accountNumber = .GetString("Code")
                _accountName = .GetString("Name")
                ' Every customer returned starts included, and LoadProperty sets the flag without
                ' marking the row changed.
                LoadProperty(_IncludeProperty, True)
                _group = .GetInteger("GroupId")
                _industry = .GetInteger("IndustryId")
                _territory = .GetInteger("TerritoryId")
                _sortCode = .GetInteger("SortCodeId")
            End With
        End Sub

#End Region

    End Class

End Namespace
