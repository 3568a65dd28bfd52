' Loads, saves, posts and deletes a job journal, which is a transaction header with a list of
' journal lines, using stored procedures in the jc schema. It builds on a shared transaction base
' class that supplies the transaction number, automatic numbering, batch and sequence numbers, and
' rule state. A fetch reads the header row and then a second result set of lines from the same
' reader. Every save goes through DoInsertUpdate: the merge procedure writes the header, the
' stored id and modified time are read back, an application log entry is written, and then the
' child lines are saved. DoProcess validates, forces every line to be rewritten, and saves with
' the posted flag set. CloneAsNew resets identity and number so the same data saves as a new
' journal.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Security
Imports Core = Calvefen.Vision.Platform.Core
Imports CoreEnumerations = Calvefen.Vision.Platform.Core.Enumerations
Imports Validation = Calvefen.Vision.Platform.Validation
Imports VisionCommon = Calvefen.Vision.Platform.Common

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Represents a Job Journal businessobject.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class JobJournal
        Inherits CalvefenTransactionBase(Of JobJournal, JobJournalLineList, JobJournalLine)
        Implements IJobJournalTransaction
        Implements ITransactionDocument
        Implements Core.ICloneAsNew

#Region " Shared Business Methods & Functions "

        ''' <summary>
        ''' Returns a <see cref="JobJournal">JobJournal</see> from a <see cref="ITransaction"/> instance.
        '''  </summary>
        ''' <param name="sourceObject">The <see cref="ITransaction"/> object data will be copied from.</param>
        ''' <param name="transactionNumber">The Transaction Number</param>
        ''' <returns>A <see cref="JobJournal">JobJournal</see> object.</returns>
        ''' <strongtype>JobJournal</strongtype>
        Public Overloads Shared Function GetObject(sourceObject As ITransaction, _
                                             transactionNumber As String) _
            As JobJournal

            ' Finds the journal id by its number; only the fixed table and column names are
            ' formatted into the SQL, while the number travels as a parameter, and the result is
            ' null when no row matches.
            Dim journalId As Integer? = _
                ScalarCommand.Execute(Of Integer?)( _
                    String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                  "                                                    WHERE {2} = @TransactionNumber", _
                                  "JobJournalId", _
                                  "[jc].[JobJournal]", _
                                  "JobJournalNumber"), _
                    "@TransactionNumber", transactionNumber)

            ' A matching number yields its id and loads through the id-based overload with the
            ' same source object; a number with no row raises DoesNotExistException instead of
            ' returning Nothing.
            If journalId.HasValue = True Then
                Return JobJournal.GetObject(sourceObject, journalId.Value)
            Else
                Throw New DoesNotExistException(GetType(JobJournal))
            End If

        End Function

#End Region

#Region " Overrides "

#Region " Properties "

        ''' <summary>
        ''' These PropertyInfo fields back the properties below through the field manager, and their
        ''' Name values are what CanWriteProperty and the business rules compare against.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _OffsetMethodProperty As PropertyInfo(Of Core.Enumerations.OffsetMethod) = RegisterProperty(Of Core.Enumerations.OffsetMethod)(Function(c) c.OffsetMethod)
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)

        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The same fixed value is returned for both SourceTransactionType and TransactionType in
        ''' the ITransactionDocument implementation.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType As Core.Enumerations.TransactionType
            Get
                Return CoreEnumerations.TransactionType.JobJournal
            End Get
        End Property

        ''' <summary>
        ''' This is only an alias, so reading or writing it touches TransactionNumber and the same
        ''' validation and numbering apply.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property JobJournalNumber As String
            Get
                Return TransactionNumber
            End Get
            Set(ByVal value As String)
                TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute caps the description at 50 characters through the platform validation
        ''' rules.
        ''' </summary>
        <Validation.StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Create and Fetch load this as ByOffset and CanWriteProperty refuses writes to it, so
        ''' through this object the value stays ByOffset.
        ''' </summary>
        Public Overloads Property OffsetMethod As Core.Enumerations.OffsetMethod _
            Implements IJobJournalTransaction.OffsetMethod
            Get
                Return GetProperty(Of Core.Enumerations.OffsetMethod)(_OffsetMethodProperty)
            End Get
            Set(ByVal value As Core.Enumerations.OffsetMethod)
                SetProperty(Of Core.Enumerations.OffsetMethod)(_OffsetMethodProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesDescription As Boolean _
            Implements IJobJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(Of Boolean)(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(_CopyPreviousLinesDescriptionProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesReference As Boolean _
            Implements IJobJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(Of Boolean)(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(_CopyPreviousLinesReferenceProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesDate As Boolean _
            Implements IJobJournalTransaction.CopyPreviousLinesDate
            Get
                Return GetProperty(Of Boolean)(_CopyPreviousLinesDateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(_CopyPreviousLinesDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This can be written only while CopyPreviousLinesReference is True, because
        ''' CanWriteProperty denies it otherwise, and IncrementReferenceAllowed clears it at update
        ''' time when copying is off.
        ''' </summary>
        Public Property IncrementReference As Boolean _
            Implements IJobJournalTransaction.IncrementReference
            Get
                Return GetProperty(Of Boolean)(_IncrementReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(_IncrementReferenceProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Gives the base class each distinct line transaction date once, so that each date is
        ''' checked a single time; lines of dates A, A, B produce the list A, B.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                Dim transactionDateList As New List(Of Date)

                For Each line As ITransactionLine In Me.Lines
                    ' Lines that are not JobJournalLine are skipped, and Contains is a linear
                    ' search, so the work grows with the square of the line count.
                    If TypeOf line Is JobJournalLine AndAlso Not transactionDateList.Contains(DirectCast(line, JobJournalLine).TransactionDate) Then
                        transactionDateList.Add(DirectCast(line, JobJournalLine).TransactionDate)
                    End If
                Next

                Return transactionDateList
            End Get
        End Property

        ''' <summary>
        ''' The base postings are added first, and then each line appends its own, so the posting
        ''' list follows line order after any header postings.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As Core.Transaction.AutoPostingList, _
                                                         ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            For Each line As JobJournalLine In Me.Lines
                line.AddGeneralLedgerPostings(AutoPostings, Postings)
            Next

        End Sub

        ''' <summary>
        ''' Processes the <see cref="JobJournal">JobJournal</see>.
        ''' </summary>
        ''' <exception cref="DataValidationException">Thrown if the transaction 
        ''' fails to validate.</exception>
        Protected Overrides Sub DoProcess()
            ' Rules run in the OnUpdate state, which is the only state where
            ' IncrementReferenceAllowed acts; a failed validation raises DataValidationException
            ' before anything is written.
            CheckRules(Validation.ValidationRuleState _
                               .OnUpdate)

            ' Lines are cast to ITransactionLine so MarkAsDirty can be called on each clean one,
            ' which makes UpdateChildren rewrite every line during posting and not only the edited
            ' ones.
            Me.Lines _
                .ToList _
                .ConvertAll(Of Core.Transaction.ITransactionLine)( _
                    Function(obj As JobJournalLine) As Core.Transaction.ITransactionLine
                        Return DirectCast(obj, Core.Transaction.ITransactionLine)
                    End Function) _
                .ForEach( _
                    Sub(obj As Core.Transaction.ITransactionLine)
                        If obj.IsDirty = False Then
                            obj.MarkAsDirty()
                        End If
                    End Sub)

            ' Passing True saves the header as posted, adds BatchNo and SequenceNo to the merge
            ' call and logs a Process action instead of Add or Edit.
            Me.DoInsertUpdate(True)
        End Sub

        ''' <summary>
        ''' Discards lines whose Job is 0, treating them as unused entry rows, while sending only
        ''' one change notification for the whole batch.
        ''' </summary>
        Public Overrides Sub ClearNewLines()

            ' The current setting is kept so the Finally block can restore it even when a removal
            ' throws; suppressing events avoids one ListChanged per removed line.
            Dim ReenableListChanged As Boolean = Me.Lines.RaiseListChangedEvents

            Try
                Me.Lines.RaiseListChangedEvents = False

                ' ToList copies the matches before any removal, so the list being enumerated is
                ' never modified; the Boolean returned by Remove is ignored.
                Call (From obj As JobJournalLine In Me.Lines
                      Where obj.Job = 0).ToList _
                                        .ForEach(Function(obj) Me.Lines.Remove(obj))

            Finally
                Me.Lines.RaiseListChangedEvents = ReenableListChanged
                ' A single PropertyHasChanged for Lines refreshes bindings after the bulk removal,
                ' and it is raised even when nothing was removed.
                Me.PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' With CopyPreviousLinesReference False, a request for IncrementReference returns False;
        ''' with it True, the base class decides, while OffsetMethod is always refused.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_OffsetMethodProperty.Name) Then Return False
            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso Me.CopyPreviousLinesReference = False Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Adds the duplicate check for automatically numbered transaction numbers, passing the
            ' number, id and automatic-flag properties together with the job journal table and its
            ' number and id columns for the lookup.
            ValidationRules.AddRule(Of JobJournal, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)( _
                AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
                New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                                             _IdProperty.Name, _
                                                                             _IsAutomaticProperty.Name, _
                                                                             "[jc].[JobJournal]", _
                                                                             "JobJournalNumber", _
                                                                             "JobJournalId", _
                                                                             Nothing))

            'Rule to prevent increment reference when copy previous reference options is set to false.
            ValidationRules.AddRule(Of JobJournal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Never fails validation and does nothing outside OnUpdate; at update time it clears
        ''' IncrementReference through LoadProperty, which avoids the CanWriteProperty check that
        ''' would deny the write in exactly this state.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(target As JobJournal, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.OnUpdate Then Return True

            'Make sure the Increment Reference property is false if Copy Previous Lines Reference is set to false.
            'This can happen if option is set to true on screen which triggers increment reference to be true then
            'subsequently setting the copy reference = false. 
            If target.CopyPreviousLinesReference = False Then target.LoadProperty(_IncrementReferenceProperty, False)

            Return True
        End Function

        ''' <summary>
        ''' Creates a new <see cref="JobJournal">JobJournal</see> object.
        ''' </summary>
        Private Sub New()
            'Prevent direct creation
        End Sub

        ''' <summary>
        ''' Overriden. See <see cref="BusinessBase.DataPortal_Create">BusinessBase.DataPortal_Create</see> 
        ''' for further details.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' A provisional id from GetNextId identifies the unsaved object, and the first insert
            ' replaces it with the id the merge procedure returns.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_LinesProperty, JobJournalLineList.NewList)
            LoadProperty(_OffsetMethodProperty, Core.Enumerations.OffsetMethod.ByOffset)
            LoadProperty(_CopyPreviousLinesDescriptionProperty, False)
            LoadProperty(_CopyPreviousLinesReferenceProperty, False)
            LoadProperty(_CopyPreviousLinesDateProperty, False)
            LoadProperty(_IncrementReferenceProperty, False)

            ' The base create runs after the journal's own defaults are loaded.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Overriden. See <see cref="BusinessBase.DataPortal_Fetch">BusinessBase.DataPortal_Fetch</see> 
        ''' for further details.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobJournal, Integer))

            ' The offset method is not read from the row, so every fetched journal is set to
            ' ByOffset before the reader is opened.
            LoadProperty(_OffsetMethodProperty, Core.Enumerations.OffsetMethod.ByOffset)

            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = connMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getJobJournal]"
                    cmd.Parameters.AddWithValue("@JobJournalId", criteria.Value)

                    ' The procedure returns the header row first and the lines in a second result
                    ' set, and a missing header raises DoesNotExistException.
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not reader.Read Then
                            Throw New DoesNotExistException(Me.GetType)

                        Else
                            With reader
                                LoadProperty(_IdProperty, .GetInteger("JobJournalId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("JobJournalNumber"))
                                ' IsAutomatic comes from the current numbering setting and not
                                ' from a stored column, so it can differ from how the number was
                                ' first produced.
                                If UseAutomaticNumbering = True Then
                                    LoadProperty(_IsAutomaticProperty, True)
                                End If
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                                LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                                LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                                LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))
                                ' A posted journal is marked processed so the base class treats it
                                ' as already posted.
                                If .GetBoolean("IsPosted") = True Then
                                    MyBase.MarkProcessed()
                                End If

                                'Audit Columns
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Moving to the next result set must happen before the lines are
                                ' read, and GetList must consume the reader inside this Using
                                ' block, before it is disposed.
                                .NextResult()
                                LoadProperty(_LinesProperty, JobJournalLineList.GetList(reader))

                                ' Fetch-state rules leave loaded values alone, because
                                ' IncrementReferenceAllowed returns at once outside OnUpdate.
                                CheckRules(Validation.ValidationRuleState _
                                                   .OnFetch)
                            End With
                        End If

                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Overriden. See <see cref="BusinessBase.DataPortal_Insert">BusinessBase.DataPortal_Insert</see> 
        ''' for further details.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share one routine with the posted flag False, wrapped in a
            ' TransactionScope so the header and child writes commit together.
            DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Overriden. See <see cref="BusinessBase.DataPortal_Update">BusinessBase.DataPortal_Update</see> 
        ''' for further details.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            ' Same path as insert; the merge procedure decides whether a row is added or changed,
            ' based on the id passed in.
            DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Overriden. See <see cref="BusinessBase.DataPortal_DeleteSelf">BusinessBase.DataPortal_DeleteSelf</see> 
        ''' for further details.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobJournal, Integer))

            ' The delete is logged before the procedure runs, using the id from the criteria
            ' rather than a loaded object.
            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd As SqlCommand = connMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobJournal]"

                    With cmd
                        .Parameters.AddWithValue("@JobJournalId", criteria.Value)
                        .ExecuteNonQuery()
                    End With

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Header save shared by insert, update and posting; IsPosted selects both the extra batch
        ''' parameters and the log action written after the save.
        ''' </summary>
        Private Sub DoInsertUpdate(IsPosted As Boolean)

            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = connMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobJournal]"

                    With cmd
                        ' The id is sent in and read back, so a new journal's provisional id can
                        ' be replaced by the stored one after the call.
                        Dim paramId As SqlParameter = .Parameters.AddWithValue("@JobJournalId", Me.Id)
                        paramId.Direction = ParameterDirection.InputOutput
                        ' Date.Now is only the value sent; the modified time kept afterwards is
                        ' whatever the procedure returns in this parameter.
                        Dim paramLastModified As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        paramLastModified.Direction = ParameterDirection.InputOutput

                        ' A number is drawn from the auto-number sequence only on the first save
                        ' of an automatic journal, so later saves keep the number it already has.
                        If IsAutomatic AndAlso IsNew Then LoadProperty(_TransactionNumberProperty, VisionCommon.TransactionAutoNumber.GetNext(Me.GetType))

                        .Parameters.AddWithValue("@JobJournalNumber", TransactionNumber)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)
                        .Parameters.AddWithValue("@CopyPreviousLinesDescription", Me.CopyPreviousLinesDescription)
                        .Parameters.AddWithValue("@CopyPreviousLinesReference", Me.CopyPreviousLinesReference)
                        .Parameters.AddWithValue("@CopyPreviousLinesDate", CopyPreviousLinesDate)
                        .Parameters.AddWithValue("@IncrementReference", Me.IncrementReference)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        ' BatchNo and SequenceNo come from the base class and are sent only when
                        ' posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If

                        .ExecuteNonQuery()

                        Me._LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' The audit fields are refreshed from the current user and the returned
                        ' timestamp, so the object matches the stored row without a refetch.
                        Me._LastModifiedDateTime = Convert.ToDateTime(paramLastModified.Value)

                        ' IsNew still reflects the state before this save, so the stored id and
                        ' creation audit values are taken only for a first insert.
                        If IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))
                            Me._CreatedBy = Me._LastModifiedBy
                            Me._CreationDateTime = Me._LastModifiedDateTime
                        End If

                        ' Process is logged for posting, Add for a first save and Edit for any
                        ' later save.
                        If IsPosted Then
                            'Update the Application Log
                            ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Process)
                        Else
                            'Update Application Log
                            ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew = True, ApplicationLogAction.Add, ApplicationLogAction.Edit))
                        End If

                        ' update child objects
                        FieldManager.UpdateChildren(Me)

                    End With
                End Using
            End Using

        End Sub

#End Region

#End Region

#Region " ITransactionDocument Implementation "

        ''' <summary>
        ''' No single account applies to a journal header, so the document account id is always 0.
        ''' </summary>
        Private ReadOnly Property IJobJournalTransaction_AccountId As Integer _
            Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The source and document transaction types both return the fixed job journal type.
        ''' </summary>
        Private ReadOnly Property IJobJournal_SourceTransactionType As CoreEnumerations.TransactionType _
            Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property IJobJournal_TransactionId As Integer _
            Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' The document reference is the transaction number itself.
        ''' </summary>
        Private ReadOnly Property IJobJournalTransaction_TransactionReference As String _
            Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property IJobJournal_TransactionType As CoreEnumerations.TransactionType _
            Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

#Region " ICloneAsNew Implementation "

        ''' <summary>
        ''' Turns a loaded journal into an unsaved copy: MarkNew makes the next save an insert, and
        ''' a fresh provisional id replaces the old one.
        ''' </summary>
        Private Sub CloneAsNew() _
            Implements Core.ICloneAsNew.CloneAsNew

            MyBase.MarkNew()
            Me.LoadProperty(_IdProperty, GetNextId)

            ' With automatic numbering, the number becomes the default placeholder text so a real
            ' number is drawn at the first save; otherwise it is cleared so a new one must be
            ' entered.
            If UseAutomaticNumbering = True Then
                LoadProperty(_TransactionNumberProperty, VisionCommon.TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If

            ' Rules are rechecked in the Fetch state, so IncrementReferenceAllowed changes nothing
            ' while the copy is prepared.
            CheckRules(Validation.ValidationRuleState.OnFetch)

        End Sub

#End Region

    End Class

End Namespace
