' Backs a wizard that changes one chosen field across many general ledger accounts at once.
' DataPortal_Create seeds the list of editable fields, the filter list and every filter value. The
' user then picks a field and a value and sets filters, and BuildSourceList fetches the matching
' accounts. Any property change other than the source list itself throws that result away, so the
' list always reflects the current choices. Validation rules tie the value to the chosen field,
' and the lock identity is the same for every instance.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Framework
Imports Calvefen.Vision.Platform.Framework.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.MassUpdate
    ''' <summary>
    ''' Every property change funnels through OnPropertyChanged, which resets dependent state. A
    ''' stale account list can therefore never sit beside edited filters.
    ''' </summary>
    <Serializable()> _
    Public Class AccountMassUpdateWizard
        Inherits MassUpdateWizardBase(Of AccountMassUpdateWizard)
        Implements ILockableObject

#Region " Properties "

        ''' <summary>
        ''' Shared by all instances and loaded lazily by ValidFilter on first use. The shown code
        ''' assigns it only while it is Nothing, so it keeps whatever segment activity it read the
        ''' first time.
        ''' </summary>
        Private Shared _segmentOptions As SegmentOptionInfoList = Nothing

#Region "Overrides"
        Public Overrides ReadOnly Property IdFieldName() As String
            Get
                Return "AccountId"
            End Get
        End Property
        ''' <summary>
        ''' Returned already schema-qualified and bracket-quoted, in SQL Server identifier form,
        ''' rather than as a bare table name.
        ''' </summary>
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "[gl].[Account]"
            End Get
        End Property
        Public Overrides ReadOnly Property LastModifiedOnFieldName() As String
            Get
                Return "LastModifiedOn"
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedByFieldName() As String
            Get
                Return "LastModifiedBy"
            End Get
        End Property
#End Region

#Region "Segment 1 Filter"
        ''' <summary>
        ''' Each segment filter starts as "-2" from DataPortal_Create. ValidFilter checks it only
        ''' while the matching segment level is active.
        ''' </summary>
        Private Shared ReadOnly _Segment1FilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1Filter)

        Public Property Segment1Filter() As String
            Get
                Return GetProperty(_Segment1FilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1FilterProperty, value)
            End Set
        End Property
#End Region
#Region "Segment 2 Filter"
        Private Shared ReadOnly _Segment2FilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2Filter)

        Public Property Segment2Filter() As String
            Get
                Return GetProperty(_Segment2FilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2FilterProperty, value)
            End Set
        End Property
#End Region
#Region "Segment 3 Filter"
        Private Shared ReadOnly _Segment3FilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3Filter)

        Public Property Segment3Filter() As String
            Get
                Return GetProperty(_Segment3FilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3FilterProperty, value)
            End Set
        End Property
#End Region
#Region "Segment 4 Filter"
        Private Shared ReadOnly _Segment4FilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4Filter)

        Public Property Segment4Filter() As String
            Get
                Return GetProperty(_Segment4FilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4FilterProperty, value)
            End Set
        End Property
#End Region
#Region "Segment 5 Filter"
        Private Shared ReadOnly _Segment5FilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5Filter)

        Public Property Segment5Filter() As String
            Get
                Return GetProperty(_Segment5FilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5FilterProperty, value)
            End Set
        End Property
#End Region
#Region "SortCode Filter"
        ''' <summary>
        ''' Unlike the segment filters, this filter and TaxCodeFilter fall into ValidFilter's Case
        ''' Else, so they are always checked.
        ''' </summary>
        Private Shared ReadOnly _SortCodeFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeFilter)

        Public Property SortCodeFilter() As String
            Get
                Return GetProperty(_SortCodeFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeFilterProperty, value)
            End Set
        End Property
#End Region
#Region "TaxCode Filter"
        Private Shared ReadOnly _TaxCodeFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeFilter)

        Public Property TaxCodeFilter() As String
            Get
                Return GetProperty(_TaxCodeFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxCodeFilterProperty, value)
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Has no validation rule and is not seeded in DataPortal_Create. It is still passed to
        ''' AccountSourceDetailList.GetList by BuildSourceList.
        ''' </summary>
        Private Shared ReadOnly _AccountTypeFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypeFilter)
        Public Property AccountTypeFilter() As String
            Get
                Return GetProperty(_AccountTypeFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountTypeFilterProperty, value)
            End Set
        End Property
#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Added before Required with the same priority, so a "0" lookup value is turned into
            ' Nothing before Required sees it.
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ConvertZeroToNull, _ValueToChangeProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf Required, _ValueToChangeProperty, 10)
            ' Changing PropertyToChange re-runs the ValueToChange rules, so Required judges the
            ' value against the newly chosen field.
            ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToChangeProperty)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _Segment1FilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _Segment2FilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _Segment3FilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _Segment4FilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _Segment5FilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _SortCodeFilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidFilter, _TaxCodeFilterProperty, 10)
            ValidationRules.AddRule(Of AccountMassUpdateWizard)(AddressOf ValidSourceList, _FilterListProperty, 10)
        End Sub

        ''' <summary>
        ''' Treats "0" as "no value" for the three lookup fields only, and never breaks. For
        ''' example, with TaxCodeId and a value of 0, ValueToChange becomes Nothing. With
        ''' AllowJournal and 0, it is left alone.
        ''' </summary>
        Private Shared Function ConvertZeroToNull(ByVal target As AccountMassUpdateWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Assumes PropertyToChange is set. DataPortal_Create guarantees this by loading the
            ' first entry of the property list.
            If (target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") OrElse target.PropertyToChange.Equals("TaxCodeId")) AndAlso target.ValueToChange IsNot Nothing Then
                If target.ValueToChange.ToString.Equals("0") Then
                    target.ValueToChange = Nothing
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' The lookup fields are exempt because they may legitimately be cleared to Nothing. Every
        ''' other field fails on Nothing, an empty string or "0". A check-edit field set to False
        ''' gives "False" from ToString, so it passes. The message uses the friendly form of the
        ''' field name.
        ''' </summary>
        Private Shared Function Required(ByVal target As AccountMassUpdateWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.PropertyToChange.Equals("TaxCodeId") OrElse target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") Then
                Return True
            End If
            If target.ValueToChange Is Nothing OrElse String.IsNullOrEmpty(target.ValueToChange.ToString) OrElse target.ValueToChange.ToString.Equals("0") Then
                e.Description = String.Format("The {0} field is required.", target.PropertyToChange.ToFriendlyName)
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' One rule serves all seven filter properties, telling them apart by e.PropertyName. Each
        ''' segment filter is mapped to its priority level, and an inactive segment is never
        ''' reported. An active filter fails only when its current value reads back as an empty
        ''' string.
        ''' </summary>
        Private Shared Function ValidFilter(ByVal target As AccountMassUpdateWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Loads the segment options on the first rule check of the first instance. Later
            ' checks, in this or any other wizard, reuse the same list.
            If _segmentOptions Is Nothing Then _segmentOptions = CalvefenReadOnlyListBase(Of SegmentOptionInfoList, SegmentOptionInfo).GetList
            Dim IsActive As Boolean
            Select Case e.PropertyName
                Case _Segment1FilterProperty.Name
                    IsActive = _segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level1).Active
                Case _Segment2FilterProperty.Name
                    IsActive = _segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Active
                Case _Segment3FilterProperty.Name
                    IsActive = _segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Active
                Case _Segment4FilterProperty.Name
                    IsActive = _segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Active
                Case _Segment5FilterProperty.Name
                    IsActive = _segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Active
                ' SortCodeFilter and TaxCodeFilter land here and are therefore always treated as
                ' active.
                Case Else
                    IsActive = True
            End Select
            ' Reads the filter by name through reflection, so the Select Case names must match the
            ' registered property names. Example: an active Segment2Filter of "" fails with the
            ' message below, while the seeded "-2" passes because it is not empty.
            If IsActive AndAlso String.IsNullOrEmpty(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing).ToString) Then
                e.Description = "At least 1 item must be selected."
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Keeping this private forces callers through NewMassUpdateWizard and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Uses LoadProperty throughout, so setup triggers no rules and no change handling in
        ''' OnPropertyChanged. MyBase.DataPortal_Create is called only after every property is in
        ''' place.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            Dim propertyList As AccountPropertyDetailList = AccountPropertyDetailList.GetList()

            LoadPropertyConvert(Of IExtendedBindingList, AccountPropertyDetailList)(_PropertyToChangeListProperty, propertyList)
            ' Given the order in Child_Fetch, the default field is TaxCodeId. Reordering that list
            ' changes the wizard's starting field.
            LoadProperty(Of String)(_PropertyToChangeProperty, propertyList(0).FieldName)
            LoadProperty(Of Object)(_ValueToChangeProperty, Nothing)

            LoadProperty(Of IExtendedBindingList)(_FilterListProperty, AccountFilterDetailList.GetList)
            ' The account list starts empty and exists only after BuildSourceList is called.
            LoadProperty(Of IExtendedBindingList)(_SourceListProperty, Nothing)
            LoadProperty(Of String)(_Segment1FilterProperty, "-2")
            LoadProperty(Of String)(_Segment2FilterProperty, "-2")
            LoadProperty(Of String)(_Segment3FilterProperty, "-2")
            LoadProperty(Of String)(_Segment4FilterProperty, "-2")
            LoadProperty(Of String)(_Segment5FilterProperty, "-2")
            LoadProperty(Of String)(_SortCodeFilterProperty, "-2")
            LoadProperty(Of String)(_TaxCodeFilterProperty, "-2")
            MyBase.DataPortal_Create()
        End Sub
        ''' <summary>
        ''' The SourceList exclusion matters because setting SourceList raises this method again.
        ''' Without it, clearing the list would recurse. Example: editing Segment1Filter clears
        ''' SourceList, so BuildSourceList must be run again.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            ' A new target field makes the old value meaningless, so the value is cleared. That
            ' clear raises this method for ValueToChange, which also empties the source list.
            If propertyName.Equals(_PropertyToChangeProperty.Name) Then SetProperty(_ValueToChangeProperty, Nothing)
            If Not propertyName.Equals(_SourceListProperty.Name) Then
                SetProperty(Of IExtendedBindingList)(_SourceListProperty, Nothing)
            End If
        End Sub
        ''' <summary>
        ''' Edits inside the account list, such as selecting rows, are reported as a SourceList
        ''' change. That name is excluded in OnPropertyChanged, so they refresh notification without
        ''' discarding the list.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is AccountSourceDetailList OrElse TypeOf e.ChildObject Is AccountSourceDetail Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If
        End Sub
        ''' <summary>
        ''' Passes the eight filters positionally, and the order must match
        ''' AccountSourceDetailList.GetList. Because it sets SourceList itself, OnPropertyChanged
        ''' leaves the new list in place.
        ''' </summary>
        Public Overrides Sub BuildSourceList()
            SetProperty(_SourceListProperty, AccountSourceDetailList.GetList(Segment1Filter, Segment2Filter, Segment3Filter, Segment4Filter, Segment5Filter, SortCodeFilter, TaxCodeFilter, AccountTypeFilter))
        End Sub

#End Region

#Region "Shared Factory Methods"

        ''' <summary>
        ''' Creates a new mass update wizard
        ''' </summary>
        ''' <returns>Created Account Mass update wizard object</returns>
        Public Shared Function NewMassUpdateWizard() As AccountMassUpdateWizard
            ' Runs DataPortal_Create to produce a fully seeded wizard.
            Return DataPortal.Create(Of AccountMassUpdateWizard)()
        End Function

#End Region


#Region "Locking"

        Private ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                Return "Account Mass Update Wizard"
            End Get
        End Property

        Private ReadOnly Property Identifier() As Integer Implements ILockableObject.Id
            Get
                Return 1 ' we only need to cater for one Account mass update wizard at a time.
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' A fixed, code-built list of the account fields the wizard may change. No data access is
    ''' involved.
    ''' </summary>
    <Serializable()> _
    Public Class AccountPropertyDetailList
        Inherits ReadOnlyListBase(Of AccountPropertyDetailList, PropertyDetail)

        Public Shared Function GetList() As AccountPropertyDetailList
            ' FetchChild runs Child_Fetch below.
            Return DataPortal.FetchChild(Of AccountPropertyDetailList)()
        End Function

        ''' <summary>
        ''' Lifts read-only mode and list-change events only while adding, then restores both so the
        ''' finished list cannot be edited. The first entry becomes the wizard's default field.
        ''' </summary>
        Private Sub Child_Fetch()

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' The field names here must match those tested in ConvertZeroToNull and Required. The
            ' third argument names the editor control type, and the sort code entry also carries
            ' SortCodeFilterType.Account.
            Me.Add(PropertyDetail.GetObject("TaxCodeId", "Tax Code", "Calvefen.Vision.WinUI.Controls.TaxCodeLookupEdit"))
            Me.Add(PropertyDetail.GetObject("SortCodeId", "Sort Code", "Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit", SortCodeFilterType.Account))
            Me.Add(PropertyDetail.GetObject("AllowJournal", "Allow Journal", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AllowAutoPosting", "Allow Automatic Postings", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AllowPurchases", "Allow Purchases", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AllowSales", "Allow Sales", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AllowJobs", "Allow Jobs", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AllowService", "Allow Service", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("IsActive", "Active", "DevExpress.XtraEditors.CheckEdit"))

            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True
        End Sub

    End Class

End Namespace
