' Provides the service journal transaction as a CSLA business object: a header with line pre-fill
' settings, a list of journal lines, and database load, save, post and delete through stored
' procedures. Fetch reads the header row and then a second result set as lines; insert, update and
' processing all go through DoInsertUpdate, which differs only by the posted flag. Processing
' validates first and marks every line dirty so all lines are rewritten with the header. Rule
' checks run under a rule state, and IncrementReferenceAllowed uses the fetch state to clear
' IncrementReference when reference copying is off, matching the write rule in CanWriteProperty.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Service.Transaction

    ''' <summary>
    ''' Represents an instance of a Service Journal
    ''' </summary>
    <Serializable()>
    Partial Public NotInheritable Class ServiceJournal
        Inherits CalvefenTransactionBase(Of ServiceJournal, ServiceJournalLineList, ServiceJournalLine)
        Implements IServiceJournalTransaction
        Implements ITransactionDocument
        Implements ICloneAsNew


#Region " Properties & Methods "

        #Region " Fields "
        ''' <summary>
        ''' Managed property registrations; values live in the CSLA field manager, where SetProperty
        ''' applies write checks and change notification while LoadProperty sets values directly
        ''' during data access.
        ''' </summary>
        Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)
        ''' <summary>
        ''' OffsetMethod is loaded as ByOffset on create and fetch and is not passed to or read from
        ''' the database here, so it is not persisted.
        ''' </summary>
        Private Shared ReadOnly _OffsetMethodProperty As PropertyInfo(Of Enumerations.OffsetMethod) = RegisterProperty(Of Enumerations.OffsetMethod)(Function(c) c.OffsetMethod)
        #End Region


        ''' <summary>
        ''' Holds a value from GetNextId on new objects until the first insert replaces it with the
        ''' key returned by the merge procedure.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed value, also returned by both transaction type members of ITransactionDocument.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                Return Core.Enumerations.TransactionType.ServiceJournal
            End Get
        End Property

        ''' <summary>
        ''' Yet another transaction number property
        ''' </summary>
        ''' <value></value>
        ''' <remarks>This obsolete version of the property can be removed in the future</remarks>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property ServiceJournalNumber() As String
            Get
                ' Forwards to TransactionNumber, so both names read and write the same stored
                ' value.
                Return TransactionNumber
            End Get
            Set(ByVal Value As String)
                TransactionNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Declares a 50 character limit on the description.
        ''' </summary>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property

        Public Property OffsetMethod() As Enumerations.OffsetMethod Implements IServiceJournalTransaction.OffsetMethod
            Get
                Return GetProperty(_OffsetMethodProperty)
            End Get
            Set(ByVal Value As Enumerations.OffsetMethod)
                ' Writes through SetProperty are refused because CanWriteProperty returns False
                ' for this property; only LoadProperty in the data access code sets it.
                SetProperty(_OffsetMethodProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Set this property to True if you want 
        ''' to automatically complete the Description property 
        ''' in new lines with the same value from the
        ''' previously entered line.
        ''' </summary>
        ''' <value>True/False (Default is False)</value>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Property CopyPreviousLinesDescription() As Boolean Implements IServiceJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Set this property to True if you want 
        ''' to automatically complete the Reference property 
        ''' in new lines with the same value from the
        ''' previously entered line.
        ''' </summary>
        ''' <value>True/False (Default is False)</value>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Property CopyPreviousLinesReference() As Boolean Implements IServiceJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                ' While this is False, CanWriteProperty denies writes to IncrementReference.
                SetProperty(_CopyPreviousLinesReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set this property to True if you want 
        ''' to automatically complete the Date property 
        ''' in new lines with the same value from the
        ''' previously entered line.
        ''' </summary>
        ''' <value>True/False (Default is False)</value>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Property CopyPreviousLinesDate() As Boolean Implements IServiceJournalTransaction.CopyPreviousLinesDate
            Get
                Return GetProperty(_CopyPreviousLinesDateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set this property to True (and CopyPreviousLinesReferences = True) if you want 
        ''' to automatically increment the Reference property 
        ''' in new lines.
        ''' </summary>
        ''' <value>True/False (Default is False)</value>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Public Property IncrementReference() As Boolean Implements IServiceJournalTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                ' Writable only while CopyPreviousLinesReference is True; after a fetch the rule
                ' resets it to False if reference copying is off.
                SetProperty(_IncrementReferenceProperty, value)
            End Set
        End Property

#End Region

#Region " Business Methods "


        ''' <summary>
        ''' Yields each distinct line date once, in order of first appearance, skipping items that
        ''' are not ServiceJournalLine; for lines dated 1 March, 1 March and 3 March it returns two
        ''' dates.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As System.Collections.Generic.IEnumerable(Of Date)
            Get
                ' Return all the unique dates that a are mentioned in the lines
                Dim uniqueDates As New List(Of Date)
                For Each cline As ITransactionLine In Lines
                    If (TypeOf cline Is ServiceJournalLine) AndAlso Not uniqueDates.Contains(CType(cline, ServiceJournalLine).TransactionDate) Then
                        uniqueDates.Add(CType(cline, ServiceJournalLine).TransactionDate)
                    End If
                Next
                Return uniqueDates
            End Get
        End Property

        ''' <summary>
        ''' Base postings are added first, then each line appends its own, so the shared Postings
        ''' list holds header entries before line entries in line order.
        ''' </summary>
        Protected Overloads Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' The loop variable is typed, so an item in Lines that is not a ServiceJournalLine
            ' raises an InvalidCastException.
            For Each Line As ServiceJournalLine In Lines
                ' Add the 0..* GL Postings for each line
                Line.AddGeneralLedgerPostings(AutoPostings, Postings)
            Next

        End Sub

        ''' <summary>
        ''' Posting path: validate under the update rule state, force every line dirty so
        ''' FieldManager.UpdateChildren rewrites all of them, then save the header as posted.
        ''' </summary>
        Protected Overloads Overrides Sub DoProcess()
            CheckRules(ValidationRuleState.OnUpdate)

            ' Lines are converted to ITransactionLine to reach MarkAsDirty through the interface;
            ' ToList builds a separate list, so the ForEach walks that copy rather than the live
            ' collection.
            Lines.ToList().ConvertAll(Function(obj As ServiceJournalLine) As ITransactionLine
                                          Return obj
                                      End Function).ForEach(Sub(obj As ITransactionLine)
                                                                If Not obj.IsDirty Then
                                                                    obj.MarkAsDirty()
                                                                End If
                                                            End Sub)
            ' Passing True sends BatchNo and SequenceNo and logs the save as a Process action
            ' instead of an insert or update.
            DoInsertUpdate(True)
        End Sub


        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

        End Sub

        Public Sub ImportXLS(ByVal filePath As String)

        End Sub

#Region " Common Service Journals "


        ''' <summary>
        ''' Property-level write permission used by SetProperty and by bound user interfaces.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' OffsetMethod is never writable through the public setter.
            If propertyName.Equals(_OffsetMethodProperty.Name) Then
                Return False
            End If

            ' IncrementReference only makes sense when the reference is copied from the previous
            ' line, so it is locked while that flag is False.
            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso Not CopyPreviousLinesReference Then
                Return False
            End If

            ' All other properties use the base permission rules.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Rejects a duplicate automatic number by passing the shared rule the number property,
            ' the names of the Id and IsAutomatic properties, and the table and column names
            ' holding the number and key; these names must match the ones used in GetObject and
            ' the stored procedures.
            ValidationRules.AddRule(Of ServiceJournal, NoAutoNumberDuplicatesAllowedArgs)(
                AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                New NoAutoNumberDuplicatesAllowedArgs(
                                    _TransactionNumberProperty,
                                    _IdProperty.Name,
                                    _IsAutomaticProperty.Name,
                                    "[sv].[ServiceJournal]",
                                    "ServiceJournalNumber",
                                    "ServiceJournalId",
                                    Nothing))

            ' Attached to CopyPreviousLinesReference, so it runs when that flag changes and
            ' whenever CheckRules runs, but it only acts under the fetch rule state.
            ValidationRules.AddRule(Of ServiceJournal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only through the data portal and factory methods.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' Resolves a journal number to its key with a parameterised scalar query, then loads
        ''' through the key-based overload; when no row matches the query yields Nothing and
        ''' DoesNotExistException is thrown.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As ServiceJournal

            Dim ServiceJournalId As Integer? =
                  ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                                                   "ServiceJournalId",
                                                                   "[sv].[ServiceJournal]",
                                                                   "ServiceJournalNumber"),
                                                               "@TransactionNumber",
                                                               transactionNumber)
            If ServiceJournalId.HasValue Then

                Return GetObject(sourceObject, ServiceJournalId.Value)
            Else
                Throw New DoesNotExistException(GetType(ServiceJournal))
            End If

        End Function

#Region " Data Access "

        ''' <summary>
        ''' Used by Csla to create a new instance of the object 
        ''' and initialise its default values.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DataPortal_Create()

            ' Temporary key used until the first insert returns the database key.
            LoadProperty(_IdProperty, GetNextId)
            ' A new journal starts with an empty line list.
            LoadProperty(_LinesProperty, ServiceJournalLineList.NewList)
            ' Always defaults to by % as the offset will always add up to 100% if set to by $ as the last line will contain the difference.
            LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)
            ' All pre-fill options default to off.
            LoadProperty(_CopyPreviousLinesDescriptionProperty, False)
            LoadProperty(_CopyPreviousLinesReferenceProperty, False)
            LoadProperty(_CopyPreviousLinesDateProperty, False)
            LoadProperty(_IncrementReferenceProperty, False)
            ' Base initialisation runs after these defaults are loaded.
            MyBase.DataPortal_Create()
        End Sub


        ''' <summary>
        ''' Used by Csla to populate an instance of this object with data from the database
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceJournal, Integer))

            ' Set before reading because the offset method is not stored with the journal.
            LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)

            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceJournal]"
                    cmd.Parameters.AddWithValue("@ServiceJournalId", criteria.Value)

                    ' The stored procedure returns the header row followed by the line rows; the
                    ' wrapped reader reads columns by name.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("ServiceJournalId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("ServiceJournalNumber"))
                                ' IsAutomatic follows the current numbering setting rather than a
                                ' stored column; with automatic numbering off it keeps its
                                ' default.
                                If UseAutomaticNumbering Then
                                    LoadProperty(_IsAutomaticProperty, True)
                                End If
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                                LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                                LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                                LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))

                                ' A journal stored as posted is marked processed.
                                If .GetBoolean("IsPosted") Then
                                    MarkProcessed()
                                End If

                                ' Audit values go straight to their backing fields rather than
                                ' through managed properties.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Moves the reader to the line result set; GetList must read only
                                ' after this or it would see the header row.
                                .NextResult()

                                LoadProperty(_LinesProperty, ServiceJournalLineList.GetList(dr))


                            End With
                            ' The fetch rule state lets IncrementReferenceAllowed clear
                            ' IncrementReference on journals whose reference copying is off.
                            CheckRules(ValidationRuleState.OnFetch)
                        Else
                            ' No header row for the key means the journal does not exist.
                            Throw New DoesNotExistException(GetType(ServiceJournal))
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Used by Csla to persist the state of a new instance of this object to the database
        ''' </summary>
        ''' <remarks></remarks>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()

            ' Inserts and updates share the merge procedure with IsPosted False; the transaction
            ' scope covers the header and child line saves together.
            DoInsertUpdate(False)

        End Sub


        ''' <summary>
        ''' Used by Csla to persist the state of an existing instance of this object to the database
        ''' </summary>
        ''' <remarks></remarks>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()

            ' Same path as insert; the merge procedure decides between insert and update by the
            ' key sent.
            DoInsertUpdate(False)

        End Sub


        ''' <summary>
        ''' Used by Csla to delete the state of an instance of this object from the database
        ''' </summary>
        ''' <remarks></remarks>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceJournal, Integer))

            ' The delete log entry is written before the delete command, inside the same
            ' transaction scope.
            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceJournal]"

                    With cmd
                        .Parameters.AddWithValue("@ServiceJournalId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(IsPosted As Boolean)
            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceJournal]"

                    With cmd
                        ' Input and output: a new journal sends its temporary key and reads back
                        ' the database key below.
                        Dim pID As SqlParameter = .Parameters.AddWithValue("@ServiceJournalId", Id)
                        pID.Direction = ParameterDirection.InputOutput
                        ' The current local time is sent and the value returned by the procedure
                        ' is read back, so the object keeps the stored timestamp.
                        Dim pLastModifiedOn As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        pLastModifiedOn.Direction = ParameterDirection.InputOutput

                        ' An automatic number is drawn only on the first save of a new journal,
                        ' replacing the default text set at creation or clone; saved journals keep
                        ' their number.
                        If IsAutomatic AndAlso IsNew Then
                            LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetNext(Me.GetType()))
                        End If

                        .Parameters.AddWithValue("@ServiceJournalNumber", TransactionNumber)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)
                        .Parameters.AddWithValue("@CopyPreviousLinesDescription", CopyPreviousLinesDescription)
                        .Parameters.AddWithValue("@CopyPreviousLinesReference", CopyPreviousLinesReference)
                        .Parameters.AddWithValue("@CopyPreviousLinesDate", CopyPreviousLinesDate)
                        .Parameters.AddWithValue("@IncrementReference", IncrementReference)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                        ' Batch and sequence numbers are sent only when posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If
                        .ExecuteNonQuery()

                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = CType(pLastModifiedOn.Value, DateTime)

                        ' IsNew still shows the state before this save, so only a first save takes
                        ' the returned key and copies the modification audit values into the
                        ' creation values.
                        If IsNew Then
                            LoadProperty(_IdProperty, CType(pID.Value, Integer))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        If IsPosted Then
                            ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Process)
                        Else
                            ' Log action: Process when posting, otherwise Insert for a new journal
                            ' and Update for an existing one.
                            ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                        End If

                        ' Lines are saved after the header so they can use the key assigned above,
                        ' on the same connection and transaction.
                        FieldManager.UpdateChildren(Me)
                    End With
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region " ITransactionDocument "

        ''' <summary>
        ''' A service journal has no single account, so 0 is reported.
        ''' </summary>
        Private ReadOnly Property IDoc_AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Both transaction type members report the fixed service journal type.
        ''' </summary>
        Private ReadOnly Property IDoc_SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Exposes the journal key and number as the document identity.
        ''' </summary>
        Private ReadOnly Property IDoc_TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IDoc_TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return TransactionNumber
            End Get
        End Property

        Private ReadOnly Property IDoc_TransactionType As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

#End Region


#Region "Implementation of ICloneAsNew"

        ''' <summary>
        ''' Turns a loaded journal into a new one so the next save inserts it: marks it new, gives
        ''' it a fresh temporary key and resets the number.
        ''' </summary>
        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()

            LoadProperty(_IdProperty, GetNextId)

            ' if we are using automatic transaction numbers generate a new one, else clear out any existing number
            If UseAutomaticNumbering Then
                ' Placeholder text only; DoInsertUpdate replaces it with a real number on the
                ' first save because the journal is automatic and new.
                LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                ' Without automatic numbering the user must enter a new number.
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If

            ' Rechecks rules under the fetch state so the IncrementReference reset applies to the
            ' copy as well.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

        ''' <summary>
        ''' Always returns True, so it never records a broken rule; its only effect is the reset
        ''' below.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(target As ServiceJournal, e As Csla.Validation.RuleArgs) As Boolean
            ' Outside the fetch state the rule does nothing, leaving user edits alone.
            If target.RuleState <> ValidationRuleState.OnFetch Then Return True
            ' Example: a stored journal with CopyPreviousLinesReference False and
            ' IncrementReference True loads with IncrementReference False; LoadProperty is used
            ' because CanWriteProperty would deny a normal write in this state.
            If Not target.CopyPreviousLinesReference Then
                ' reset to default value
                target.LoadProperty(_IncrementReferenceProperty, False)
            End If
            Return True
        End Function

    End Class

End Namespace
