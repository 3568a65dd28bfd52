' A CSLA business object that gathers search criteria for general ledger accounts and loads the
' matching accounts into AccountsList. The criteria are five segment values, each with an "all"
' flag, plus a tax code and six usage flags. NewObject checks access and calls the data portal,
' and DataPortal_Create then sets the defaults and loads _SegmentOptions. The segment text
' properties and the SegmentValid rule both read _SegmentOptions, so they depend on that creation
' path having run. When a segment's "all" flag is true, CanWriteProperty blocks writes to that
' segment, the required check passes, and GetList sends -1 in place of the segment id.
Imports System.Security
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger


    <Serializable()> _
    Partial Public Class AccountWizard
        Inherits Core.CalvefenGeneralBusinessBase(Of AccountWizard)
        Implements Core.ILockableObject


        ''' <summary>
        ''' Id is a managed property with no public setter; its value is loaded from GetNextId in
        ''' DataPortal_Create.
        ''' </summary>
        Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the per-level segment options, which supply each level's Description and Required
        ''' flag. It is a plain field rather than a managed property and stays Nothing until
        ''' DataPortal_Create assigns it. Before that, calling GetItem on it in the text properties
        ''' or in SegmentValid would raise a NullReferenceException.
        ''' </summary>
        Friend _SegmentOptions As SegmentOptionInfoList


        ''' <summary>
        ''' Gives the display label for the level-1 segment from the options list; SegmentValid puts
        ''' it into its broken-rule message. Segment2Text to Segment5Text below follow the same
        ''' pattern for levels 2 to 5.
        ''' </summary>
        Public ReadOnly Property Segment1Text() As String
            Get
                Return _SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level1).Description
            End Get
        End Property

        Public ReadOnly Property Segment2Text() As String
            Get
                Return _SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Description
            End Get
        End Property

        Public ReadOnly Property Segment3Text() As String
            Get
                Return _SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Description
            End Get
        End Property

        Public ReadOnly Property Segment4Text() As String
            Get
                Return _SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Description
            End Get
        End Property

        Public ReadOnly Property Segment5Text() As String
            Get
                Return _SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Description
            End Get
        End Property

        ' Segment Values
        Shared ReadOnly _Segment1Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment1)
        ''' <summary>
        ''' Holds the chosen id for the level-1 segment. DataPortal_Create loads it as 0, and
        ''' SegmentValid treats any value below 1 as missing.
        ''' </summary>
        Public Property Segment1 As integer
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(value As integer)
                SetProperty(_Segment1Property, Value)
            End Set
        End Property

        ''' <summary>
        ''' When true, the level-1 segment means every value. GetList then sends -1 instead of
        ''' Segment1, CanWriteProperty refuses writes to Segment1, and the required check on
        ''' Segment1 passes.
        ''' </summary>
        Shared ReadOnly _AllSegment1Property As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllSegment1)
        Public Property AllSegment1() As Boolean
            Get
                Return GetProperty(_AllSegment1Property)
            End Get
            Set(value As Boolean)
                SetProperty(_AllSegment1Property, Value)
            End Set
        End Property

        Shared ReadOnly _Segment2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment2)
        Public Property Segment2 As integer
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(value As integer)
                SetProperty(_Segment2Property, Value)
            End Set
        End Property

        Shared ReadOnly _AllSegment2Property As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllSegment2)
        Public Property AllSegment2() As Boolean
            Get
                Return GetProperty(_AllSegment2Property)
            End Get
            Set(value As Boolean)
                SetProperty(_AllSegment2Property, Value)
            End Set
        End Property

        Shared ReadOnly _Segment3Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment3)
        Public Property Segment3 As integer
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(value As integer)
                SetProperty(_Segment3Property, Value)
            End Set
        End Property

        Shared ReadOnly _AllSegment3Property As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllSegment3)
        Public Property AllSegment3() As Boolean
            Get
                Return GetProperty(_AllSegment3Property)
            End Get
            Set(value As Boolean)
                SetProperty(_AllSegment3Property, Value)
            End Set
        End Property

        Shared ReadOnly _Segment4Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment4)
        Public Property Segment4 As integer
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(value As integer)
                SetProperty(_Segment4Property, Value)
            End Set
        End Property

        Shared ReadOnly _AllSegment4Property As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllSegment4)
        Public Property AllSegment4() As Boolean
            Get
                Return GetProperty(_AllSegment4Property)
            End Get
            Set(value As Boolean)
                SetProperty(_AllSegment4Property, Value)
            End Set
        End Property

        Shared ReadOnly _Segment5Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment5)
        Public Property Segment5 As integer
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(value As integer)
                SetProperty(_Segment5Property, Value)
            End Set
        End Property

        Shared ReadOnly _AllSegment5Property As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllSegment5)
        Public Property AllSegment5() As Boolean
            Get
                Return GetProperty(_AllSegment5Property)
            End Get
            Set(value As Boolean)
                SetProperty(_AllSegment5Property, Value)
            End Set
        End Property

        ''' <summary>
        ''' Passed unchanged to AccountWizardList.GetList. DataPortal_Create does not load it, so it
        ''' starts at the managed-property default.
        ''' </summary>
        Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public Property TaxCode As integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As integer)
                SetProperty(_TaxCodeProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' AllowJournals is the only usage flag that DataPortal_Create defaults to True; all five
        ''' others start False.
        ''' </summary>
        Shared ReadOnly _AllowJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJournals)
        Public Property AllowJournals() As Boolean
            Get
                Return GetProperty(_AllowJournalsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowJournalsProperty, Value)
            End Set
        End Property

        Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Public Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowSalesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The flags are passed to GetList in a different order from their declarations here:
        ''' AllowAutomaticPostings comes second and AllowService comes last. Check that call's
        ''' argument order before reordering or adding flags.
        ''' </summary>
        Shared ReadOnly _AllowAutomaticPostingsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowAutomaticPostings)
        Public Property AllowAutomaticPostings() As Boolean
            Get
                Return GetProperty(_AllowAutomaticPostingsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowAutomaticPostingsProperty, Value)
            End Set
        End Property

        Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowPurchasesProperty, Value)
            End Set
        End Property

        Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowJobsProperty, Value)
            End Set
        End Property

        Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowServiceProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Is replaced wholesale by each GetList call, so it always reflects the criteria as they
        ''' stood at the last call.
        ''' </summary>
        Shared ReadOnly _AccountsListProperty As PropertyInfo(Of AccountWizardList) = RegisterProperty(Of AccountWizardList)(Function(c) c.AccountsList)
        Public Property AccountsList As AccountWizardList
            Get
                Return GetProperty(_AccountsListProperty)
            End Get
            Set(value As AccountWizardList)
                SetProperty(_AccountsListProperty, Value)
            End Set
        End Property

#Region " Validation Rules "

        ''' <summary>
        ''' Attaches one shared rule to all five segment properties. It also links each "all" flag
        ''' to its segment so that the rule is rerun when the flag changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of AccountWizard)(AddressOf SegmentValid, _Segment1Property)
            ValidationRules.AddRule(Of AccountWizard)(AddressOf SegmentValid, _Segment2Property)
            ValidationRules.AddRule(Of AccountWizard)(AddressOf SegmentValid, _Segment3Property)
            ValidationRules.AddRule(Of AccountWizard)(AddressOf SegmentValid, _Segment4Property)
            ValidationRules.AddRule(Of AccountWizard)(AddressOf SegmentValid, _Segment5Property)

            ' Toggling AllSegment1 reruns the Segment1 rules, so a "requires a value" error shows
            ' or clears without Segment1 itself being edited. The next four lines do the same for
            ' levels 2 to 5.
            ValidationRules.AddDependentProperty(_AllSegment1Property, _Segment1Property)
            ValidationRules.AddDependentProperty(_AllSegment2Property, _Segment2Property)
            ValidationRules.AddDependentProperty(_AllSegment3Property, _Segment3Property)
            ValidationRules.AddDependentProperty(_AllSegment4Property, _Segment4Property)
            ValidationRules.AddDependentProperty(_AllSegment5Property, _Segment5Property)

        End Sub

        ''' <summary>
        ''' Selects a branch by e.PropertyName, so each call checks only the property being
        ''' validated; any other property name falls through to True. A branch fails only when that
        ''' level is Required, the value is below 1 and its "all" flag is False. For example, if
        ''' level 2 is required, Segment2 = 0 and AllSegment2 = False, the rule returns False.
        ''' Setting Segment2 = 3, or setting AllSegment2 = True, makes it return True.
        ''' </summary>
        Private Shared Function SegmentValid(ByVal target As AccountWizard, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If e.PropertyName.Equals(_Segment1Property.Name) AndAlso _
                target._SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level1).Required AndAlso _
                target.Segment1 < 1 AndAlso Not target.AllSegment1 Then

                ' The description becomes the broken-rule message and uses the level's label from
                ' _SegmentOptions, so the message follows the configured segment name.
                e.Description = $"The {target.Segment1Text} segment requires a value."
                Return False

            ElseIf e.PropertyName.Equals(_Segment2Property.Name) AndAlso _
                target._SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Required AndAlso _
                target.Segment2 < 1 AndAlso Not target.AllSegment2 Then

                e.Description = $"The {target.Segment2Text} segment requires a value."
                Return False

            ElseIf e.PropertyName.Equals(_Segment3Property.Name) AndAlso _
                target._SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Required AndAlso _
                target.Segment3 < 1 AndAlso Not target.AllSegment3 Then

                e.Description = $"The {target.Segment3Text} segment requires a value."
                Return False

            ElseIf e.PropertyName.Equals(_Segment4Property.Name) AndAlso _
                target._SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Required AndAlso _
                target.Segment4 < 1 AndAlso Not target.AllSegment4 Then

                e.Description = $"The {target.Segment4Text} segment requires a value."
                Return False

            ElseIf e.PropertyName.Equals(_Segment5Property.Name) AndAlso _
                target._SegmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Required AndAlso _
                target.Segment5 < 1 AndAlso Not target.AllSegment5 Then

                e.Description = $"The {target.Segment5Text} segment requires a value."
                Return False
            End If

            Return True

        End Function

#End Region
        ''' <summary>
        ''' Prevent updating of a value type SegmentId property 
        ''' if the Segment All property is set to true. 
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Matches the property name against each segment whose "all" flag is set; the And
            ' operands are plain booleans, so evaluating both has no side effects. Any other
            ' property, or a segment whose flag is off, falls through to the base class check.
            ' LoadProperty does not go through this check, which lets DataPortal_Create set
            ' segments regardless of the flags.
            If ((propertyName.Equals(_Segment1Property.Name) And AllSegment1) OrElse
              (propertyName.Equals(_Segment2Property.Name) And AllSegment2) OrElse
              (propertyName.Equals(_Segment3Property.Name) And AllSegment3) OrElse
              (propertyName.Equals(_Segment4Property.Name) And AllSegment4) OrElse
              (propertyName.Equals(_Segment5Property.Name) And AllSegment5)) Then

                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function


#Region " Constructors/Factory Methods "
        ''' <summary>
        ''' A private constructor, so instances come only through NewObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Throws SecurityException when CanAccess fails; the message names the "Edit" action.
        ''' Otherwise DataPortal.Create builds the object and runs DataPortal_Create.
        ''' </summary>
        Public Shared Function NewObject() As AccountWizard

            If Not CanAccess() Then _
                Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(AccountWizard).Name))

            Return DataPortal.Create(Of AccountWizard)()

        End Function

        Public Sub GetList()

            ' Handle retrieving all segment from the lookup if necessary
            Dim s1 as integer = If(AllSegment1, -1, Segment1)
            ' For example, AllSegment2 = True with Segment2 = 7 gives s2 = -1, while AllSegment2 =
            ' False with Segment2 = 7 gives 7. An unset segment whose flag is off is sent as 0.
            Dim s2 as integer = If(AllSegment2, -1, Segment2)
            Dim s3 as integer = If(AllSegment3, -1, Segment3)
            Dim s4 as integer = If(AllSegment4, -1, Segment4)
            Dim s5 as integer = If(AllSegment5, -1, Segment5)

            ' Assigning through the AccountsList setter uses SetProperty, so the change goes
            ' through the normal CSLA property-change path rather than LoadProperty.
            AccountsList = AccountWizardList.GetList(s1, s2, s3, s4, s5, TaxCode, AllowJournals, AllowAutomaticPostings, AllowSales, AllowPurchases, AllowJobs, AllowService)
        End Sub

        ''' <summary>
        ''' Uses LoadProperty throughout, so defaults are set without authorization checks or
        ''' per-property rule runs. The segments start at 0, every "all" flag starts False, and
        ''' AllowJournals is the only usage flag set to True.
        ''' </summary>
        Private Sub DataPortal_Create()

            ' Id has no setter, so this is where its value is assigned.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_AllSegment1Property, False)
            LoadProperty(_AllSegment2Property, False)
            LoadProperty(_AllSegment3Property, False)
            LoadProperty(_AllSegment4Property, False)
            LoadProperty(_AllSegment5Property, False)

            LoadProperty(_AllowJournalsProperty, True)
            LoadProperty(_AllowAutomaticPostingsProperty, False)
            LoadProperty(_AllowSalesProperty, False)
            LoadProperty(_AllowPurchasesProperty, False)
            LoadProperty(_AllowJobsProperty, False)
            LoadProperty(_AllowServiceProperty, False)

            LoadProperty(_Segment1Property, 0)
            LoadProperty(_Segment2Property, 0)
            LoadProperty(_Segment3Property, 0)
            LoadProperty(_Segment4Property, 0)
            LoadProperty(_Segment5Property, 0)

            ' this is the product options
            ' which tells the UI who must be filled in and the segment business value id
            _SegmentOptions = SegmentOptionInfoList.GetList()

            ' Runs after every field and _SegmentOptions have been loaded, so any work in the base
            ' class sees a fully initialised object.
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region "ILockableObject"

        ''' <summary>
        ''' A fixed description used when the object is identified for locking.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return "Account Wizard"
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                ' Every AccountWizard instance reports lock id 1, whatever its Id property holds,
                ' so all instances share one lock identity.
                Return 1
            End Get
        End Property

#End Region


    End Class

End Namespace
