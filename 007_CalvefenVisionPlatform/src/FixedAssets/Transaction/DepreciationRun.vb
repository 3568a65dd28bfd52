#Region " Imports "

Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation.CommonRules

#End Region

#Region " DepreciationRun "

Namespace FixedAssets.Transaction

    ''' <summary>
    ''' Represents a depreciation run object
    ''' </summary>
    <Serializable()> _
    Partial Public NotInheritable Class DepreciationRun
        Inherits Vision.Platform.Core.Transaction.CalvefenTransactionBase(Of DepreciationRun, DepreciationRunLineList, DepreciationRunLine)
        Implements IDepreciationRunTransaction
        Implements Vision.Platform.Core.Transaction.ITransactionDocument

#Region " Business Methods "
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepreciationBook)
        Private Shared ReadOnly _DepreciationToProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DepreciationTo)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _DepreciationBookDetailsProperty As PropertyInfo(Of DepreciationBookDetailInfo) = RegisterProperty(Of DepreciationBookDetailInfo)(Function(c) c.DepreciationBookDetails)
        ''' <summary>
        ''' The identity of this depreciation run
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType() As Vision.Platform.Core.Enumerations.TransactionType
            Get
                Return Vision.Platform.Core.Enumerations.TransactionType.DepreciationRun
            End Get
        End Property

        ''' <summary>
        ''' The depreciation run number
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")> _
        Public Property DepreciationRunNumber() As String
            Get
                Return TransactionNumber
            End Get
            Set(ByVal value As String)
                ' Old name kept so existing callers still read and write the transaction number.
                TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The Id of the depreciation book
        ''' </summary>
        ''' <remarks>References [fa].[depreciationBook]</remarks>
        Public Property DepreciationBook() As Integer Implements IDepreciationRunTransaction.DepreciationBook
            Get
                Return GetProperty(Of Integer)(_DepreciationBookProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_DepreciationBookProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The date to which depreciation is required
        ''' </summary>
        Public Property DepreciationTo() As Date Implements IDepreciationRunTransaction.DepreciationTo
            Get
                Return GetProperty(Of Date)(_DepreciationToProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(Of Date)(_DepreciationToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The notes associated with this depreciation run
        ''' </summary>
        Public Property Notes() As String
            Get
                Return GetProperty(Of String)(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The description of this depreciation run
        ''' </summary>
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
        ''' The identity of the analysis code
        ''' </summary>
        ''' <remarks>
        ''' Table:['fa].[depreciationRun] trips [AnalysisCodeId]
        ''' </remarks>
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(Of Integer)(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The identity of the job
        ''' </summary>
        ''' <remarks>
        ''' Table:['fa].[depreciationRun] trips [ProjectId]
        ''' </remarks>
        Public Property Project() As Integer
            Get
                Return GetProperty(Of Integer)(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(Of Integer)(_ProjectProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' The details for the book and year of the object
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()> _
        Public ReadOnly Property DepreciationBookDetails() As DepreciationBookDetailInfo Implements IDepreciationRunTransaction.DepreciationBookDetails
            Get
                ' Loaded on first use from the current book id and then kept in the field manager.
                If Not FieldManager.FieldExists(_DepreciationBookDetailsProperty) Then
                    LoadProperty(_DepreciationBookDetailsProperty, DepreciationBookDetailInfo.GetObject(DepreciationBook))
                End If
                Return GetProperty(_DepreciationBookDetailsProperty)
            End Get
        End Property

#End Region

#Region " Inherited Methods "

        ''' <summary>
        ''' The date to check the transaction date against to see if the it is allowed
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                Dim DatesToReturn As New List(Of Date)

                'If we are processing in the Company book then we need to check
                'the dates against the date closed for the parent book
                For Each Line As Vision.Platform.Core.Transaction.ITransactionLine In Lines

                    ' Lines is walked through the ITransactionLine interface, so anything that is
                    ' not a DepreciationRunLine is ignored rather than cast.
                    If Not TypeOf Line Is DepreciationRunLine Then
                        Continue For
                    End If

                    ' When the book is not a company book every line is skipped, so no dates are
                    ' returned and no closed-date check is made for the run.
                    If Not Me.DepreciationBookDetails.CompanyBook Then
                        Continue For
                    End If

                    ' Each date is returned once however many lines share it, so three lines dated
                    ' the same day give one date to check.
                    If DatesToReturn.Contains(DirectCast(Line, DepreciationRunLine).TransactionDate) Then
                        Continue For
                    End If

                    DatesToReturn.Add(DirectCast(Line, DepreciationRunLine).TransactionDate)

                Next

                Return DatesToReturn
            End Get
        End Property

        ''' <summary>
        ''' Captures the fixed assest lock code
        ''' </summary>
        ''' <remarks>
        ''' Routine does not allow for re-use of this code in different sources
        ''' prevents transaction from being usefull in other contexts
        ''' </remarks>
        Protected Overrides Sub DoCheckRulesWithLocking()

            'Now add the locking code
            Dim Table As New DataTable

            Table.Columns.Add("FixedAssetId", GetType(Integer))

            ' Distinct keeps each fixed asset to one row in the table parameter, so an asset with
            ' several lines is locked once; with no lines an empty table is still sent.
            For Each FixedAssetId As Integer In Lines.Select(Function(obj) obj.FixedAssetId).Distinct()

                Table.Rows.Add(FixedAssetId)

            Next

            ' The fixed assets are locked before the base class locks its foreign key values, so
            ' both sets of locks are held when the rules are checked.
            ScalarCommand.ExecuteNonQuery("[fa].[lockFixedAssetProcessing]", New Dictionary(Of String, Object) From {{"@FixedAssets", Table}}, False)

            ' Now lock the foreign key values
            MyBase.DoCheckRulesWithLocking()

        End Sub

        ''' <summary>
        ''' Adds the general ledger postings for this object
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As Vision.Platform.Core.Transaction.AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Vision.Platform.Core.Transaction.IPostGLTransactionLine))

            ' The base postings are added first and then each line adds its own entries to the
            ' same list.
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            For Each Line As DepreciationRunLine In Lines
                Line.AddGeneralLedgerPostings(AutoPostings, Postings)
            Next

        End Sub

        ''' <summary>
        ''' Returns fixed asset transaction shells for each depreciation
        ''' </summary>
        Protected Overrides ReadOnly Property FixedAssetLedgerPostings() As System.Collections.Generic.IEnumerable(Of Vision.Platform.Core.Transaction.IPostFATransactionLine)
            Get
                Dim Postings As New List(Of Vision.Platform.Core.Transaction.IPostFATransactionLine)

                For Each Line As DepreciationRunLine In Lines

                    ' One fixed asset posting is made per line using the run's book, with zero in
                    ' the first amount position and the line amount in the second, linked back
                    ' through the line id.
                    Postings.Add(Vision.Platform.Core.Transaction.FAPosting.NewObject(Line.FixedAssetId, DepreciationBook, FixedAssetPostingMethod.Depreciation, 0D, Line.Amount, Line.Description, TransactionNumber, "", Line.TransactionDate, Line.Id, TransactionType))

                Next

                Return Postings
            End Get
        End Property

        ''' <summary>
        ''' Processes this depreciation run
        ''' </summary>
        Protected Overrides Sub DoProcess()

            'First, reapply our validation rules to ensure they are still valid
            CheckRules(ValidationRuleState.OnUpdate)

            ' Every line is marked dirty so that the children update after the merge writes all of
            ' them again during processing, not only the lines edited since the last save.
            Lines.ToList().ConvertAll(Of Vision.Platform.Core.Transaction.ITransactionLine)(Function(obj) obj).ForEach(Sub(obj)

                                                                                                                            If Not obj.IsDirty Then obj.MarkAsDirty()

                                                                                                                        End Sub)

            ' Passing True marks the run as posted in the merge and adds the batch and sequence
            ' numbers, which a normal save leaves out.
            Me.DoInsertUpdate(True)

        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is DepreciationRunLineList OrElse _
                TypeOf e.ChildObject Is DepreciationRunLine Then
                ' A change to a line or to the list is reported as a change to Lines, so the rules
                ' attached to Lines, such as the one requiring a line, run again.
                MyBase.PropertyHasChanged(_LinesProperty.Name)
            End If

        End Sub

        Public Function CanCalculateDepreciation() As Boolean

            ' Only error severity rules on the book or the date block the calculation; warnings
            ' and information on those properties do not.
            Return Not Me.BrokenRulesCollection.Any(Function(obj) (obj.Property.Equals(_DepreciationBookProperty.Name) _
                                                                AndAlso obj.Severity = Csla.Validation.RuleSeverity.Error) OrElse _
                                                            (obj.Property.Equals(_DepreciationToProperty.Name) _
                                                                AndAlso obj.Severity = Csla.Validation.RuleSeverity.Error)) AndAlso _
                    Lines.Count = 0

        End Function

        Public Sub GenerateDepreciationLines()

            ' Returns without doing anything when lines already exist, so lines are only
            ' recalculated after the existing ones have been removed.
            If Not CanCalculateDepreciation() Then Return

            ' LoadProperty skips CanWriteProperty and the rules, so the rules on the new lines are
            ' checked and the change is raised by hand below.
            LoadProperty(_LinesProperty, DepreciationRunLineList.CalculateList(Me.DepreciationBook, Me.DepreciationTo))

            'Force the checking of rules again
            Me.Lines.CheckRules()

            'Ensure that the value of the list is reflected
            MyBase.PropertyHasChanged(_LinesProperty.Name)

        End Sub


        ''' <summary>
        ''' True if the passed property can be written
        ''' </summary>
        ''' <param name="propertyName">The property to check</param>
        ''' <returns>
        ''' False if processed
        ''' If the book or date are to be changed, all lines must 
        ''' be deleted first
        ''' </returns>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            'Must not be allowed to be edited
            If Not IsNew AndAlso IsProcessed Then Return False

            ' The lines were calculated from the book and the date, so neither may change while
            ' any line exists.
            If propertyName.Equals(_DepreciationBookProperty.Name) AndAlso _
                Lines.Any() Then
                Return False
            End If

            If propertyName.Equals(_DepreciationToProperty.Name) AndAlso _
                Lines.Any() Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of DepreciationRun, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed, New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[fa].[DepreciationRun]", "DepreciationRunNumber", "DepreciationRunId", Nothing))

            ValidationRules.AddRule(Of DepreciationRun)(AddressOf ValidTransactionDate, _DepreciationToProperty)

            ' Add check to see if the value of the project has been updated
            ValidationRules.AddRule(Of DepreciationRun)(AddressOf ProjectValueUpdated, _ProjectProperty, 1)
            ' This priority 0 rule runs before the priority 1 update rule above; with CSLA's
            ' default settings a broken rule at priority 0 stops the priority 1 rules for the
            ' property from running.
            ValidationRules.AddRule(Of DepreciationRun)(AddressOf ProjectRequired, _ProjectProperty, 0)

            ' Add check to see if the value of the analysis code has been updated
            ValidationRules.AddRule(Of DepreciationRun)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 1)
            ' As with the project, this priority 0 check runs before the priority 1 rule that
            ' copies or clears the value.
            ValidationRules.AddRule(Of DepreciationRun)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty, 0)

            'Must have at least 1 line
            ValidationRules.AddRule(Of DepreciationRun)(AddressOf AtLeastOneLineRequired, _LinesProperty)

        End Sub

        Private Shared Function AtLeastOneLineRequired(ByVal target As DepreciationRun, ByVal e As RuleArgs) As Boolean
            e.Description = "At least one line is required."
            ' An empty list breaks this rule, so a run cannot be saved until lines have been
            ' generated.
            Return target.Lines.Count > 0
        End Function

#End Region

#Region " Rule Methods "

        ''' <summary>
        ''' Checks if the project is correctly set
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As DepreciationRun, ByVal e As RuleArgs) As Boolean

            ' Posted runs are not checked again, so later changes to the project settings cannot
            ' make a stored run invalid.
            If target.IsProcessed Then Return True

            'If force is on and level is set to Header, then if a value is not specified, it is not valid
            If target.Defaults.FA.ForceProject AndAlso _
                target.Defaults.FA.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso _
                target.Lines.Count > 0 AndAlso _
                target.Project = 0 Then
                ' This check only applies once the run has lines; a run without lines is left to
                ' AtLeastOneLineRequired.
                e.Description = "A project is required"
                Return False
            End If

            Return ValidProject(target, e)

        End Function

        ''' <summary>
        ''' Checks if the project has been updated
        ''' </summary>
        Private Shared Function ProjectValueUpdated(ByVal target As DepreciationRun, ByVal e As RuleArgs) As Boolean

            'No need to check this if we are being deserialized
            If target.RuleState <> ValidationRuleState.OnUpdate Then
                ' Outside an update, for example during a fetch, the header and line values are
                ' left exactly as they were loaded.
                Return True
            End If

            ' List change notifications are suspended while every line is rewritten and are turned
            ' back on afterwards.
            target.Lines.RaiseListChangedEvents = False

            'If the project is not set to header and there is a value at the header level then clear it
            If target.Defaults.FA.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso _
                target.Project <> 0 Then
                ' Setting the property runs this rule again; on that pass the value is already
                ' zero, so neither branch changes anything.
                target.Project = 0
            ElseIf target.Defaults.FA.ProjectLevel = TransactionLevelMethod.ByHeader Then
                'Otherwise, set the value to the header value
                For Each Line As DepreciationRunLine In target.Lines
                    ' The header value is copied onto every line when the project is kept at
                    ' header level, even when it is zero.
                    Line.Project = target.Project
                Next
            End If

            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function

        ''' <summary>
        ''' Checks if the analysis code is correctly set
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(ByVal target As DepreciationRun, ByVal e As RuleArgs) As Boolean

            ' Posted runs are not checked again.
            If target.IsProcessed Then Return True

            'If force is on and level is set to Header, then if a value is not specified, it is not valid
            If target.Defaults.FA.ForceAnalysisCode AndAlso _
                target.Defaults.FA.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso _
                target.AnalysisCode = 0 Then
                ' Unlike the project rule, this applies whether or not the run has lines.
                e.Description = "An analysis code is required"
                Return False
            End If

            Return ValidFixedAssetAnalysisCode(target, e)

        End Function

        ''' <summary>
        ''' Checks if the analysis code has been updated
        ''' </summary>
        Private Shared Function AnalysisCodeValueUpdated(ByVal target As DepreciationRun, ByVal e As RuleArgs) As Boolean

            'No need to check this if we are being deserialized
            If target.RuleState <> ValidationRuleState.OnUpdate Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False

            'If the analysis code is not set to header and there is a value at the header level then clear it
            If target.Defaults.FA.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso _
                target.AnalysisCode <> 0 Then
                ' Setting the property runs this rule again; on that pass the value is zero, so
                ' nothing more changes.
                target.AnalysisCode = 0
            ElseIf target.Defaults.FA.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                'Otherwise, set the value to the header value
                For Each Line As DepreciationRunLine In target.Lines
                    ' The header analysis code is copied onto every line, even when it is zero.
                    Line.AnalysisCode = target.AnalysisCode
                Next
            End If

            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Returns an instance of this object given its transaction number
        ''' </summary>
        ''' <param name="sourceObject">The source object</param>
        ''' <param name="transactionNumber">The transaction number to retrieve</param>
        Public Overloads Shared Function GetObject(ByVal sourceObject As Core.Transaction.ITransaction, ByVal transactionNumber As String) As DepreciationRun

            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                    "                                                    WHERE {2} = @TransactionNumber", "DepreciationRunId", "[fa].[DepreciationRun]", "DepreciationRunNumber"), "@TransactionNumber", transactionNumber)

            ' No row for the number returns Nothing, which is reported as a missing object rather
            ' than as an id of zero.
            If Not Id.HasValue Then Throw New Core.Exception.DoesNotExistException(GetType(DepreciationRun))

            Return GetObject(sourceObject, Id.Value)

        End Function

        ''' <summary>
        ''' Creates a new instance of this object
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            ' The depreciation date starts at the system date taken from the user defaults.
            LoadProperty(_DepreciationToProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' An empty list keeps Lines from being Nothing and lets CanCalculateDepreciation pass
            ' its check that no lines exist.
            LoadProperty(_LinesProperty, DepreciationRunLineList.NewList)

            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads this object from the database
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepreciationRun, Integer))

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Command As SqlCommand = cm.Connection.CreateCommand

                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "[fa].[getDepreciationRun]"

                    Command.Parameters.AddWithValue("@DepreciationRunId", criteria.Value)

                    Using Reader As New ExtendedSafeDataReader(Command.ExecuteReader)

                        ' A missing row for the id raises DoesNotExistException instead of
                        ' returning an empty run.
                        If Not Reader.Read Then
                            Throw New Core.Exception.DoesNotExistException(Me.GetType)
                        End If

                        With Reader

                            LoadProperty(_IdProperty, .GetInteger("DepreciationRunId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("DepreciationRunNumber"))

                            ' The automatic flag comes from the current numbering setting, not
                            ' from the stored row.
                            If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)

                            LoadProperty(_DepreciationToProperty, .GetDateTime("DepreciationTo"))
                            LoadProperty(_DepreciationBookProperty, .GetInteger("DepreciationBookId"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))

                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                            LoadProperty(_NotesProperty, .GetString("Notes"))

                            ' A posted run is marked processed, which makes CanWriteProperty
                            ' refuse every property.
                            If .GetBoolean("IsPosted") Then MarkProcessed()

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            ' The lines are in the second result set, so the header columns must
                            ' be read before moving on.
                            .NextResult()

                            ' The lines are loaded with LoadProperty, so no change events fire and
                            ' the object is not dirty after fetch.
                            LoadProperty(_LinesProperty, DepreciationRunLineList.GetList(Reader))

                            'Check the rules for this object
                            Me.CheckRules(ValidationRuleState.OnFetch)

                        End With

                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts a new instance of this object
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            Me.DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Updates an instance of this object
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            Me.DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Deletes an instance of this object
        ''' </summary>
        ''' <param name="criteria">The criteria detailing the object to delete</param>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of DepreciationRun, Integer))

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using Command As SqlCommand = cm.Connection.CreateCommand

                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "[fa].[deleteDepreciationRun]"

                    With Command
                        .Parameters.AddWithValue("@DepreciationRunId", criteria.Value)
                        .ExecuteNonQuery()
                    End With

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Executes the insert and update for this object
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Command As SqlCommand = cm.Connection.CreateCommand

                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "[fa].[mergeDepreciationRun]"

                    With Command

                        ' On insert the procedure returns the new id through this parameter; it is
                        ' only read back while the object is still new.
                        Dim IdParam As SqlParameter = .Parameters.AddWithValue("@DepreciationRunId", Id)
                        IdParam.Direction = ParameterDirection.InputOutput

                        ' The client time is only the value sent in; the stored timestamp comes
                        ' back through the same parameter and is used below.
                        Dim LastModifiedOnParam As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        LastModifiedOnParam.Direction = ParameterDirection.InputOutput

                        ' A number is drawn only on the first save of an automatic run, right
                        ' before it is sent; later saves keep the stored number.
                        If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                        .Parameters.AddWithValue("@DepreciationRunNumber", TransactionNumber)

                        .Parameters.AddWithValue("@DepreciationBookId", DepreciationBook)
                        .Parameters.AddWithValue("@DepreciationTo", DepreciationTo)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@Notes", Notes)

                        .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)

                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@ProjectId", Project)

                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)

                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        ' Batch and sequence numbers are only sent when posting; a normal save
                        ' leaves them out.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If

                        .ExecuteNonQuery()

                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = Convert.ToDateTime(LastModifiedOnParam.Value)

                        ' The object is still new at this point, so an insert also takes its
                        ' creation user and time from the values just written.
                        If Me.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(IdParam.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        If IsPosted Then
                            ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Process)
                        Else
                            ' The log entry is Insert or Update depending on whether this was the
                            ' first save.
                            ApplicationLog.WriteEntry(Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                        End If

                        'Update the fields for the object and its children
                        FieldManager.UpdateChildren(Me)

                    End With

                End Using
            End Using
        End Sub

#End Region

#Region " ITransactionDocument Interface "

        ''' <summary>
        ''' Not used for this object
        ''' </summary>
        Private ReadOnly Property AccountId() As Integer Implements Core.Transaction.ITransactionDocument.AccountId
            Get
                ' A depreciation run has no account, so zero is returned.
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceTransactionType() As Vision.Platform.Core.Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId() As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionReference() As String Implements Core.Transaction.ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property DocumentTransactionType() As Vision.Platform.Core.Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
