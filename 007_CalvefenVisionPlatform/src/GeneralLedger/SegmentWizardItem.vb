Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace GeneralLedger

    ''' <summary>
    ''' Editable child row for one general ledger segment. It keeps the stored code and description
    ''' as read-only OldCode and OldDescription beside the editable Code and Description. Its code
    ''' rules read the mask and pattern held by the parent SegmentWizardItemList, so those rules
    ''' pass without checking anything while the item has no parent.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentWizardItem
        Inherits CalvefenBusinessBase(Of SegmentWizardItem)

#Region " Properties "

        ''' <summary>
        ''' Id comes from the SegmentId column on fetch or from GetNextId on create, and is replaced
        ''' by the value the merge procedure returns. CheckDuplicateCodes uses it to tell this item
        ''' apart from its siblings.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch loads the same SegmentCode column into both OldCode and Code, so the two
        ''' differ only after Code is edited.
        ''' </summary>
        Private Shared ReadOnly _OldCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OldCode)
        Public ReadOnly Property OldCode() As String
            Get
                Return GetProperty(Of String)(_OldCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _OldDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OldDescription)
        Public ReadOnly Property OldDescription() As String
            Get
                Return GetProperty(Of String)(_OldDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(Of Boolean)(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public Property Code() As String
            Get
                Return GetProperty(Of String)(_CodeProperty)
            End Get
            Set(ByVal value As String)
                ' Duplicate checking spans the whole list, so after storing the new code every
                ' sibling re-runs its Code rules. For example, if A and B both hold "10" and A
                ' changes to "11", B's duplicate error must clear even though B itself did not
                ' change.
                SetProperty(Of String)(_CodeProperty, value)
                If Parent IsNot Nothing Then
                    For Each Entry In DirectCast(Parent, SegmentWizardItemList)
                        ' This item is skipped because SetProperty already re-checks this item's
                        ' own rules for the property it sets.
                        If Entry IsNot Me Then Entry.CheckRules(_CodeProperty)
                    Next
                End If
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The level decides whether AccountType matters: only Level1 items require it or allow it
        ''' to be written.
        ''' </summary>
        Private Shared ReadOnly _SegmentLevelProperty As PropertyInfo(Of Segment.SegmentPriorityLevel) = RegisterProperty(Of Segment.SegmentPriorityLevel)(Function(c) c.SegmentLevel)
        Public Property SegmentLevel() As Segment.SegmentPriorityLevel
            Get
                Return GetProperty(Of Segment.SegmentPriorityLevel)(_SegmentLevelProperty)
            End Get
            Set(ByVal value As Segment.SegmentPriorityLevel)
                SetProperty(Of Segment.SegmentPriorityLevel)(_SegmentLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountType)
        Public Property AccountType() As Integer
            Get
                Return GetProperty(Of Integer)(_AccountTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Makes AccountType read-only unless the segment is Level1. A Level2 item answers False
        ''' for "AccountType", and every other case falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_AccountTypeProperty.Name) AndAlso SegmentLevel <> Segment.SegmentPriorityLevel.Level1 Then

                Return False

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Framework "

        ''' <summary>
        ''' Code has three rules. The length rule uses the default priority, and the mask and
        ''' duplicate rules at priority 10 are ordered after it.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SegmentWizardItem)(AddressOf ValidSegmentMaskLength, _CodeProperty)
            ValidationRules.AddRule(Of SegmentWizardItem)(AddressOf ValidSegmentMask, _CodeProperty, 10)
            ValidationRules.AddRule(Of SegmentWizardItem)(AddressOf AccountTypeRequired, _AccountTypeProperty, 10)
            ValidationRules.AddRule(Of SegmentWizardItem)(AddressOf CheckDuplicateCodes, _CodeProperty, 10)

            ' Changing SegmentLevel re-runs the AccountType rules, so the required error appears
            ' or disappears as the level moves to or from Level1.
            ValidationRules.AddDependentProperty(_SegmentLevelProperty, _AccountTypeProperty)

        End Sub

        ''' <summary>
        ''' The maximum length is the mask length, so the mask "00AA" allows codes of up to 4
        ''' characters. The check reuses CSLA's StringMaxLength and copies its message into e.
        ''' </summary>
        Private Shared Function ValidSegmentMaskLength(ByVal target As SegmentWizardItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent Is Nothing Then Return True

            Dim Args As New Csla.Validation.CommonRules.MaxLengthRuleArgs(e.PropertyName, DirectCast(target.Parent, SegmentWizardItemList).EditMask.Length)

            If Not Csla.Validation.CommonRules.StringMaxLength(target, Args) Then

                e.Description = Args.Description

                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Matches Code against the pattern built by ResetEditMask. For example, the mask "A0"
        ''' becomes "[A-Za-z][0-9]", which "B7" satisfies and "77" does not.
        ''' </summary>
        Private Shared Function ValidSegmentMask(ByVal target As SegmentWizardItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent Is Nothing Then Return True

            Dim Args As New Csla.Validation.CommonRules.RegExRuleArgs(e.PropertyName, DirectCast(target.Parent, SegmentWizardItemList).RegEx)

            If Not Csla.Validation.CommonRules.RegExMatch(target, Args) Then

                e.Description = String.Format("The {0} field does not meet the current mask", e.PropertyName)
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Only Level1 items need an account type, and zero or a negative Id counts as no value.
        ''' Other levels pass at once.
        ''' </summary>
        Private Shared Function AccountTypeRequired(ByVal target As SegmentWizardItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.SegmentLevel <> Segment.SegmentPriorityLevel.Level1 Then Return True

            If target.AccountType <= 0 Then

                e.Description = String.Format("The {0} field requires a value", e.PropertyName)
                Return False

            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Returns False for a Level1 item whose AccountType is zero or less and True otherwise,
        ''' and it sets no description.
        ''' </summary>
        Private Shared Function AccountTypeIsValid(ByVal target As SegmentWizardItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'Only Valid for Level 1 Segments
            If target.SegmentLevel = Segment.SegmentPriorityLevel.Level1 Then

                If target.AccountType <= 0 Then
                    Return False
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Fails when another item in the same parent list has an equal Code and a different Id.
        ''' With no parent it passes.
        ''' </summary>
        Private Shared Function CheckDuplicateCodes(ByVal target As SegmentWizardItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent Is Nothing Then Return True

            Dim Parent As SegmentWizardItemList = DirectCast(target.Parent, SegmentWizardItemList)

            Dim obj = (From Entry In Parent Where Entry.Code = target.Code And Entry.Id <> target.Id).FirstOrDefault()

            Return obj Is Nothing

        End Function

        ''' <summary>
        ''' The private constructor means items come only through the data portal, via GetObject or
        ''' the child create path.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' SegmentWizardItemList.Child_Fetch calls this factory for each row, and FetchChild passes
        ''' the same reader on to Child_Fetch below.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SegmentWizardItem

            Return DataPortal.FetchChild(Of SegmentWizardItem)(edr)

        End Function

        ''' <summary>
        ''' Reads the reader's current row, so the caller must already have called Read.
        ''' LoadProperty sets values without running rules or marking the object dirty, which lets
        ''' the list check rules itself after adding the item.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            LoadProperty(_IdProperty, edr.GetInteger("SegmentId"))
            LoadProperty(_OldCodeProperty, edr.GetString("SegmentCode"))
            LoadProperty(_OldDescriptionProperty, edr.GetString("SegmentDescription"))
            LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))
            LoadProperty(_SegmentLevelProperty, edr.GetEnum(Of Segment.SegmentPriorityLevel)("SegmentLevelId"))
            LoadProperty(_AccountTypeProperty, edr.GetInteger("AccountTypeId"))

            LoadProperty(_CodeProperty, edr.GetString("SegmentCode"))
            LoadProperty(_DescriptionProperty, edr.GetString("SegmentDescription"))

        End Sub

        ''' <summary>
        ''' The Id is assigned before the base create logic runs, so a new item already has an Id
        ''' that its siblings' duplicate checks can tell apart.
        ''' </summary>
        Protected Overrides Sub Child_Create()

            LoadProperty(_IdProperty, GetNextId())

            MyBase.Child_Create()

        End Sub

        Protected Overrides Sub Child_Insert()

            MyBase.Child_Insert()

        End Sub

        Protected Overrides Sub Child_Update()

            ' Saving goes through one merge procedure that receives the current key and returns
            ' the stored key and timestamp.
            DoInsertUpdate()

        End Sub

        Private Sub DoInsertUpdate()

            Using Scope As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Command = Scope.Connection.CreateCommand()

                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "[gl].[mergeSegment]"

                    With Command

                        Dim pkParam As SqlClient.SqlParameter
                        Dim pkdate As SqlClient.SqlParameter

                        ' SegmentId and LastModifiedOn are InputOutput because their values are
                        ' read back after ExecuteNonQuery.
                        pkParam = .Parameters.AddWithValue("@SegmentId", ReadProperty(_IdProperty))
                        pkParam.Direction = ParameterDirection.InputOutput
                        ' The last known modification time is sent with the other values, and its
                        ' returned value replaces it below.
                        pkdate = .Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                        pkdate.Direction = ParameterDirection.InputOutput

                        ' The enum is sent as its integer value, the same form that GetEnum reads
                        ' from SegmentLevelId on fetch.
                        .Parameters.AddWithValue("@SegmentLevel", Convert.ToInt32(ReadProperty(_SegmentLevelProperty)))

                        .Parameters.AddWithValue("@Code", ReadProperty(_CodeProperty))
                        .Parameters.AddWithValue("@Description", ReadProperty(_DescriptionProperty))
                        .Parameters.AddWithValue("@AccountTypeId", ReadProperty(_AccountTypeProperty))
                        .Parameters.AddWithValue("@IsActive", ReadProperty(_ActiveProperty))

                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        ' The current principal's user name is recorded as the modifier.
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)

                        .ExecuteNonQuery()

                        ' The Id is refreshed from the procedure's output, so it holds whatever
                        ' key the procedure returned.
                        LoadProperty(_IdProperty, Convert.ToInt32(pkParam.Value))

                        ' The creation time is taken from the returned timestamp only while the
                        ' object is still flagged new.
                        If IsNew Then
                            _CreationDateTime = DirectCast(pkdate.Value, Date)
                        End If

                        _LastModifiedDateTime = DirectCast(pkdate.Value, Date)

                        ' The log entry uses the refreshed Id and the same IsNew test to choose
                        ' between Created and Updated.
                        Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, ApplicationLogAction.Created, ApplicationLogAction.Updated))

                    End With


                End Using

            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds all segments of one level together with the edit mask and the derived pattern that the
    ''' items' Code rules read through Parent.
    ''' </summary>
    <Serializable()> _
    Public Class SegmentWizardItemList
        Inherits CalvefenBusinessListBase(Of SegmentWizardItemList, SegmentWizardItem)

#Region " Properties & Methods "

        Private _editMask As String = ""
        Private _regEx As String = ""

        Public ReadOnly Property EditMask() As String
            Get
                Return _editMask
            End Get
        End Property

        Public ReadOnly Property RegEx() As String
            Get
                Return _regEx
            End Get
        End Property
        ''' <summary>
        ''' Maps mask characters to character classes: A is a letter, 0 a digit and # a letter or
        ''' digit, and other characters pass through unchanged into the pattern. "#" is replaced
        ''' last because its class contains "A" and "0", which the earlier replacements would
        ''' otherwise expand again. For example, "AA0#" becomes "[A-Za-z][A-Za-z][0-9][A-Za-z0-9]".
        ''' </summary>
        Friend Sub ResetEditMask(ByVal editMask As String)

            _editMask = editMask
            _regEx = _editMask
            _regEx = _regEx.Replace("A", "[A-Za-z]")
            _regEx = _regEx.Replace("0", "[0-9]")
            _regEx = _regEx.Replace("#", "[A-Za-z0-9]")

            'So re-check the list of codes again
            For Each Entry In Me
                ' Codes that met the old mask may fail the new one, or the reverse, so every item
                ' re-runs its rules.
                Entry.CheckRules(Calvefen.Vision.Platform.Validation.ValidationRuleState.OnFetch)
            Next

        End Sub

        ''' <summary>
        ''' Prepends or appends Character to every code. With Character "1" and Left True, "20"
        ''' becomes "120". Each assignment goes through the Code setter, so each change also
        ''' re-checks all siblings.
        ''' </summary>
        Public Sub AddCharacter(ByVal Character As String, ByVal Left As Boolean)

            For Each Entry In Me

                If Left Then
                    Entry.Code = String.Format("{0}{1}", Character, Entry.Code)
                Else
                    Entry.Code = String.Format("{0}{1}", Entry.Code, Character)
                End If

            Next

        End Sub

#End Region

#Region " Framework "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Fetches the segments of one level and applies the given edit mask to them.
        ''' </summary>
        Friend Shared Function GetList(ByVal level As Segment.SegmentPriorityLevel, ByVal editMask As String) As SegmentWizardItemList

            Return DataPortal.FetchChild(Of SegmentWizardItemList)(level, editMask)

        End Function

        Protected Sub Child_Fetch(ByVal level As Segment.SegmentPriorityLevel, ByVal editMask As String)

            Using Scope As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The mask is set before any rows load, so the rule checks on each loaded item see
                ' the right length and pattern.
                ResetEditMask(editMask)

                Using Command = Scope.Connection.CreateCommand()

                    Command.CommandType = CommandType.Text
                    ' The format fills {3} with the table name and the other indices with column
                    ' names, and only the level is passed as a parameter.
                    Command.CommandText = String.Format("SELECT {0},{1},{2},{4},{5},{6} FROM {3} WHERE {4}=@SegmentLevel", _
                                                        "SegmentCode", _
                                                        "SegmentDescription", "IsActive", _
                                                        "[gl].[Segment]", _
                                                        "SegmentLevelId", "AccountTypeId", "SegmentId")

                    Command.Parameters.AddWithValue("@SegmentLevel", Convert.ToInt32(level))

                    Using Edr As New ExtendedSafeDataReader(Command.ExecuteReader)

                        While Edr.Read

                            Dim CurrentEntry As SegmentWizardItem = SegmentWizardItem.GetObject(Edr)

                            ' Adding the item first gives it a Parent, without which the mask,
                            ' length and duplicate rules pass without checking anything.
                            Me.Add(CurrentEntry)
                            CurrentEntry.CheckRules(Calvefen.Vision.Platform.Validation.ValidationRuleState.OnFetch)

                        End While

                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
