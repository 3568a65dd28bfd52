Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security

Namespace GeneralLedger

    ''' <summary>
    ''' Has only a private constructor, so callers obtain an instance through GetObject; every value
    ''' lives in a CSLA managed property registered below.
    ''' </summary>
    <Serializable()> Public Class AccountSettings
        Inherits CalvefenGeneralBusinessBase(Of AccountSettings)

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' The settings form a single row with no key, so the identity is a fixed -1;
                ' DataPortal_Update passes this same value to the application log.
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' The pattern on the property is a character class of comma, hyphen, space, slash and
        ''' greater-than; an empty or Nothing separator is stored as NULL by DataPortal_Update.
        ''' </summary>
        Private Shared ReadOnly _SegmentSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SegmentSeparator)
        ''' <summary>
        ''' Gets and sets the SegmentSeparator value
        ''' </summary>
        ''' <value>String serving as seperator between segments</value>
        <RegularExpression("[,\- \/> ]")>
        Public Property SegmentSeparator() As String
            Get
                Return GetProperty(_SegmentSeparatorProperty)
            End Get
            Set(value As String)
                ' SetProperty consults CanWriteProperty below before storing, and a stored change
                ' runs the rules registered for this property in AddBusinessRules; every setter in
                ' this class follows the same path.
                SetProperty(_SegmentSeparatorProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' CanWriteProperty refuses this description in every case, so through the setter it cannot
        ''' change; its value comes from DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _Segment1DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1Description)
        ''' <summary>
        ''' Gets and sets the Segment1Description value
        ''' </summary>
        ''' <value>The description of segment with priority level 1</value>
        <Required(), StringLength(25)>
        Public Property Segment1Description() As String
            Get
                Return GetProperty(_Segment1DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment1DescriptionProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Segment 1's mask allows 20 characters while masks 2 to 5 allow 10. MaskRequired makes it
        ''' mandatory while Segment1InUse is True, and CanWriteProperty allows edits only while
        ''' gl.Segment holds no rows for level 1.
        ''' </summary>
        Private Shared ReadOnly _Segment1MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1Mask)
        ''' <summary>
        ''' Gets and sets the Segment1Mask value
        ''' </summary>
        ''' <value>The segment mask for segment with priority level 1</value>
        <StringLength(20)>
        Public Property Segment1Mask() As String
            Get
                Return GetProperty(_Segment1MaskProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment1MaskProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _Segment1InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment1InUse)
        ''' <summary>
        ''' Has no setter and no case in CanWriteProperty; its value is set only by
        ''' DataPortal_Fetch, from a non-empty Segment1Mask.
        ''' </summary>
        Public ReadOnly Property Segment1InUse As Boolean
            Get
                Return GetProperty(_Segment1InUseProperty)
            End Get
        End Property

        Private Shared ReadOnly _Segment1RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment1Required)
        ''' <summary>
        ''' Read-only here, and CanWriteProperty also refuses it, so its value always comes from the
        ''' fetched row.
        ''' </summary>
        Public ReadOnly Property Segment1Required As Boolean
            Get
                Return GetProperty(_Segment1RequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _Segment1SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment1SortOrder)
        ''' <summary>
        ''' Unlike levels 2 to 5, CanWriteProperty has no case for this sort order, so its write
        ''' access is decided by the base class.
        ''' </summary>
        Public Property Segment1SortOrder As Integer
            Get
                Return GetProperty(_Segment1SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_Segment1SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while Segment2InUse is True, with no database check; descriptions 3 to 5
        ''' follow the same pattern at their own level.
        ''' </summary>
        Private Shared ReadOnly _Segment2DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2Description)
        ''' <summary>
        ''' Gets and sets the Segment2Description value
        ''' </summary>
        ''' <value>The description of segment with priority level 2</value>
        <Required(), StringLength(25)>
        Public Property Segment2Description() As String
            Get
                Return GetProperty(_Segment2DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment2DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while Segment2InUse is True and gl.Segment holds no rows for level 2;
        ''' masks 3 to 5 follow the same pattern at their own level.
        ''' </summary>
        Private Shared ReadOnly _Segment2MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2Mask)
        ''' <summary>
        ''' Gets and sets the Segment2Mask value
        ''' </summary>
        ''' <value>The segment mask for segment with priority level 2</value>
        <StringLength(10)>
        Public Property Segment2Mask() As String
            Get
                Return GetProperty(_Segment2MaskProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment2MaskProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment2InUse)
        ''' <summary>
        ''' Can be switched only while segment 1 is in use and segment 3 is not. Setting it False
        ''' makes PropertyChangesOnInUse clear the mask and required flag, and UpdateSortOrder reset
        ''' the sort order to 2.
        ''' </summary>
        Public Property Segment2InUse As Boolean
            Get
                Return GetProperty(_Segment2InUseProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment2InUseProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment2Required)
        ''' <summary>
        ''' Writable only when every gl.Account row holds a value in the column for level 2 (see
        ''' CanChangeSegmentStructure); setting it True makes PropertyChangesOnRequired switch
        ''' Segment2InUse on.
        ''' </summary>
        Public Property Segment2Required As Boolean
            Get
                Return GetProperty(_Segment2RequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment2RequiredProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment2SortOrder)
        ''' <summary>
        ''' ValidateSortOrder caps it at the highest in-use level, and PreventDuplicateSortOrder
        ''' rejects a value equal to any other segment's sort order.
        ''' </summary>
        Public Property Segment2SortOrder As Integer
            Get
                Return GetProperty(_Segment2SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_Segment2SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3Description)
        ''' <summary>
        ''' Gets and sets the Segment3Description value
        ''' </summary>
        ''' <value>The description of segment with priority level 3</value>
        <Required(), StringLength(25)>
        Public Property Segment3Description() As String
            Get
                Return GetProperty(_Segment3DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment3DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3Mask)
        ''' <summary>
        ''' Gets and sets the Segment3Mask value
        ''' </summary>
        ''' <value>The segment mask for segment with priority level 3</value>
        <StringLength(10)>
        Public Property Segment3Mask() As String
            Get
                Return GetProperty(_Segment3MaskProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment3MaskProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment3InUse)
        ''' <summary>
        ''' Can be switched only while segment 2 is in use and segment 4 is not, and only while
        ''' gl.Segment holds no rows for level 3.
        ''' </summary>
        Public Property Segment3InUse As Boolean
            Get
                Return GetProperty(_Segment3InUseProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment3InUseProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment3Required)
        Public Property Segment3Required As Boolean
            Get
                Return GetProperty(_Segment3RequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment3RequiredProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment3SortOrder)
        Public Property Segment3SortOrder As Integer
            Get
                Return GetProperty(_Segment3SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_Segment3SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4Description)
        ''' <summary>
        ''' Gets and sets the Segment4Description value
        ''' </summary>
        ''' <value>The description of segment with priority level 4</value>
        <Required(), StringLength(25)>
        Public Property Segment4Description() As String
            Get
                Return GetProperty(_Segment4DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment4DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4Mask)
        ''' <summary>
        ''' Gets and sets the Segment4Mask value
        ''' </summary>
        ''' <value>The segment mask for segment with priority level 4</value>
        <StringLength(10)>
        Public Property Segment4Mask() As String
            Get
                Return GetProperty(_Segment4MaskProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment4MaskProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment4InUse)
        ''' <summary>
        ''' Can be switched only while segment 3 is in use and segment 5 is not, and only while
        ''' gl.Segment holds no rows for level 4.
        ''' </summary>
        Public Property Segment4InUse As Boolean
            Get
                Return GetProperty(_Segment4InUseProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment4InUseProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment4Required)
        Public Property Segment4Required As Boolean
            Get
                Return GetProperty(_Segment4RequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment4RequiredProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment4SortOrder)
        Public Property Segment4SortOrder As Integer
            Get
                Return GetProperty(_Segment4SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_Segment4SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5Description)
        ''' <summary>
        ''' Gets and sets the Segment5Description value
        ''' </summary>
        ''' <value>The description of segment with priority level 5</value>
        <Required(), StringLength(25)>
        Public Property Segment5Description() As String
            Get
                Return GetProperty(_Segment5DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment5DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5Mask)
        ''' <summary>
        ''' Gets and sets the Segment5Mask value
        ''' </summary>
        ''' <value>The segment mask for segment with priority level 5</value>
        <StringLength(10)>
        Public Property Segment5Mask() As String
            Get
                Return GetProperty(_Segment5MaskProperty)
            End Get
            Set(value As String)
                SetProperty(_Segment5MaskProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment5InUse)
        ''' <summary>
        ''' Top of the chain: switchable whenever segment 4 is in use and gl.Segment holds no rows
        ''' for level 5, since no higher level can block it.
        ''' </summary>
        Public Property Segment5InUse As Boolean
            Get
                Return GetProperty(_Segment5InUseProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment5InUseProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment5Required)
        ''' <summary>
        ''' Like the other required flags, setting it True forces Segment5InUse on, and switching
        ''' Segment5InUse off resets it to False.
        ''' </summary>
        Public Property Segment5Required As Boolean
            Get
                Return GetProperty(_Segment5RequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_Segment5RequiredProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment5SortOrder)
        Public Property Segment5SortOrder As Integer
            Get
                Return GetProperty(_Segment5SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_Segment5SortOrderProperty, value)
            End Set
        End Property

#End Region

#Region " Authorization "

        ''' <summary>
        ''' Overrides the per-property write check that SetProperty consults, so the answers depend
        ''' on current in-use flags and on database counts cached per instance. Example: with
        ''' segments 1 to 3 in use, Segment2InUse is refused because segment 3 is in use,
        ''' Segment5InUse is refused because segment 4 is off, and Segment3InUse and Segment4InUse
        ''' are allowed only if CanWriteSegmentMask is True for their level.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName
                ' Segment 1's description and required flag are refused in every case.
                Case _Segment1DescriptionProperty.Name
                    Return False

                ' Descriptions of levels 2 to 5 follow only their own in-use flag.
                Case _Segment2DescriptionProperty.Name
                    Return Segment2InUse

                Case _Segment3DescriptionProperty.Name
                    Return Segment3InUse

                Case _Segment4DescriptionProperty.Name
                    Return Segment4InUse

                Case _Segment5DescriptionProperty.Name
                    Return Segment5InUse

                ' A mask can change only while no gl.Segment rows exist for its level; levels 2 to
                ' 5 also require the segment to be in use.
                Case _Segment1MaskProperty.Name
                    Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level1)

                Case _Segment2MaskProperty.Name
                    Return (CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level2) AndAlso Segment2InUse)

                Case _Segment3MaskProperty.Name
                    Return (CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level3) AndAlso Segment3InUse)

                Case _Segment4MaskProperty.Name
                    Return (CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level4) AndAlso Segment4InUse)

                Case _Segment5MaskProperty.Name
                    Return (CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level5) AndAlso Segment5InUse)

                ' Each in-use flag requires the level below to be in use and the level above to be
                ' off, so segments are added and removed only at the top of the chain; the mask
                ' check also locks the toggle once segments exist at that level.
                Case _Segment2InUseProperty.Name
                    Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level2) AndAlso Segment1InUse AndAlso Not Segment3InUse

                Case _Segment3InUseProperty.Name
                    Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level3) AndAlso Segment2InUse AndAlso Not Segment4InUse

                Case _Segment4InUseProperty.Name
                    Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level4) AndAlso Segment3InUse AndAlso Not Segment5InUse

                Case _Segment5InUseProperty.Name
                    Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level5) AndAlso Segment4InUse

                Case _Segment1RequiredProperty.Name
                    Return False

                ' A required flag may change only when every account already holds a value for
                ' that segment, as computed by CanChangeSegmentStructure.
                Case _Segment2RequiredProperty.Name
                    Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level2)

                Case _Segment3RequiredProperty.Name
                    Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level3)

                Case _Segment4RequiredProperty.Name
                    Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level4)

                Case _Segment5RequiredProperty.Name
                    Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level5)

                ' Sort orders 2 to 5 are editable only while their segment is in use;
                ' UpdateSortOrder writes them with checks bypassed when the segment is switched
                ' off.
                Case _Segment2SortOrderProperty.Name
                    Return Segment2InUse

                Case _Segment3SortOrderProperty.Name
                    Return Segment3InUse

                Case _Segment4SortOrderProperty.Name
                    Return Segment4InUse

                Case _Segment5SortOrderProperty.Name
                    Return Segment5InUse

                ' SegmentSeparator, Segment1InUse, Segment1SortOrder and any other property fall
                ' through to the base class's check.
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

        ''' <summary>
        ''' Returns True when gl.Segment holds no rows for the given level. Each level is queried
        ''' once per instance and cached, so rows added after the first check are not seen by the
        ''' same object, while a fresh object from GetObject queries again. Example: three rows at
        ''' level 2 give a count of 3, so mask and in-use for level 2 stay locked.
        ''' </summary>
        Private Function CanWriteSegmentMask(value As Segment.SegmentPriorityLevel) As Boolean
            ' A Static local in an instance method keeps one dictionary per AccountSettings object
            ' across calls.
            Static segments As New Dictionary(Of Segment.SegmentPriorityLevel, Boolean)

            If Not segments.ContainsKey(value) Then
                ' The level is sent as a command parameter, and the count is compared with zero:
                ' any existing segment at this level makes canWrite False.
                Dim canWrite = ScalarCommand.Execute(Of Integer)("SELECT COUNT(SegmentId) FROM [gl].[Segment] WHERE SegmentLevelId = @SegmentLevelId", "@SegmentLevelId", value) = 0
                segments.Add(value, canWrite)
            End If

            Return segments(value)

        End Function

        ''' <summary>
        ''' Returns True when the number of gl.Account rows with a non-null value in the level's
        ''' segment column equals the total number of accounts. With no accounts both counts are 0,
        ''' so the answer is True; with 40 accounts of which 38 hold a value, 38 differs from 40 and
        ''' gives False. Both counts are cached per instance in Static locals.
        ''' </summary>
        Private Function CanChangeSegmentStructure(value As Segment.SegmentPriorityLevel) As Boolean
            Static segments As New Dictionary(Of Segment.SegmentPriorityLevel, Boolean)
            ' Total accounts, counted on the first call for this instance and reused for every
            ' level afterwards.
            Static AccountCount As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1}", "AccountId", "[gl].[Account]"))

            If Not segments.ContainsKey(value) Then
                ' The column name is built from the enum's integer value, so a value of 3 counts
                ' Segment3; the enum values must therefore match the SegmentN columns of
                ' gl.Account or the query fails.
                Dim canChange = ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(Segment{0}) FROM {1} WHERE Segment{0} IS NOT NULL", Convert.ToInt32(value), "[gl].[Account]")) = AccountCount
                segments.Add(value, canChange)
            End If

            Return segments(value)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Each rule is written once and attached to all five levels; the rule reads its level and
        ''' its sibling property names from the property name it is run for.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Turning a required flag on forces the segment into use.
            ValidationRules.AddRule(AddressOf PropertyChangesOnRequired, _Segment1RequiredProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnRequired, _Segment2RequiredProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnRequired, _Segment3RequiredProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnRequired, _Segment4RequiredProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnRequired, _Segment5RequiredProperty)

            ' Turning a segment off clears its mask and required flag; registered on the same
            ' in-use properties as UpdateSortOrder below.
            ValidationRules.AddRule(AddressOf PropertyChangesOnInUse, _Segment1InUseProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnInUse, _Segment2InUseProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnInUse, _Segment3InUseProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnInUse, _Segment4InUseProperty)
            ValidationRules.AddRule(AddressOf PropertyChangesOnInUse, _Segment5InUseProperty)

            ' Masks are mandatory only for segments in use.
            ValidationRules.AddRule(AddressOf MaskRequired, _Segment1MaskProperty)
            ValidationRules.AddRule(AddressOf MaskRequired, _Segment2MaskProperty)
            ValidationRules.AddRule(AddressOf MaskRequired, _Segment3MaskProperty)
            ValidationRules.AddRule(AddressOf MaskRequired, _Segment4MaskProperty)
            ValidationRules.AddRule(AddressOf MaskRequired, _Segment5MaskProperty)

            ' Turning a segment off resets its sort order to its own level number.
            ValidationRules.AddRule(AddressOf UpdateSortOrder, _Segment1InUseProperty)
            ValidationRules.AddRule(AddressOf UpdateSortOrder, _Segment2InUseProperty)
            ValidationRules.AddRule(AddressOf UpdateSortOrder, _Segment3InUseProperty)
            ValidationRules.AddRule(AddressOf UpdateSortOrder, _Segment4InUseProperty)
            ValidationRules.AddRule(AddressOf UpdateSortOrder, _Segment5InUseProperty)

            ' Sort orders are capped by the highest in-use level, and the next group keeps them
            ' distinct from each other.
            ValidationRules.AddRule(AddressOf ValidateSortOrder, _Segment1SortOrderProperty)
            ValidationRules.AddRule(AddressOf ValidateSortOrder, _Segment2SortOrderProperty)
            ValidationRules.AddRule(AddressOf ValidateSortOrder, _Segment3SortOrderProperty)
            ValidationRules.AddRule(AddressOf ValidateSortOrder, _Segment4SortOrderProperty)
            ValidationRules.AddRule(AddressOf ValidateSortOrder, _Segment5SortOrderProperty)

            ValidationRules.AddRule(AddressOf PreventDuplicateSortOrder, _Segment1SortOrderProperty)
            ValidationRules.AddRule(AddressOf PreventDuplicateSortOrder, _Segment2SortOrderProperty)
            ValidationRules.AddRule(AddressOf PreventDuplicateSortOrder, _Segment3SortOrderProperty)
            ValidationRules.AddRule(AddressOf PreventDuplicateSortOrder, _Segment4SortOrderProperty)
            ValidationRules.AddRule(AddressOf PreventDuplicateSortOrder, _Segment5SortOrderProperty)

            ' Whenever an in-use flag's rules run, the matching mask's rules run too, so
            ' MaskRequired is re-evaluated as soon as a segment is switched on or off.
            ValidationRules.AddDependentProperty(_Segment1InUseProperty, _Segment1MaskProperty)
            ValidationRules.AddDependentProperty(_Segment2InUseProperty, _Segment2MaskProperty)
            ValidationRules.AddDependentProperty(_Segment3InUseProperty, _Segment3MaskProperty)
            ValidationRules.AddDependentProperty(_Segment4InUseProperty, _Segment4MaskProperty)
            ValidationRules.AddDependentProperty(_Segment5InUseProperty, _Segment5MaskProperty)

        End Sub

        ''' <summary>
        ''' Runs when an in-use flag changes. If the object is dirty and the flag is now False, it
        ''' writes the segment's level number into its sort order, then reruns the sort order rules
        ''' of the other segments so a duplicate or out-of-range value elsewhere is flagged or
        ''' cleared. It returns True in every case, so it never reports a broken rule itself.
        ''' </summary>
        Private Shared Function UpdateSortOrder(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            ' Parses the level from the name: "Segment4InUse" becomes "4" and then 4; a property
            ' name outside the SegmentNInUse form makes the conversion throw.
            Dim level As Integer = Convert.ToInt32(e.PropertyName.Replace("Segment", "").Replace("InUse", ""))
            ' "Segment4InUse" maps to "Segment4SortOrder".
            Dim sortOrderProperty = e.PropertyName.Replace("InUse", "SortOrder")

            ' Only acts once the object holds edits; a clean object's sort orders stay as loaded.
            If target.IsDirty Then

                ' CanWriteProperty refuses the sort order of a segment that is off, so the write
                ' is made with property checks bypassed.
                Using target.BypassPropertyChecks
                    If Not Convert.ToBoolean(Utilities.CallByName(target, e.PropertyName, CallType.Get)) Then
                        Utilities.CallByName(target, sortOrderProperty, CallType.Let, level)
                        ' Segment 1's sort order rules are rechecked in every case; for levels 2
                        ' to 5 the segment just changed is skipped.
                        target.ValidationRules.CheckRules(_Segment1SortOrderProperty)
                        If level <> 2 Then target.ValidationRules.CheckRules(_Segment2SortOrderProperty)
                        If level <> 3 Then target.ValidationRules.CheckRules(_Segment3SortOrderProperty)
                        If level <> 4 Then target.ValidationRules.CheckRules(_Segment4SortOrderProperty)
                        If level <> 5 Then target.ValidationRules.CheckRules(_Segment5SortOrderProperty)
                    End If
                End Using

            End If

            Return True

        End Function

        ''' <summary>
        ''' Fails when the segment is in use and its sort order exceeds the highest in-use level.
        ''' Example: with segments 1 to 3 in use the cap is 3, so a Segment2SortOrder of 4 fails
        ''' with "Sort order cannot be greater than 3". Segments that are off are not checked, and
        ''' only the upper bound is tested.
        ''' </summary>
        Private Shared Function ValidateSortOrder(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            ' The cap is found from the top level down; with only segment 1 in use it stays 1.
            Dim sortOrder = 1

            If target.Segment5InUse Then
                sortOrder = 5
            ElseIf target.Segment4InUse Then
                sortOrder = 4
            ElseIf target.Segment3InUse Then
                sortOrder = 3
            ElseIf target.Segment2InUse Then
                sortOrder = 2
            End If

            ' "Segment2SortOrder" maps to "Segment2InUse".
            Dim inUseProperty = e.PropertyName.Replace("SortOrder", "InUse")

            If Convert.ToBoolean(Utilities.CallByName(target, inUseProperty, CallType.Get)) Then

                If Convert.ToInt32(Utilities.CallByName(target, e.PropertyName, CallType.Get)) > sortOrder Then
                    e.Description = String.Format("Sort order cannot be greater than {0}", sortOrder)
                    Return False
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Excluded from serialization and from CSLA's undo snapshots, so it lives only for the
        ''' length of a rule run on this instance and starts False on a deserialized copy.
        ''' </summary>
        <NonSerialized(), NotUndoable()> _
        Private _ancillaryCheck As Boolean

        ''' <summary>
        ''' Fails with "Duplicate value not allowed" when this segment's sort order equals any other
        ''' segment's, whether or not that segment is in use; unused segments carry their own level
        ''' number from UpdateSortOrder, so two unused segments never collide with each other. After
        ''' a pass, the outermost call reruns the other four sort order rules so an error left on a
        ''' sibling by an earlier duplicate can clear.
        ''' </summary>
        Private Shared Function PreventDuplicateSortOrder(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            ' "Segment3SortOrder" yields level 3.
            Dim level As Integer = Convert.ToInt32(e.PropertyName.Replace("Segment", "").Replace("SortOrder", ""))

            ' This flag is held per instance. It makes only the outermost call recheck the other
            ' four sort orders. Those rechecks run this same rule again, and without the flag each
            ' one would fan out again, recursing indefinitely.

            For i = 1 To 5
                If i <> level Then
                    ' The sibling's name comes from swapping the digit: for level 2 and i = 4,
                    ' "Segment2SortOrder" becomes "Segment4SortOrder".
                    If Convert.ToInt32(Utilities.CallByName(target, e.PropertyName, CallType.Get)) = Convert.ToInt32(Utilities.CallByName(target, e.PropertyName.Replace(level.ToString(), i.ToString()), CallType.Get)) Then
                        e.Description = "Duplicate value not allowed"
                        ' Returns on the first match without rechecking siblings, so each sibling
                        ' keeps its previous result until its own rules run.
                        Return False
                    End If
                End If
            Next

            If Not target._ancillaryCheck Then
                target._ancillaryCheck = True
                ' The Finally resets the flag even when a rechecked rule throws, so later edits
                ' still fan out to the siblings.
                Try
                    If level <> 1 Then target.ValidationRules.CheckRules(_Segment1SortOrderProperty)
                    If level <> 2 Then target.ValidationRules.CheckRules(_Segment2SortOrderProperty)
                    If level <> 3 Then target.ValidationRules.CheckRules(_Segment3SortOrderProperty)
                    If level <> 4 Then target.ValidationRules.CheckRules(_Segment4SortOrderProperty)
                    If level <> 5 Then target.ValidationRules.CheckRules(_Segment5SortOrderProperty)
                Finally
                    target._ancillaryCheck = False
                End Try
            End If

            Return True

        End Function

        ''' <summary>
        ''' When a required flag is True on a dirty object, switches the matching segment into use,
        ''' bypassing property checks because CanWriteProperty may refuse that in-use flag at its
        ''' point in the chain. Example: setting Segment3Required to True sets Segment3InUse to
        ''' True. A False flag changes nothing, and the rule returns True in every case.
        ''' </summary>
        Private Shared Function PropertyChangesOnRequired(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            If target.IsDirty Then

                e.PropertyName.Replace("Required", "Mask")
                ' "Segment3Required" maps to "Segment3InUse".
                Dim inUseProperty = e.PropertyName.Replace("Required", "InUse")

                If Convert.ToBoolean(Utilities.CallByName(target, e.PropertyName, CallType.Get)) Then
                    Using target.BypassPropertyChecks
                        Utilities.CallByName(target, inUseProperty, CallType.Let, True)
                    End Using
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' When an in-use flag is False on a dirty object, empties the segment's mask and clears
        ''' its required flag. Both writes bypass property checks, since CanWriteProperty refuses
        ''' the mask of a segment that is off. An empty mask is what DataPortal_Fetch reads as not
        ''' in use, so the saved row and the flag stay consistent.
        ''' </summary>
        Private Shared Function PropertyChangesOnInUse(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            If target.IsDirty Then

                Using target.BypassPropertyChecks

                    ' "Segment4InUse" maps to "Segment4Mask" and "Segment4Required".
                    Dim maskProperty = e.PropertyName.Replace("InUse", "Mask")
                    Dim requiredProperty = e.PropertyName.Replace("InUse", "Required")

                    If Not Convert.ToBoolean(Utilities.CallByName(target, e.PropertyName, CallType.Get)) Then
                        Utilities.CallByName(target, maskProperty, CallType.Let, "")
                        Utilities.CallByName(target, requiredProperty, CallType.Let, False)
                    End If

                End Using

            End If

            Return True

        End Function

        ''' <summary>
        ''' Applies CSLA's StringRequired to a mask only while its segment is in use; a segment that
        ''' is off passes with any mask value. The dependent-property registrations rerun this
        ''' whenever the in-use flag changes.
        ''' </summary>
        Private Shared Function MaskRequired(target As AccountSettings, e As Csla.Validation.RuleArgs) As Boolean

            Dim inuseProperty = e.PropertyName.Replace("Mask", "InUse")

            If Convert.ToBoolean(Utilities.CallByName(target, inuseProperty, CallType.Get)) Then

                ' StringRequired reads the property named in e, so the error is attached to the
                ' mask itself.
                Return Csla.Validation.CommonRules.StringRequired(target, e)

            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Get account settings
        ''' </summary>
        Public Shared Function GetObject() As AccountSettings

            ' Either permission is enough: a user who can access but not edit still receives the
            ' object, and the refusal message names the Edit action.
            If Not CanEdit() AndAlso Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(AccountSettings).Name))
            End If

            ' A fetch with no criteria, so the data portal runs the parameterless
            ' DataPortal_Fetch.
            Return DataPortal.Fetch(Of AccountSettings)()

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so that instances are created through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the settings from the first row of gl.AccountSettings; any further rows are
        ''' ignored and an empty table throws DoesNotExistException. Values go in through
        ''' LoadProperty, which skips authorization and rules, so fetched data is not run through
        ''' CanWriteProperty or the validation rules while loading.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' The nested Using blocks dispose reader, command and connection even when the fetch
            ' throws.
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[gl].[AccountSettings]")
                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)

                        If reader.Read = False Then
                            Throw New Exception.DoesNotExistException(Me.GetType())
                        End If

                        With reader
                            ' Columns are read by name, so the row must carry every column named
                            ' here.
                            LoadProperty(_SegmentSeparatorProperty, .GetString("SegmentSeparator"))

                            LoadProperty(_Segment1DescriptionProperty, .GetString("Segment1Description"))
                            LoadProperty(_Segment1MaskProperty, .GetString("Segment1Mask"))
                            LoadProperty(_Segment1RequiredProperty, .GetBoolean("Segment1Required"))
                            LoadProperty(_Segment1SortOrderProperty, .GetInteger("Segment1SortOrder"))
                            ' In-use is not a column: it is derived from a non-empty mask and so
                            ' must follow the mask load. A null or empty mask leaves the flag at
                            ' its default False.
                            If Not String.IsNullOrEmpty(Me.Segment1Mask) Then LoadProperty(_Segment1InUseProperty, True)

                            LoadProperty(_Segment2DescriptionProperty, .GetString("Segment2Description"))
                            LoadProperty(_Segment2MaskProperty, .GetString("Segment2Mask"))
                            LoadProperty(_Segment2RequiredProperty, .GetBoolean("Segment2Required"))
                            LoadProperty(_Segment2SortOrderProperty, .GetInteger("Segment2SortOrder"))
                            If Not String.IsNullOrEmpty(Me.Segment2Mask) Then LoadProperty(_Segment2InUseProperty, True)

                            LoadProperty(_Segment3DescriptionProperty, .GetString("Segment3Description"))
                            LoadProperty(_Segment3MaskProperty, .GetString("Segment3Mask"))
                            LoadProperty(_Segment3RequiredProperty, .GetBoolean("Segment3Required"))
                            LoadProperty(_Segment3SortOrderProperty, .GetInteger("Segment3SortOrder"))
                            If Not String.IsNullOrEmpty(Me.Segment3Mask) Then LoadProperty(_Segment3InUseProperty, True)

                            LoadProperty(_Segment4DescriptionProperty, .GetString("Segment4Description"))
                            LoadProperty(_Segment4MaskProperty, .GetString("Segment4Mask"))
                            LoadProperty(_Segment4RequiredProperty, .GetBoolean("Segment4Required"))
                            LoadProperty(_Segment4SortOrderProperty, .GetInteger("Segment4SortOrder"))
                            If Not String.IsNullOrEmpty(Me.Segment4Mask) Then LoadProperty(_Segment4InUseProperty, True)

                            LoadProperty(_Segment5DescriptionProperty, .GetString("Segment5Description"))
                            LoadProperty(_Segment5MaskProperty, .GetString("Segment5Mask"))
                            LoadProperty(_Segment5RequiredProperty, .GetBoolean("Segment5Required"))
                            LoadProperty(_Segment5SortOrderProperty, .GetInteger("Segment5SortOrder"))
                            If Not String.IsNullOrEmpty(Me.Segment5Mask) Then LoadProperty(_Segment5InUseProperty, True)


                        End With

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' The data portal runs this method inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()

            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand()
                    ' Every field goes to the stored procedure as a named parameter; the in-use
                    ' flags are not sent, since the next fetch rebuilds them from the masks.
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[gl].[updateAccountSetting]"

                    With command
                        ' An empty or Nothing separator is sent as DBNull.
                        If String.IsNullOrEmpty(SegmentSeparator) Then
                            .Parameters.AddWithValue("@SegmentSeparator", DBNull.Value)
                        Else
                            .Parameters.AddWithValue("@SegmentSeparator", ReadProperty(_SegmentSeparatorProperty))
                        End If
                        ' Values are read with ReadProperty, which skips read authorization.
                        .Parameters.AddWithValue("@Segment1Description", ReadProperty(_Segment1DescriptionProperty))
                        .Parameters.AddWithValue("@Segment1Mask", ReadProperty(_Segment1MaskProperty))
                        .Parameters.AddWithValue("@Segment1Required", ReadProperty(_Segment1RequiredProperty))
                        .Parameters.AddWithValue("@Segment1SortOrder", ReadProperty(_Segment1SortOrderProperty))
                        .Parameters.AddWithValue("@Segment2Description", ReadProperty(_Segment2DescriptionProperty))
                        .Parameters.AddWithValue("@Segment2Mask", ReadProperty(_Segment2MaskProperty))
                        .Parameters.AddWithValue("@Segment2Required", ReadProperty(_Segment2RequiredProperty))
                        .Parameters.AddWithValue("@Segment2SortOrder", ReadProperty(_Segment2SortOrderProperty))
                        .Parameters.AddWithValue("@Segment3Description", ReadProperty(_Segment3DescriptionProperty))
                        .Parameters.AddWithValue("@Segment3Mask", ReadProperty(_Segment3MaskProperty))
                        .Parameters.AddWithValue("@Segment3Required", ReadProperty(_Segment3RequiredProperty))
                        .Parameters.AddWithValue("@Segment3SortOrder", ReadProperty(_Segment3SortOrderProperty))
                        .Parameters.AddWithValue("@Segment4Description", ReadProperty(_Segment4DescriptionProperty))
                        .Parameters.AddWithValue("@Segment4Mask", ReadProperty(_Segment4MaskProperty))
                        .Parameters.AddWithValue("@Segment4Required", ReadProperty(_Segment4RequiredProperty))
                        .Parameters.AddWithValue("@Segment4SortOrder", ReadProperty(_Segment4SortOrderProperty))
                        .Parameters.AddWithValue("@Segment5Description", ReadProperty(_Segment5DescriptionProperty))
                        .Parameters.AddWithValue("@Segment5Mask", ReadProperty(_Segment5MaskProperty))
                        .Parameters.AddWithValue("@Segment5Required", ReadProperty(_Segment5RequiredProperty))
                        .Parameters.AddWithValue("@Segment5SortOrder", ReadProperty(_Segment5SortOrderProperty))

                        ' Records the current user's name as the last modifier.
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' Logs the edit against the fixed Id of -1 once the procedure has run; if
                        ' ExecuteNonQuery throws, no entry is written.
                        Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), Enumerations.ApplicationLogAction.Edit)

                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
