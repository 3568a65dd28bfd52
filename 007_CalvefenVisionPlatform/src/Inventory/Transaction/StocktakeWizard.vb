' A CSLA editable object collects the criteria for a new stocktake, loads candidate product lines
' and, when saved, turns the ticked lines into a Stocktake. DataPortal_Create fills in defaults,
' PopulateProductList loads lines for the current criteria, StocktakeObjectIsValid reports whether
' any line is ticked, and DataPortal_Insert passes the ticked line ids and criteria to
' Stocktake.NewObject and saves it. BatchNumberList is refetched from CountedOn on every read, and
' both the StartBatchNo rule and its write permission use it. IsAutomatic controls StocktakeNumber
' through a rule and through CanWriteProperty. ProductLines must be populated before saving,
' because the insert reads it.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Dependencies
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules


Namespace Inventory.Transaction
    ''' <summary>
    ''' Instances come only from GetObject through the data portal, because the constructor is
    ''' private.
    ''' </summary>
    <Serializable()> Public Class StocktakeWizard : Inherits CalvefenBusinessBase(Of StocktakeWizard)

#Region "Business Methods"

#Region "Properties"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StocktakeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StocktakeNumber)
        <Required()> <StringLength(25)> Public Property StocktakeNumber() As String
            Get
                Return GetProperty(_StocktakeNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StocktakeNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <StringLength(50)> Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CountedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CountedOn)
        <Required()> Public Property CountedOn() As Date
            Get
                Return GetProperty(_CountedOnProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_CountedOnProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartBatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartBatchNo)
        Public Property StartBatchNo() As Integer
            Get
                Return GetProperty(_StartBatchNoProperty)
            End Get
            Set(ByVal value As Integer)
                ' SetProperty runs the authorization, change notification and rule checks, so
                ' ValidateBatchNumber runs when this value is assigned.
                SetProperty(_StartBatchNoProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Product)
        <ReportRequired()> Public Property Product() As String
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroup)
        <ReportRequired()> Public Property ProductGroup() As String
            Get
                Return GetProperty(_ProductGroupProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductGroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        <ReportRequired()> Public Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        <Required()> Public Property LocationId() As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LocationIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostingMethod)
        <ReportRequired()> Public Property CostingMethod() As String
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostingMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeLotProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeLot)
        Public Property IncludeLot() As Boolean
            Get
                Return GetProperty(_IncludeLotProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeLotProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSerialProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSerial)
        Public Property IncludeSerial() As Boolean
            Get
                Return GetProperty(_IncludeSerialProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSerialProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This has no setter; only PopulateProductList assigns the list.
        ''' </summary>
        Protected Shared ReadOnly _ProductLinesProperty As PropertyInfo(Of StocktakeWizardLineList) = RegisterProperty(Of StocktakeWizardLineList)(Function(c) c.ProductLines)
        Public ReadOnly Property ProductLines() As StocktakeWizardLineList
            Get
                Return ReadProperty(_ProductLinesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProductLinesTickedProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductLinesTicked)
        Public ReadOnly Property ProductLinesTicked() As Integer
            Get
                If ProductLines Is Nothing Then Return 0
                ' This counts the lines whose Include flag is set, so 10 loaded lines with 3
                ' ticked gives 3; with no list loaded it returns 0.
                Return (From obj As StocktakeWizardLine In ProductLines Where obj.Include = True).Count
            End Get
        End Property

        Public ReadOnly Property ProductLinesTotalCount() As Integer
            Get
                If ProductLines Is Nothing Then Return 0
                Return ProductLines.Count
            End Get
        End Property

        Private Shared ReadOnly _BatchNumberListProperty As PropertyInfo(Of BatchNumberInfoList) = RegisterProperty(Of BatchNumberInfoList)(Function(c) c.BatchNumberList)
        Public ReadOnly Property BatchNumberList() As BatchNumberInfoList
            Get
                ' The getter reloads the list from GetList(CountedOn) on each read, so the batches
                ' always match the current CountedOn rather than the date at creation.
                LoadProperty(_BatchNumberListProperty, BatchNumberInfoList.GetList(CountedOn))
                Return GetProperty(_BatchNumberListProperty)
            End Get
        End Property

        Protected Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
        Public Property IsAutomatic() As Boolean
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property

        Public Overridable ReadOnly Property UseAutomaticNumbering() As Boolean
            Get
                ' This reports whether automatic number generation is enabled for the Stocktake
                ' type; IsAutomatic may only be written when it is.
                Return TransactionAutoNumber.UseAutoGenerator(GetType(Stocktake))
            End Get
        End Property

        Public Sub PopulateProductList()
            ' The list is replaced, not merged, so call this again after any criteria change;
            ' lines ticked in the old list are lost.
            SetProperty(_ProductLinesProperty, StocktakeWizardLineList.GetList(Product, ProductGroup, SortCode, CostingMethod, IncludeInactive, IncludeLot, IncludeSerial, LocationId))
        End Sub

        Public Function StocktakeObjectIsValid() As Boolean

            ' A wizard with lines loaded but none ticked, such as 0 of 5, is not ready to convert.
            If ProductLinesTicked < 1 Then
                Return False

            End If

            Return True

        End Function

#End Region

#Region "Authorisation"


        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' StartBatchNo is writable only when the CountedOn date has more than one batch; with
            ' one or none it keeps the default set in DataPortal_Create. This check returns before
            ' the base permission is consulted.
            If propertyName.Equals(_StartBatchNoProperty.Name) Then

                If BatchNumberList.Count > 1 Then
                    Return True

                Else
                    Return False

                End If

            End If

            If propertyName.Equals(_StocktakeNumberProperty.Name) Then

                ' While numbering is automatic, the number holds the placeholder text and the user
                ' cannot type over it.
                If IsAutomatic Then
                    Return False
                End If

            End If

            If propertyName.Equals(_IsAutomaticProperty.Name) Then
                ' When the Stocktake type has automatic numbering disabled, the flag cannot be
                ' turned on.
                If Not UseAutomaticNumbering Then
                    Return False
                End If
            End If

            ' All other properties, and StocktakeNumber when not automatic, fall through to the
            ' base permission check.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Add any additional business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' add additional business rules
            With ValidationRules

                .AddRule(AddressOf ValidateBatchNumber, _StartBatchNoProperty)
                ' The arguments give the table, number column and key column that the rule uses to
                ' look up StocktakeNumber values.
                .AddRule(Of NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_StocktakeNumberProperty, "[ic].[Stocktake]", "StocktakeNumber", "StocktakeId", Nothing))
                ' IsAutomaticUpdated is attached to IsAutomatic because flipping the flag must
                ' rewrite StocktakeNumber.
                .AddRule(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
            End With


        End Sub

        Private Shared Function ValidateBatchNumber(ByVal target As StocktakeWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' StartBatchNo must match a batch Id for the current CountedOn; for example, start
            ' batch 7 with only batches 3 and 4 on a new date finds nothing and the rule fails.
            Dim batch = (From c As BatchNumberInfo In target.BatchNumberList _
                        Where c.Id.Equals(target.StartBatchNo)).FirstOrDefault()

            If batch Is Nothing Then
                e.Description = "Batch number not found for the 'date counted' value."
                Return False

            Else
                Return True

            End If


        End Function

        Private Shared Function IsAutomaticUpdated(ByVal target As StocktakeWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The rewrite happens only while RuleState converts to False and only for new objects,
            ' so a saved stocktake keeps its number.
            If Not CBool(target.RuleState) Then

                If target.IsNew Then


                    If target.IsAutomatic Then
                        ' LoadProperty bypasses CanWriteProperty and the rules, so the placeholder
                        ' can be written even though StocktakeNumber is locked while automatic.
                        target.LoadProperty(_StocktakeNumberProperty, TransactionAutoNumber.GetDefaultText())

                    Else
                        ' The field is cleared only if it still holds the placeholder, so the user
                        ' must then enter a real number.
                        If target.StocktakeNumber.Equals(TransactionAutoNumber.GetDefaultText()) Then
                            target.LoadProperty(_StocktakeNumberProperty, "")
                        End If
                    End If
                    ' Because LoadProperty skipped rule checks, the number's Required and
                    ' duplicate rules are rerun here against the new value.
                    target.CheckRules(ValidationRuleState.PropertyHasChanged, _StocktakeNumberProperty)
                End If

            End If

            ' This rule exists only for its side effect and never reports a broken rule.
            Return True

        End Function

#End Region

#End Region

#Region "Constructors"

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Callers must pass CanAccess first, otherwise a SecurityException is thrown before the
        ''' data portal is reached.
        ''' </summary>
        Friend Shared Function GetObject() As StocktakeWizard

            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(StocktakeWizard).Name))
            End If

            Return DataPortal.Create(Of StocktakeWizard)()

        End Function

        ''' <summary>
        ''' Load defaults for the stocktake wizard
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())

            ' Without automatic numbering, StocktakeNumber stays unset and IsAutomatic keeps its
            ' default of False.
            If UseAutomaticNumbering Then
                LoadProperty(_StocktakeNumberProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' CountedOn must be loaded before the batch list, because that list is fetched by this
            ' date.
            LoadProperty(_CountedOnProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_BatchNumberListProperty, BatchNumberInfoList.GetList(CountedOn))
            ' The default start batch is the highest batch Id for the date; batches 3, 5 and 9
            ' give 9. Max over an empty list raises InvalidOperationException, so creation needs
            ' at least one batch on that date.
            LoadProperty(_StartBatchNoProperty, (From obj As BatchNumberInfo In BatchNumberList).Max(Function(obj) obj.Id))
            ' Product, ProductGroup, SortCode and CostingMethod all start with the same "-2"
            ' value, which PopulateProductList later passes to GetList.
            LoadProperty(_ProductProperty, "-2")
            LoadProperty(_ProductGroupProperty, "-2")
            LoadProperty(_SortCodeProperty, "-2")
            ' The first entry in the location lookup list becomes the default location.
            LoadProperty(_LocationIdProperty, (From ll As LocationLookupInfo In LocationLookupinfoList.GetList()).FirstOrDefault()?.Id)
            LoadProperty(_CostingMethodProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            ' By default, inactive products are left out and lot and serial products are included.
            LoadProperty(_IncludeLotProperty, True)
            LoadProperty(_IncludeSerialProperty, True)
            ' This runs every rule once, because none of the LoadProperty calls above triggered
            ' validation.
            CheckRules()

        End Sub

        Protected Overrides Sub DataPortal_Insert()

            'Perform the conversion
            Dim LineIds As New List(Of Integer)()
            ' Only the Id values of ticked lines are carried over; the wizard lines themselves are
            ' not saved.
            LineIds.AddRange((From obj As StocktakeWizardLine In ProductLines _
                              Where obj.Include = True _
                              Select obj.Id))

            ' CountedOn fills both date parameters of NewObject, and Save persists the new
            ' Stocktake, so the wizard's insert is the creation of that stocktake.
            Call Stocktake.NewObject(StocktakeNumber, CountedOn, CountedOn, Description, LineIds, Product, ProductGroup, SortCode, LocationId, StartBatchNo, IncludeInactive, _
                                     CostingMethod, IncludeLot, IncludeSerial, IsAutomatic).Save()

        End Sub

#End Region

    End Class

End Namespace
