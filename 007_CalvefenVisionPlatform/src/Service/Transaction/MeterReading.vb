' Meter reading transaction document built on CalvefenTransactionBase: a header with description,
' number and four line-copy flags, plus a MeterReadingLineList of lines. Lines can be entered
' directly or imported from a DataTable; the import validates each row, applies it to a new line,
' and leaves only the failed rows in the table with an Error column. Saving and posting both go
' through DoInsertUpdate, which merges the header through one stored procedure and then saves the
' lines with FieldManager.UpdateChildren. Fetch reads the header and the lines from two result
' sets of one stored procedure, and validation adds a duplicate-number rule, an at-least-one-line
' rule and a rule that keeps IncrementReference tied to CopyPreviousLinesReference.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports System.Text
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security
Imports System.ComponentModel
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Runtime.CompilerServices

Namespace Service.Transaction
<Serializable()> _
Public NotInheritable Class MeterReading
    Inherits CalvefenTransactionBase(Of MeterReading, MeterReadingLineList, MeterReadingLine)
    Implements ITransactionDocument, ICloneAsNew


#Region " Business Properties and Methods "

    ''' <summary>
    ''' Id is read-only to callers; it is set by DataPortal_Create and CloneAsNew with GetNextId,
    ''' and replaced by the stored procedure's output value on the first insert.
    ''' </summary>
    Public Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(Of Integer)(_IdProperty)
        End Get
    End Property

#Region "Description"

    Public Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    ''' <summary>
    ''' Description is limited to 50 characters through the StringLength attribute.
    ''' </summary>
    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

#End Region

    Public Overrides ReadOnly Property TransactionType As Core.Enumerations.TransactionType
        Get
            Return Core.Enumerations.TransactionType.MeterReading
        End Get
    End Property

#Region "CopyPreviousLinesDescription"

    ''' <summary>
    ''' When this flag is off, CanWriteProperty blocks writes to IncrementReference and the
    ''' IncrementReferenceAllowed rule resets it to False.
    ''' </summary>
    Public Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
    Public Property CopyPreviousLinesDescription() As Boolean
        Get
            Return GetProperty(_CopyPreviousLinesDescriptionProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_CopyPreviousLinesDescriptionProperty, value)
        End Set
    End Property

#End Region
#Region "CopyPreviousLinesReference"

    Public Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
    Public Property CopyPreviousLinesReference() As Boolean
        Get
            Return GetProperty(_CopyPreviousLinesReferenceProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_CopyPreviousLinesReferenceProperty, value)
        End Set
    End Property

#End Region

#Region "CopyPreviousLinesDate"

    Public Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
    Public Property CopyPreviousLinesDate() As Boolean
        Get
            Return GetProperty(_CopyPreviousLinesDateProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_CopyPreviousLinesDateProperty, value)
        End Set
    End Property

#End Region

#Region "IncrementReference"

    Public Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)
    Public Property IncrementReference() As Boolean
        Get
            Return GetProperty(_IncrementReferenceProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncrementReferenceProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' An empty list means no dates are handed to the base class's date checks for this document
    ''' type.
    ''' </summary>
    Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
        Get
            Return New List(Of Date)
        End Get
    End Property

    ''' <summary>
    ''' Meter readings carry no account, so ITransactionDocument always sees account 0.
    ''' </summary>
    Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property SourceTransactionType As Core.Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
        Get
            Return TransactionType
        End Get
    End Property


    Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' The interface's reference is the document number, not the Description or a line reference.
    ''' </summary>
    Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
        Get
            Return TransactionNumber
        End Get
    End Property

    Private ReadOnly Property ITransactionDocument_TransactionType As Core.Enumerations.TransactionType Implements ITransactionDocument.TransactionType
        Get
            Return TransactionType
        End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' A line that has a service item (ServiceItem &gt; 0) but no service item meter
    ''' (ServiceItemMeter &lt;= 0) makes the whole document invalid before the base rules are
    ''' consulted; lines without a service item are not checked here.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            If Lines.Any(Function(obj) obj.ServiceItem > 0 AndAlso obj.ServiceItemMeter <= 0) Then
                Return False
            End If

            Return MyBase.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Lines whose ServiceItem is 0 are removed. List-changed events are switched off during the
    ''' removals and the earlier setting is restored in Finally, so the change handlers do not fire
    ''' once per removed line.
    ''' </summary>
    Public Overrides Sub ClearNewLines()
        Dim oldRaiseListChangedEvents = Lines.RaiseListChangedEvents
        Try
            Lines.RaiseListChangedEvents = False
            Lines.Where(Function(obj) obj.ServiceItem = 0).ToList.ForEach(Sub(obj) Lines.Remove(obj))
        Finally
            Lines.RaiseListChangedEvents = oldRaiseListChangedEvents
        End Try
    End Sub

    ''' <summary>
    ''' Posting path: rules are checked with the OnUpdate state, then each clean line is marked
    ''' dirty so UpdateChildren writes every line again, and the header is saved with IsPosted True,
    ''' which also sends BatchNo and SequenceNo.
    ''' </summary>
    Protected Overrides Sub DoProcess()
        CheckRules(ValidationRuleState.OnUpdate)

        Lines.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())

        DoInsertUpdate(True)
    End Sub

    ''' <summary>
    ''' The Lines property-changed notification is raised only while the list raises events, so a
    ''' bulk import or ClearNewLines does not raise it once per line; ImportTransactionLines raises
    ''' it once itself after restoring events.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If Lines.RaiseListChangedEvents Then
            If TypeOf e.ChildObject Is MeterReadingLineList OrElse
               TypeOf e.ChildObject Is MeterReadingLine Then
                PropertyHasChanged(_LinesProperty.Name)
            End If
        End If

    End Sub

#End Region

#Region " Methods "

#Region "Import"

    Private Class ImportFormat

    End Class

    Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
        Get
            ' VB gives AndAlso priority over OrElse, so this reads as (AllowWriteAfterProcess
            ' AndAlso IsProcessed) OrElse Not IsProcessed, all of that AndAlso Lines being
            ' writable. An unprocessed document can import; a processed one only when writing
            ' after processing is allowed.
            Return (AllowWriteAfterProcess AndAlso IsProcessed OrElse Not IsProcessed) AndAlso CanWriteProperty("Lines")
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty table with the expected import columns; only ServiceItem and Meter are
    ''' required by ValidateDataTable, the others are optional.
    ''' </summary>
    Public Overrides Function ImportTransactionLinesLayout() As DataTable

        Dim dataTable As New DataTable
        With dataTable
            .Columns.Add("ServiceItem", GetType(String))
            .Columns.Add("Meter", GetType(String))
            .Columns.Add("Description", GetType(String))
            .Columns.Add("Reference", GetType(String))
            .Columns.Add("Reading", GetType(Decimal))
            .Columns.Add("ReadingDate", GetType(DateTime))
        End With
        Return dataTable

    End Function

    ''' <summary>
    ''' Collects each missing required column with a trailing comma and removes the last comma
    ''' before throwing. With both columns absent the list builds as "ServiceItem,Meter," and the
    ''' message ends with "ServiceItem,Meter".
    ''' </summary>
    Private Sub ValidateDataTable(lines As DataTable)
        Dim columns As DataColumnCollection = lines.Columns

        Dim missingColumns As String = ""

        If Not columns.Contains("ServiceItem") Then
            missingColumns = String.Format("{0}{1},", missingColumns, "ServiceItem")
        End If
        If Not columns.Contains("Meter") Then
            missingColumns = String.Format("{0}{1},", missingColumns, "Meter")
        End If
        ' An empty list means both required columns exist and nothing is thrown.
        If Not String.IsNullOrWhiteSpace(missingColumns) Then
            Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}",
                                               Environment.NewLine,
                                               missingColumns.Substring(0,
                                                               missingColumns.Length - 1)))
        End If
    End Sub

    ''' <summary>
    ''' Import works row by row through a reader over the table. Parse errors for a row are
    ''' collected in that row's StringBuilder; a row that parses cleanly becomes a new line. A
    ''' successful row is deleted from the table, a failed one keeps its error text in the added
    ''' Error column. Nothing happens when CanImportTransactionLines is False.
    ''' </summary>
    Public Overrides Sub ImportTransactionLines(transactionLines As System.Data.DataTable)

        If CanImportTransactionLines Then
            ValidateDataTable(transactionLines)

            ' Both lookup dictionaries are loaded once and passed to ParseInteger for each row,
            ' which turns the ServiceItem and Meter text into ids.
            Dim serviceItemList = ServiceItemLookupInfoList.GetDictionary
            Dim meterList = MeterLookupInfoList.GetDictionary

            'Create an error column.
            Dim err As New DataColumn("Error", GetType(System.String))
            ' The Error column is added to the caller's table, so after the import that table
            ' holds the rejected rows together with their messages.
            transactionLines.Columns.Add(err)
            ' rowIndex points at the table row that matches the current reader row. It moves
            ' forward only when a row stays in the table; after a removal the next row has moved
            ' down into the same index.
            Dim rowIndex As Integer = 0
            Dim oldRaiseListChangedEvents = Lines.RaiseListChangedEvents
            Try
                ' Events stay off for the whole loop and are restored in Finally even if the
                ' reader throws.
                Lines.RaiseListChangedEvents = False
                ' Declared outside the loop, and cleared before each AddNew so that it never
                ' holds the previous row's line.
                Dim ml As MeterReadingLine = Nothing
                Using dr = New ExtendedSafeDataReader(transactionLines.CreateDataReader())
                    Do While dr.Read

                        Dim sb As New StringBuilder
                        sb.Clear()

                        Try

                            Dim serviceItemError As String = ""
                            Dim serviceItem As Nullable(Of Integer) =
                                   dr.ParseInteger("ServiceItem",
                                                   sb,
                                                   serviceItemList,
                                                   serviceItemError,
                                                   True,
                                                   Nothing,
                                                   "",
                                                   "")

                            Dim meterError As String = ""
                            Dim meter As Nullable(Of Integer) = dr.ParseInteger("Meter",
                                                                                sb,
                                                                                meterList,
                                                                                meterError,
                                                                                True,
                                                                                Nothing,
                                                                                "",
                                                                                "")
                            Dim Description As String = dr.ParseString("Description",
                                                                      sb,
                                                                      False,
                                                                      Nothing,
                                                                      "",
                                                                      "")
                            Dim Reference As String = dr.ParseString("Reference",
                                                                     sb,
                                                                     False,
                                                                     Nothing,
                                                                     "",
                                                                     "")

                            Dim Reading As Decimal? = dr.ParseDecimal("Reading",
                                                                      sb,
                                                                      False,
                                                                      Nothing,
                                                                      "",
                                                                      "")
                            Dim ReadingDate As Date? = dr.ParseDate("ReadingDate",
                                                                    sb,
                                                                    False,
                                                                    Nothing,
                                                                    "",
                                                                    "")

                            ' Values are applied only when all six parse calls left the builder
                            ' empty; otherwise no line is created and the parse errors go to the
                            ' Error column.
                            If sb.Length <= 0 Then
                                Try
                                    ' Reset before AddNew so the Catch below never removes a line
                                    ' that belongs to an earlier, already accepted row.
                                    ml = Nothing
                                    ml = Lines.AddNew

                                    ' Each field is assigned only when CheckReadOnly returns True;
                                    ' the builder is passed in, so a field that cannot be written
                                    ' can leave a message that makes the row fail below.
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "ServiceItem",
                                                     ml,
                                                     serviceItem,
                                                     serviceItemError,
                                                     "") Then
                                        ml.ServiceItem = serviceItem.Value
                                    End If
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "Meter",
                                                     ml,
                                                     meter,
                                                     meterError,
                                                     "") Then
                                        ml.Meter = meter.Value
                                    End If
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "Reference",
                                                     ml,
                                                     Reference,
                                                     "",
                                                     "") Then
                                        ml.Reference = Reference
                                    End If
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "Description",
                                                     ml,
                                                     Description,
                                                     "",
                                                     "") Then
                                        ml.Description = Description
                                    End If
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "ReadingDate",
                                                     ml,
                                                     ReadingDate,
                                                     "",
                                                     "") Then
                                        ml.ReadingDate = ReadingDate.Value
                                    End If
                                    If CommonCommands.CheckReadOnly(sb,
                                                     "Reading",
                                                     ml,
                                                     Reading,
                                                     "",
                                                     "") Then
                                        ml.Reading = Reading.Value
                                    End If

                                    ' An empty builder means every assignment went through: the
                                    ' row is removed from the table and the line is kept.
                                    ' Otherwise the half-filled line is removed again. For rows A
                                    ' (good), B (bad), C (good), A is removed at index 0, B stays
                                    ' at 0 with its error and moves the index to 1, C is removed
                                    ' at 1, and the table ends with only B.
                                    If sb.Length = 0 Then
                                        transactionLines.Rows.RemoveAt(rowIndex)
                                    Else
                                        Lines.Remove(ml)
                                    End If

                                Catch ex As System.Exception
                                    ' An exception from AddNew or a setter also removes the new
                                    ' line, and its message becomes part of the row's error text.
                                    If ml IsNot Nothing Then Lines.Remove(ml)
                                    sb.AppendLine(ex.Message)
                                End Try

                            End If

                        Catch ex As System.Exception
                            ' Exceptions from the parse calls are reported against the row in the
                            ' same way.
                            sb.AppendLine(ex.Message)
                        End Try

                        ' Only failed rows get an Error value and move rowIndex forward.
                        If sb.Length > 0 Then
                            transactionLines.Rows(rowIndex).Item(err) = sb.ToString()
                            rowIndex += 1
                        End If

                    Loop
                End Using

            Finally
                Lines.RaiseListChangedEvents = oldRaiseListChangedEvents
                ' One Lines change notification replaces the per-line events that were switched
                ' off during the loop.
                PropertyHasChanged(_LinesProperty.Name)
            End Try

            ' Edits made by the import are committed to the object's edit level.
            MyBase.ApplyEdit()

        End If

    End Sub

#End Region

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' IncrementReference is read-only while CopyPreviousLinesReference is off; every other
        ' property falls through to the base permission check.
        If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso Not CopyPreviousLinesReference Then
            Return False
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The duplicate transaction number check runs against the [sv].[MeterReading] table, using
        ' MeterReadingNumber for the number column and MeterReadingId for the id, along with the
        ' document's own Id and IsAutomatic values.
        ValidationRules.AddRule(Of MeterReading, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[sv].[MeterReading]", "MeterReadingNumber", "MeterReadingId", Nothing))

        ' Tied to CopyPreviousLinesReference, so the rule runs each time that flag changes.
        ValidationRules.AddRule(Of MeterReading)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)

        ' Checked whenever Lines changes, which includes the change notifications raised by
        ' OnChildChanged and ImportTransactionLines.
        ValidationRules.AddRule(Of MeterReading)(AddressOf AtLeastOneLineRequired, _LinesProperty)

    End Sub

    Private Shared Function AtLeastOneLineRequired(ByVal target As MeterReading, e As RuleArgs) As Boolean

        e.Description = "At least one line is required."

        ' An empty document is broken with the message above; one or more lines of any content
        ' pass.
        Return target.Lines.Count > 0

    End Function


    Private Shared Function IncrementReferenceAllowed(ByVal target As MeterReading, e As RuleArgs) As Boolean

        ' Acts only when RuleState is None, so checks run with the OnFetch or OnUpdate state leave
        ' the stored IncrementReference value untouched.
        If target.RuleState <> ValidationRuleState.None Then Return True

        If Not target.CopyPreviousLinesReference Then
            ' LoadProperty sets the value without going through CanWriteProperty, which would
            ' refuse the write at this point because reference copying is off.
            target.LoadProperty(_IncrementReferenceProperty, False)
        End If

        ' This rule never reports a broken rule; it only keeps the two flags consistent.
        Return True

    End Function

    Private Sub New()
        ' Private constructor to prevent implicit creational instantiating
    End Sub

#End Region

#Region " DataPortal "

    ''' <summary>
    ''' Loads the stored document by id through the base GetObject and returns it cloned as a new
    ''' document, ready to be saved as a separate transaction.
    ''' </summary>
    Public Shared Function FetchAndClone(sourceObject As ITransaction, transactionId As Integer) As MeterReading
        Return ObjectCloner.CloneAsNew(Of MeterReading)(CalvefenTransactionBase(Of MeterReading, MeterReadingLineList, MeterReadingLine).GetObject(sourceObject, transactionId))
    End Function

    Public Shared Overloads Function GetObject(sourceObject As ITransaction, ByVal number As String) As MeterReading
        ' Table and column names are fixed literals in the format string; the number itself is
        ' sent as the @Number parameter. A null scalar means no document has that number.
        Dim meterReadingId = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Number", "MeterReadingId", "[sv].[MeterReading]", "MeterReadingNumber"), "@Number", number)

        If meterReadingId IsNot Nothing Then
            Return GetObject(sourceObject, CInt(meterReadingId))
        End If

        ' Reached only when no row matched the number.
        Throw New DoesNotExistException(GetType(MeterReading))
    End Function

    Protected Overrides Sub DataPortal_Create()
        ' New documents get an id from GetNextId and an empty line list, and all four copy and
        ' increment flags start as True before the base create logic runs.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_LinesProperty, MeterReadingLineList.NewList)
        LoadProperty(_CopyPreviousLinesDescriptionProperty, True)
        LoadProperty(_CopyPreviousLinesReferenceProperty, True)
        LoadProperty(_CopyPreviousLinesDateProperty, True)
        LoadProperty(_IncrementReferenceProperty, True)
        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' The stored procedure returns the header in the first result set and the lines in the second,
    ''' and both are read through the same reader.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MeterReading, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getMeterReading]"
                cmd.Parameters.AddWithValue("@MeterReadingId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        ' No header row means the id does not exist.
                        If Not .Read() Then
                            Throw New DoesNotExistException(GetType(MeterReading))
                        End If

                        LoadProperty(_IdProperty, .GetInteger("MeterReadingId"))
                        LoadProperty(_TransactionNumberProperty, .GetString("MeterReadingNumber"))

                        ' IsAutomatic is set from the current numbering setting, not from stored
                        ' data; when automatic numbering is off it keeps its default.
                        If UseAutomaticNumbering Then
                            LoadProperty(_IsAutomaticProperty, True)
                        End If

                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                        LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                        LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                        LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))

                        ' A posted document is marked processed, which CanImportTransactionLines
                        ' and the base class then take into account.
                        If .GetBoolean("IsPosted") Then
                            MarkProcessed()
                        End If

                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        ' Moves the reader to the lines result set before the list reads from it.
                        .NextResult()

                        LoadProperty(_LinesProperty, MeterReadingLineList.GetList(dr))
                    End With
                End Using
            End Using

            ' Rules are checked with the OnFetch state after the reader is closed, so
            ' IncrementReferenceAllowed does not rewrite the loaded flags.
            CheckRules(ValidationRuleState.OnFetch)
        End Using

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        ' Plain saves, new or existing, always go through DoInsertUpdate with IsPosted False; only
        ' DoProcess posts.
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of MeterReading, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The delete is logged before the stored procedure runs, inside the same transaction
            ' scope.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteMeterReading]"

                With cmd.Parameters
                    .AddWithValue("@MeterReadingId", criteria.Value)
                End With

                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' A merge procedure handles both insert and update. The IsPosted argument decides the posted
    ''' flag, whether BatchNo and SequenceNo are sent, and which log action is written.
    ''' </summary>
    Private Sub DoInsertUpdate(IsPosted As Boolean)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeMeterReading]"

                With cmd.Parameters
                    ' InputOutput: the current Id goes in, and for a new record the id assigned by
                    ' the database comes back and replaces it below.
                    Dim parId = .AddWithValue("@MeterReadingId", Id)
                    parId.Direction = ParameterDirection.InputOutput

                    ' Now is sent as the modification time, and the database value that comes back
                    ' is stored in _LastModifiedDateTime after the call.
                    Dim parLastModifiedOn = .AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput

                    ' An automatic number is drawn only for a new document, just before the number
                    ' parameter is added, so an existing document keeps its number.
                    If IsAutomatic AndAlso IsNew Then
                        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    .AddWithValue("@MeterReadingNumber", TransactionNumber)
                    .AddWithValue("@Description", Description)
                    .AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    .AddWithValue("@IsPosted", IsPosted)
                    .AddWithValue("@CopyPreviousLinesDescription", CopyPreviousLinesDescription)
                    .AddWithValue("@CopyPreviousLinesReference", CopyPreviousLinesReference)
                    .AddWithValue("@CopyPreviousLinesDate", CopyPreviousLinesDate)
                    .AddWithValue("@IncrementReference", IncrementReference)
                    ' BatchNo and SequenceNo are sent only when posting; a plain save sends DBNull
                    ' for both.
                    .AddWithValue("@BatchNo", IIf(IsPosted, BatchNo, DBNull.Value))
                    .AddWithValue("@SequenceNo", IIf(IsPosted, SequenceNo, DBNull.Value))
                    .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()
                    _LastModifiedDateTime = DirectCast(parLastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' IsNew is still True here after the insert, so the returned id is loaded and
                    ' the creation fields copy the modification fields from this same call.
                    If IsNew Then
                        LoadProperty(_IdProperty, DirectCast(parId.Value, Integer))
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End With

                ' IsNew is read before the object is marked old, so a first save logs Create and
                ' later saves log Update; posting always logs Process.
                If IsPosted Then
                    ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Process)
                Else
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End If

                ' Lines are saved after the header, while the connection from ConnectionManager is
                ' still open, so they are written with the id the header now has.
                FieldManager.UpdateChildren(Me)
            End Using

        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Turns a loaded document into a new unsaved one: MarkNew, a fresh id, and a number reset to
    ''' the automatic default text or to an empty string, depending on UseAutomaticNumbering.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MyBase.MarkNew()
        LoadProperty(_IdProperty, GetNextId())

        If UseAutomaticNumbering Then
            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
            LoadProperty(_IsAutomaticProperty, True)
        Else
            LoadProperty(_TransactionNumberProperty, String.Empty)
        End If

        ' The OnFetch rule state keeps IncrementReferenceAllowed from changing the copied flags.
        CheckRules(ValidationRuleState.OnFetch)

    End Sub


End Class
End Namespace
