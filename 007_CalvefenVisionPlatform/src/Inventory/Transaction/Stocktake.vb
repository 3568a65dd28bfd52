' Models a product stocktake: a header holding count options, plus lines with counted quantities,
' loaded from and saved to the [ic] stored procedures. A new stocktake comes from NewObject, whose
' criteria carry the options to DataPortal_Create, which builds the lines from a product list.
' Fetch reads the header and lines from one reader. Insert and Update save without posting, while
' DoProcess posts through the same DoInsertUpdate routine and pushes the posting flag down to the
' lines. Once posted, CanWriteProperty blocks edits unless writes after processing are allowed.
' ImportTransactionLines matches spreadsheet rows to lines by product code and leaves only the
' failed rows, marked with errors.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Help
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Transactions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin

Namespace Inventory.Transaction
    ''' <summary>
    ''' Stocktake header, built on the shared transaction base with StocktakeLineList as its line
    ''' collection. It cannot be created empty and is only created through the criteria-based
    ''' factory.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Stocktake
        Inherits CalvefenTransactionBase(Of Stocktake, StocktakeLineList, StocktakeLine)
        Implements IStockTransaction, ITransactionDocument

#Region "Business Properties and Methods"

        ''' <summary>
        ''' Shared, so one handler receives notifications for every stocktake instance, and it stays
        ''' attached across instances.
        ''' </summary>
        Public Shared Event ChildRecordSaved(ByVal sender As Object, ByVal e As EventArgs)
        ''' <summary>
        ''' Friend, so only code in this assembly can raise the event. The sender is passed through
        ''' unchanged.
        ''' </summary>
        Friend Shared Sub OnChildRecordSaved(ByVal sender As Object)
            RaiseEvent ChildRecordSaved(sender, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Shared like ChildRecordSaved, so subscribers are not tied to any single stocktake.
        ''' </summary>
        Public Shared Event ChildRecordCreated(ByVal sender As Object, ByVal e As EventArgs)
        Friend Shared Sub OnChildRecordCreated(ByVal sender As Object)
            RaiseEvent ChildRecordCreated(sender, EventArgs.Empty)
        End Sub

#End Region

#Region " Properites and Methods "

#Region " Transaction Header Properties and Methods "

        ''' <summary>
        ''' Managed field registrations. Values are read with GetProperty and set with SetProperty
        ''' or LoadProperty. The read-only option properties below are only filled through
        ''' LoadProperty during create and fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _CountedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CountedOn)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ProductOptionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductOptions)
        Private Shared ReadOnly _GroupOptionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupOptions)
        Private Shared ReadOnly _SortCodeOptionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeOptions)
        Private Shared ReadOnly _LocationOptionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationOption)
        Private Shared ReadOnly _StartBatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartBatchNo)
        Private Shared ReadOnly _IncludeInactiveProductOptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactiveProductOption)
        Private Shared ReadOnly _IncludeLotOptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeLotOption)
        Private Shared ReadOnly _IncludeSerialOptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSerialOption)
        Private Shared ReadOnly _CostingMethodOptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostingMethodOptions)

        ''' <summary>
        '''  Internal Id of the transaction
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Kept for older callers. It reads and writes the base TransactionNumber directly, so both
        ''' names refer to the same value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Shadows Property TransactionNumber As String
            Get
                Return MyBase.TransactionNumber
            End Get
            Set(ByVal value As String)
                MyBase.TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        '''  Represents the date that the stocktake is entered into the system
        ''' </summary>
        Public Overloads Property TransactionDate() As DateTime Implements IStockTransaction.TransactionDate
            Get
                ' TransactionDate starts equal to CountedOn when created. Unlike CountedOn it has
                ' a setter, so it can be moved afterwards.
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As DateTime)
                ' Set through SetProperty, so the ValidTransactionDate and ValidTurnoverYear rules
                ' from AddBusinessRules rerun on each change.
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''  Represents the date that the stocktake count relates to
        ''' </summary>
        Public ReadOnly Property CountedOn() As DateTime
            Get
                ' Read-only here; it is fixed at creation and CanWriteProperty also refuses it
                ' once the stocktake has been saved.
                Return GetProperty(_CountedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets and sets the description
        ''' </summary>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public ReadOnly Property ProductOptions() As String
            Get
                ' Product selection text recorded from the wizard criteria. It is saved as
                ' @Product and reloaded from the Product column; it is not parsed in this class.
                Return GetProperty(_ProductOptionsProperty)
            End Get
        End Property

        Public ReadOnly Property GroupOptions() As String
            Get
                Return GetProperty(_GroupOptionsProperty)
            End Get
        End Property

        Public ReadOnly Property SortCodeOptions() As String
            Get
                Return GetProperty(_SortCodeOptionsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Represents the Location for selection criteria
        ''' </summary>
        Public ReadOnly Property LocationOption() As Integer
            Get
                ' Location id used when generating lines. It cannot be changed after the first
                ' save.
                Return GetProperty(_LocationOptionProperty)
            End Get
        End Property

        ''' <summary>
        '''  Represents the Start Batch Number for transaction line creation from the Product Location level
        ''' </summary>
        Public ReadOnly Property StartBatchNo() As Integer
            Get
                Return GetProperty(_StartBatchNoProperty)
            End Get
        End Property

        Public ReadOnly Property IncludeInactiveProductOption() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProductOptionProperty)
            End Get
        End Property

        Public ReadOnly Property IncludeLotOption() As Boolean
            Get
                Return GetProperty(_IncludeLotOptionProperty)
            End Get
        End Property

        Public ReadOnly Property IncludeSerialOption() As Boolean
            Get
                Return GetProperty(_IncludeSerialOptionProperty)
            End Get
        End Property

#End Region


        Protected Overrides ReadOnly Property LockDescription() As String
            Get
                ' Text handed to the base locking logic to describe what is being locked.
                Return "Product Stocktake"
            End Get
        End Property

        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                ' Only the entry date is supplied for the base date checks; CountedOn is not
                ' included.
                Return New List(Of Date) From {TransactionDate}
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return TransactionType.Stocktake
            End Get
        End Property

        ''' <summary>
        '''  Represents the inventory costing method for the stocktake
        ''' </summary>
        Public ReadOnly Property CostingMethodOptions() As String
            Get
                Return GetProperty(_CostingMethodOptionProperty)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowsTracking() As Boolean
            Get
                ' Returning True turns on the base tracking behaviour for this transaction type.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A broken rule on the transaction number, such as the duplicate-number rule, is checked
        ''' first. It makes the stocktake invalid before the base validity is consulted.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                'External Check for Duplicate Stocktake Numbers

                If BrokenRulesCollection.GetFirstBrokenRule(_TransactionNumberProperty.Name) IsNot Nothing Then
                    Return False
                End If
                Return MyBase.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Posting path: validate, force every line to be written, then save with IsPosted True.
        ''' </summary>
        Protected Overrides Sub DoProcess()

            ' Update-state rules run before anything is written, so a failing rule can stop the
            ' post before the database is touched.
            CheckRules(ValidationRuleState.OnUpdate)

            ' Lines already saved and unchanged would otherwise not be dirty. Marking them dirty
            ' makes every line take part when the children are updated with the posting flag.
            Lines.ToList.ConvertAll(Of ITransactionLine)(Function(obj As StocktakeLine) CType(obj, ITransactionLine)).ForEach(Sub(obj As ITransactionLine)
                                                                                                                                     If Not obj.IsDirty Then
                                                                                                                                         obj.MarkAsDirty()
                                                                                                                                     End If
                                                                                                                                 End Sub)

            ' True sends @IsPosted, @BatchNo and @SequenceNo to the merge procedure and logs the
            ' action as Process rather than Create or Update.
            DoInsertUpdate(True)
        End Sub
        ''' <summary>
        ''' Locks the stocktake's products in the database before the base rule checks run. Each
        ''' product appears once in the table-valued parameter: lines for products 5, 5 and 9
        ''' produce the two rows 5 and 9.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            'Add products to be locked, then call mybase, i.e. add locking statement
            Dim ProductTable As New DataTable
            ProductTable.Columns.Add("ProductId", GetType(Integer))
            For Each productId In (From obj As IStocktakeLine In (Lines) Select obj.Product).Distinct

                ProductTable.Rows.Add(productId)
            Next


            ' The single-column table is sent as the @Products parameter, so its column layout
            ' must match what [ic].[lockProductProcessing] expects.
            ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", New Dictionary(Of String, Object) From {
                                                {"@Products", ProductTable}}, False)

            ' Called after the lock statement so the base checks run with the products already
            ' locked.
            MyBase.DoCheckRulesWithLocking()

        End Sub

#End Region

        ''' <summary>
        ''' Ticks Include on every line. AllNotCounted clears it. Both go through MarkCounted, which
        ''' raises a single change notification.
        ''' </summary>
        Public Sub AllCounted()
            MarkCounted(True)
        End Sub

        Public Sub AllNotCounted()
            MarkCounted(False)
        End Sub

        ''' <summary>
        ''' List change events are switched off during the loop, so a thousand lines raise one Lines
        ''' change instead of a thousand list notifications.
        ''' </summary>
        Private Sub MarkCounted(ByVal value As Boolean)
            Try
                Me.Lines.RaiseListChangedEvents = False
                Me.Lines.ToList.ForEach(Sub(line As StocktakeLine)
                                            ' Only lines whose Include differs are assigned, so
                                            ' lines already in the wanted state are not marked
                                            ' changed.
                                            If line.Include <> value Then
                                                line.Include = value
                                            End If
                                        End Sub)
            Finally
                ' Events are switched back on whatever their earlier state was, and then one
                ' property change for Lines is raised.
                Me.Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub


        ''' <summary>
        ''' Write access rules. A saved, processed stocktake is fully read-only unless
        ''' AllowWriteAfterProcess is set. The old StocktakeNumber name uses TransactionNumber's
        ''' rights. Once saved, the selection fields that shaped the generated lines are locked.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If (Not IsNew AndAlso IsProcessed) AndAlso Not AllowWriteAfterProcess Then Return False

            ' A binding that still uses the StocktakeNumber name gets the same answer as
            ' TransactionNumber.
            If propertyName.Equals("StocktakeNumber") Then
                Return MyBase.CanWriteProperty("TransactionNumber")
            End If

            ' New stocktakes can still change location, count date and start batch; after the
            ' first save these stay fixed so the lines match the options stored with the header.
            If Not IsNew Then
                If ((propertyName.Equals(_LocationOptionProperty.Name)) OrElse
                                        (propertyName.Equals(_CountedOnProperty.Name)) OrElse
                                        (propertyName.Equals(_LocationOptionProperty.Name)) OrElse
                                        (propertyName.Equals(_StartBatchNoProperty.Name))) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Base rules are added first, then the stocktake-specific ones.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Checks that the number is unique in the StocktakeNumber column of [ic].[Stocktake],
            ' with StocktakeId identifying this record's row.
            ValidationRules.AddRule(Of Stocktake, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(CalvefenTransactionBase(Of Stocktake, StocktakeLineList, StocktakeLine)._TransactionNumberProperty, "[ic].[Stocktake]", "StocktakeNumber", "StocktakeId", Nothing))
            ' Both date rules are attached to TransactionDate, not CountedOn, so changing the
            ' entry date re-validates it.
            ValidationRules.AddRule(Of Stocktake)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of Stocktake)(AddressOf ValidTurnoverYear, _TransactionDateProperty)
        End Sub

#Region " Constructors and Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only way to build a new stocktake. All wizard options travel in one StocktakeCriteria to
        ''' the data portal, which routes it to the criteria overload of DataPortal_Create.
        ''' </summary>
        Friend Shared Function NewObject(ByVal StocktakeNumber As String, ByVal TransactionDate As DateTime, ByVal CountedOn As DateTime, ByVal Description As String, ByVal ProductList As List(Of Integer), ByVal Products As String, ByVal Groups As String, ByVal SortCodes As String, ByVal Location As Integer, ByVal BatchNo As Integer, ByVal IncludeInactive As Boolean, ByVal CostingMethods As String, ByVal IncludeLot As Boolean, ByVal IncludeSerial As Boolean, ByVal IsAutomatic As Boolean) As Stocktake
            Return DataPortal.Create(Of Stocktake)(New StocktakeCriteria(StocktakeNumber, TransactionDate, CountedOn, Description, ProductList, Products, Groups, SortCodes, Location, BatchNo, IncludeInactive, CostingMethods, IncludeLot, IncludeSerial, IsAutomatic))
        End Function

        ''' <summary>
        ''' Looks up a stocktake by its number rather than its id. For example, number ST100 is
        ''' looked up, and if row 42 is found, stocktake 42 is loaded through the base GetObject. A
        ''' number with no row raises DoesNotExistException.
        ''' </summary>
        Public Shared Overloads Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As Stocktake
            Dim stocktakeId = ScalarCommand.Execute(Of Integer?)("SELECT StocktakeId FROM [ic].[Stocktake]
                                                    WHERE StocktakeNumber = @TransactionNumber",
                                                    "@TransactionNumber", transactionNumber)

            ' A missing row gives a null Integer? rather than zero, so an id of 0 is not mistaken
            ' for a match.
            If stocktakeId.HasValue Then
                Return CalvefenTransactionBase(Of Stocktake, StocktakeLineList, StocktakeLine).GetObject(sourceObject, stocktakeId.Value)
            End If

            Throw New DoesNotExistException(GetType(Stocktake))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Blocks creation without criteria; callers must use NewObject.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            Throw New NotImplementedException("Cannot create an empty stocktake, use the wizard factory instead")
        End Sub

        ''' <summary>
        ''' Fills the new stocktake from the wizard criteria and generates its lines.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(ByVal criteria As StocktakeCriteria)

            ' The entry date starts as the count date; the TransactionDate setter can change it
            ' later.
            LoadProperty(_TransactionDateProperty, criteria.CountedOn)
            LoadProperty(_CountedOnProperty, criteria.CountedOn)

            ' Lines are produced from the chosen product ids, location, count date and start
            ' batch. An empty product list yields whatever StocktakeLineList.NewList returns for
            ' it.
            LoadProperty(_LinesProperty, StocktakeLineList.NewList(criteria.ProductList, criteria.Location, criteria.CountedOn, criteria.BatchNo))

            LoadProperty(_TransactionNumberProperty, criteria.StocktakeNumber)
            LoadProperty(_IsAutomaticProperty, criteria.IsAutomatic)
            LoadProperty(_DescriptionProperty, criteria.Description)
            LoadProperty(_ProductOptionsProperty, criteria.Products)
            LoadProperty(_GroupOptionsProperty, criteria.Groups)
            LoadProperty(_SortCodeOptionsProperty, criteria.SortCodes)
            LoadProperty(_LocationOptionProperty, criteria.Location)
            LoadProperty(_StartBatchNoProperty, criteria.BatchNo)
            LoadProperty(_IncludeInactiveProductOptionProperty, criteria.IncludeInactive)
            LoadProperty(_IncludeLotOptionProperty, criteria.IncludeLot)
            LoadProperty(_IncludeSerialOptionProperty, criteria.IncludeSerial)
            LoadProperty(_CostingMethodOptionProperty, criteria.CostingMethods)

            ' The base create runs after the fields are loaded.
            MyBase.DataPortal_Create()
            ' With automatic numbering the method stops here and the number is assigned at first
            ' save in DoInsertUpdate. For manual numbering, the caller's number and flag are
            ' loaded again after the base step.
            If criteria.IsAutomatic = True Then Exit Sub
            LoadProperty(_TransactionNumberProperty, criteria.StocktakeNumber)
            LoadProperty(_IsAutomaticProperty, criteria.IsAutomatic)
        End Sub

        ''' <summary>
        ''' Loads a stocktake from the database
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Stocktake, Integer))
            ' Header and lines come from one stored procedure call with two result sets, read in
            ' order. The timeout is 180 seconds for large stocktakes.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand()
                    'Get header record
                    cmd.CommandTimeout = 180
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getStocktake]"
                    cmd.Parameters.AddWithValue("@StocktakeId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' No header row means the id does not exist, and the lines are never
                            ' read.
                            If Not dr.Read() Then Throw New DoesNotExistException(Me.GetType())

                            LoadProperty(_IdProperty, .GetInteger("StocktakeId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("StocktakeNumber"))
                            ' The automatic-numbering flag comes from the current
                            ' UseAutomaticNumbering setting, not from a stored column.
                            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_StartBatchNoProperty, .GetInteger("StartBatchNo"))
                            LoadProperty(_CountedOnProperty, .GetDateTime("CountedOn"))
                            LoadProperty(_LocationOptionProperty, .GetInteger("LocationId"))
                            LoadProperty(_ProductOptionsProperty, .GetString("Product"))
                            LoadProperty(_GroupOptionsProperty, .GetString("ProductGroup"))
                            LoadProperty(_SortCodeOptionsProperty, .GetString("SortCode"))
                            LoadProperty(_CostingMethodOptionProperty, .GetString("CostingMethod"))

                            LoadProperty(_IncludeInactiveProductOptionProperty, .GetBoolean("IncludeInactive"))
                            LoadProperty(_IncludeLotOptionProperty, .GetBoolean("IncludeLot"))
                            LoadProperty(_IncludeSerialOptionProperty, .GetBoolean("IncludeSerial"))

                            ' A posted stocktake is marked processed, so CanWriteProperty and
                            ' CanImportTransactionLines treat it as locked unless writes after
                            ' processing are allowed.
                            If .GetBoolean("IsPosted") Then
                                MarkProcessed()
                            End If
                            ' Moves to the second result set, which holds the lines, before the
                            ' line list reads from the same reader.
                            dr.NextResult()
                            LoadProperty(_LinesProperty, StocktakeLineList.GetList(dr))
                            ' Rules run once the lines are present, so rules that inspect Lines
                            ' see the loaded data.
                            CheckRules(ValidationRuleState.OnFetch)
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Plain save without posting. The transaction scope timeout for inserts is 600 seconds,
        ''' longer than the 300 seconds used for updates.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Update saves with IsPosted False as well; only DoProcess posts.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Deletes by id inside a 300-second transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Stocktake, Integer))

            'This code will execute within both a client and server context.
            '      and can be used to update any client side properties/values.


            'This code executes within a transactional context on the server object only.
            '      the db calls actually perform the transactional requests against the database.
            '      and can be used to update any server side property that does not interact with the db.

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the procedure runs, within the same transaction
                ' scope.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd = cn.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 300
                    cmd.CommandText = "[ic].[deleteStocktake]"
                    cmd.Parameters.AddWithValue("@StocktakeId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared save routine for insert, update and posting. It calls [ic].[mergeStocktake] with
        ''' the header fields, reads back the id and modification time, writes an application log
        ''' entry, then saves the lines with the same posting flag.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand()
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[mergeStocktake]"

                        ' A new automatic stocktake takes its number here, before the parameters
                        ' are built, so @StocktakeNumber carries the new number.
                        If Me.IsAutomatic AndAlso Me.IsNew Then
                            'if automatic transaction number - update latest number based on next number
                            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                        End If

                        ' InputOutput so the procedure can return the generated id for a new
                        ' record; for existing ones the current id is sent.
                        Dim idP As SqlClient.SqlParameter = .Parameters.AddWithValue("@StocktakeId", Me.Id)
                        idP.Direction = ParameterDirection.InputOutput
                        ' The local time is sent, and the value returned from the procedure
                        ' becomes the stored modification time.
                        Dim lastModified As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        lastModified.Direction = ParameterDirection.InputOutput

                        With .Parameters
                            .AddWithValue("@StocktakeNumber", MyBase.TransactionNumber)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                            .AddWithValue("@IsPosted", IsPosted)
                            ' @TransactionDate is sent the TransactionDate property, which may
                            ' differ from the count date.
                            .AddWithValue("@TransactionDate", TransactionDate)
                            .AddWithValue("@CountedOn", CountedOn)
                            .AddWithValue("@StartBatchNo", StartBatchNo)
                            .AddWithValue("@Product", ProductOptions)
                            .AddWithValue("@ProductGroup", GroupOptions)
                            .AddWithValue("@SortCode", SortCodeOptions)
                            .AddWithValue("@LocationId", LocationOption)
                            .AddWithValue("@CostingMethod", CostingMethodOptions)
                            .AddWithValue("@IncludeInactive", IncludeInactiveProductOption)
                            .AddWithValue("@IncludeLot", IncludeLotOption)
                            .AddWithValue("@IncludeSerial", IncludeSerialOption)
                            .AddWithValue("@LastModifiedBy", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName)
                            .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        End With


                        ' Batch and sequence numbers are only sent when posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If

                        .ExecuteNonQuery()

                        ' Audit fields are updated only after ExecuteNonQuery succeeds.
                        _LastModifiedBy = Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(lastModified.Value)

                        ' For a new record the returned id is loaded and the creation audit fields
                        ' copy the modification values.
                        If MyBase.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(idP.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        ' Posting logs Process; an ordinary save logs Create or Update depending
                        ' on IsNew.
                        If IsPosted Then
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType(), ApplicationLogAction.Process)
                        Else
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(MyBase.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                        End If

                        ' Lines are saved after the header, so a new stocktake's id is already
                        ' loaded when they are written. IsPosted is passed to each line.
                        FieldManager.UpdateChildren(Me, IsPosted)
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region "ITransactionIO"

        Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
            Get
                ' Import is allowed when the stocktake is unprocessed, or processed with writes
                ' after processing allowed, and Lines is also writable.
                Return ((AllowWriteAfterProcess AndAlso IsProcessed) OrElse Not IsProcessed) AndAlso CanWriteProperty("Lines")
            End Get
        End Property

        ''' <summary>
        ''' Empty table with the columns the import expects. Only Code and Quantity are required;
        ''' ImportTransactionLines adds UnitCost and Notes when they are absent.
        ''' </summary>
        Public Overrides Function ImportTransactionLinesLayout() As DataTable
            Dim dt = New DataTable()
            dt.Columns.Add("Code", GetType(String))
            dt.Columns.Add("Quantity", GetType(Decimal))
            dt.Columns.Add("UnitCost", GetType(Decimal))
            dt.Columns.Add("Notes", GetType(String))

            Return dt
        End Function

        ''' <summary>
        ''' Applies spreadsheet rows to existing lines. Rows are matched by product code, ignoring
        ''' case. Each successful row is removed from the table, and each failed row stays with a
        ''' message in the Error column, so the caller ends up with only the rows that need
        ''' attention.
        ''' </summary>
        Public Overrides Sub ImportTransactionLines(ByVal transactionLines As DataTable)
            ' Returns silently rather than throwing when import is not permitted.
            If Not Me.CanImportTransactionLines Then Exit Sub

            ' The optional columns are added as nullable so later reads of UnitCost and Notes find
            ' a column instead of failing.
            If Not transactionLines.Columns.Contains("UnitCost") Then
                transactionLines.Columns.Add("UnitCost", GetType(Decimal)).AllowDBNull = True
            End If

            If Not transactionLines.Columns.Contains("Notes") Then
                transactionLines.Columns.Add("Notes", GetType(String)).AllowDBNull = True
            End If

            Dim noMatchStr As New System.Text.StringBuilder()
            Dim noMatchCount = 0

            Dim codeval = String.Empty

            'add a column for error messages from processing the lines - e.g. rows / products
            'that cannot be processed
            Dim errorColumn = New DataColumn("Error", GetType(String))
            ' The Error column is added to the caller's table, which also receives the per-row
            ' messages.
            transactionLines.Columns.Add(errorColumn)
            ' Index of the current row in the table. Successful rows are removed, so it only
            ' advances on a failed row. For rows A ok, B bad, C ok: A is removed at 0, B is marked
            ' at 0 and the index becomes 1, then C is removed at 1.
            Dim rowCount As Integer = 0

            ' The earlier event state is kept so it can be restored in the Finally block.
            Dim raiseEvents As Boolean = Me.Lines.RaiseListChangedEvents

            Try

                Me.Lines.RaiseListChangedEvents = False
                ' Keys are upper-cased, so code abc123 in the sheet matches line ABC123.
                ' ToDictionary throws an ArgumentException if two lines share a code ignoring
                ' case, and that goes to the outer ArgumentException handler.
                Dim linesDict As Dictionary(Of String, StocktakeLine) = Me.Lines.ToDictionary(Function(obj) obj.ProductCode.ToUpper(), Function(obj1) obj1)

                'loop through the transaction lines datatable
                Using dr = New ExtendedSafeDataReader(transactionLines.CreateDataReader())
                    While dr.Read
                        Dim errorOccurred As New System.Text.StringBuilder
                        errorOccurred.Clear()

                        Try
                            Dim detailLine As StocktakeLine = Nothing

                            Try
                                ' Cleared before parsing so the FormatException handler does not
                                ' report a code from an earlier row.
                                codeval = String.Empty
                                'Parse the product code
                                codeval = dr.ParseString("Code")
                                ' TryGetValue leaves detailLine as Nothing for an unknown code,
                                ' which produces the not-found message below.
                                linesDict.TryGetValue(codeval.ToUpper, detailLine)

                            Catch ex As Exception
                                errorOccurred.AppendLine("Product Code column not found ")
                            End Try

                            ' Quantity, cost and notes are only read for a matched line; an
                            ' unmatched row gets a single not-found message.
                            If detailLine IsNot Nothing Then
                                'Parse the transaction quantity
                                Dim qtyVal As Decimal = 0
                                Try
                                    ' An unparsable quantity leaves the line's quantity unchanged
                                    ' and records a message.
                                    If Not dr.TryParseDecimal("Quantity", qtyVal) Then
                                        errorOccurred.AppendLine("Quantity is not a valid decimal value")
                                    Else
                                        detailLine.Quantity = qtyVal
                                    End If
                                Catch ex As Exception
                                    errorOccurred.AppendLine("Quantity column not found ")
                                End Try

                                'Get the unit value if provided
                                'this will only set the value if it
                                'is an average inventory costing Method
                                Dim unitCostVal As Decimal = 0
                                Try
                                    ' A null cell means no cost was supplied, and the line's cost
                                    ' is left alone.
                                    If Not dr.IsDBNull("UnitCost") Then
                                        If Not dr.TryParseDecimal("UnitCost", unitCostVal) Then
                                            errorOccurred.AppendLine("Unit Cost is not a valid decimal value")
                                        Else
                                            ' Unit cost is only applied under average costing; any
                                            ' other method records a message naming the method.
                                            If detailLine.CostingMethod = InventoryCostingMethod.Average Then
                                                detailLine.UnitCost = unitCostVal
                                            Else
                                                errorOccurred.AppendLine(String.Format("Unit Cost can not be set. Costing method must be average but is {0}", detailLine.CostingMethod))
                                            End If
                                        End If
                                    End If
                                Catch ferr As IndexOutOfRangeException
                                    'do nothing - column not there
                                Catch farg As ArgumentException
                                    'do nothing 
                                Catch finnerr As Exception
                                    'do nothing cost col not supplied
                                End Try

                                'Get the notes column value if provided
                                Try
                                    ' Any failure reading notes is ignored, so a sheet without
                                    ' notes still imports quantities.
                                    detailLine.Notes = dr.ParseString("Notes")
                                Catch fpserr As Exception
                                    'do nothing - notes col not there or not suppled
                                End Try
                            Else
                                errorOccurred.AppendLine("Product not found in Stocktake ")
                            End If

                            ' Collected messages are turned into an exception so the row catch
                            ' writes them all to the Error column at once.
                            If errorOccurred.Length > 0 Then
                                Throw New Exception(errorOccurred.ToString())
                            Else
                                'if no errors occurred processing the current row of data
                                'delete the current datarow
                                transactionLines.Rows.RemoveAt(rowCount)
                            End If
                        Catch rowErr As Exception
                            'record the error against the row and move on to the next row
                            transactionLines.Rows(rowCount)(errorColumn) = String.Format("{0}", rowErr.Message)
                            ' The failed row stays in the table, so the index moves past it.
                            rowCount += 1
                        End Try
                    End While
                End Using
            Catch cf As ArgumentException
                ' Reached when an ArgumentException escapes the row handling, including one from
                ' ToDictionary. The whole import stops with this message.
                Throw New Exception(String.Format("Your spreadsheet does not contain all required columns - Code and Quantity columns are required.{0}{1} [{2}]", Environment.NewLine, Environment.NewLine, cf.Message))
            Catch ff As FormatException
                ' The message includes the last product code read, when there is one, to help
                ' locate the bad cell.
                Dim prodmsg As String = String.Empty

                If Not String.IsNullOrEmpty(codeval) Then
                    prodmsg = String.Format("Product Code [{0}] - ", codeval)
                End If

                Throw New Exception(String.Format("{0}Invalid column data found.{1}{2} [{3}]",
                                                  prodmsg, Environment.NewLine, Environment.NewLine, ff.Message))
            Finally
                ' Runs even when the import is aborted, so list events return to their earlier
                ' state and the Lines rules are re-evaluated.
                Me.Lines.RaiseListChangedEvents = raiseEvents
                CheckRules(_LinesProperty)
            End Try
            ' Commits the edits made to the lines during import.
            MyBase.ApplyEdit()

            'If there were errors during processing on individual rows
            'throw an exception to inform the user
            If noMatchCount > 0 Then
                Dim msg As String = String.Empty

                If noMatchStr.Length > 0 Then
                    msg = String.Format("The following items in the stocktake were not matched: {0}{1}{2}",
                                           noMatchStr.ToString(), Environment.NewLine, Environment.NewLine)
                End If

                If noMatchCount >= 50 Then
                    msg &= String.Format("{0}Note: Maximum of 50 errors only listed above.", msg)
                End If

                Throw New Exception(msg)
            End If
        End Sub

#End Region

#Region "ITransactionDocument Support"

        ''' <summary>
        ''' A stocktake has no account. Nothing becomes 0 for an Integer.
        ''' </summary>
        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Both the source type and the document type are the stocktake's own TransactionType.
        ''' </summary>
        Private ReadOnly Property SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                ' The document reference is the transaction number, read from the base rather than
                ' the obsolete shadowing property.
                Return MyBase.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property DocumentTransactionType As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

#Region " Nested Classes "

        ''' <summary>
        ''' Serializable holder that carries the wizard options through the data portal to
        ''' DataPortal_Create. All values are read-only after construction.
        ''' </summary>
        <Serializable()>
        Private Class StocktakeCriteria
            Inherits CriteriaBase

            Public ReadOnly Property StocktakeNumber As String
                Get
                    Return _stocktakeNumber
                End Get
            End Property
            Private ReadOnly _stocktakeNumber As String

            Public ReadOnly Property TransactionDate As Date
                Get
                    Return _transactionDate
                End Get
            End Property
            Private ReadOnly _transactionDate As Date

            Public ReadOnly Property CountedOn As Date
                Get
                    Return _countedOn
                End Get
            End Property
            Private ReadOnly _countedOn As Date

            Public ReadOnly Property Description As String
                Get
                    Return _description
                End Get
            End Property
            Private ReadOnly _description As String

            Public ReadOnly Property Products As String
                Get
                    Return _products
                End Get
            End Property
            Private ReadOnly _products As String

            Public ReadOnly Property Groups As String
                Get
                    Return _groups
                End Get
            End Property
            Private ReadOnly _groups As String

            Public ReadOnly Property SortCodes As String
                Get
                    Return _sortCodes
                End Get
            End Property
            Private ReadOnly _sortCodes As String

            Public ReadOnly Property Location As Integer
                Get
                    Return _location
                End Get
            End Property
            Private ReadOnly _location As Integer

            Public ReadOnly Property BatchNo As Integer
                Get
                    Return _batchNo
                End Get
            End Property
            Private ReadOnly _batchNo As Integer

            Public ReadOnly Property IncludeInactive As Boolean
                Get
                    Return _includeInactive
                End Get
            End Property
            Private ReadOnly _includeInactive As Boolean

            Public ReadOnly Property IncludeLot As Boolean
                Get
                    Return _includeLot
                End Get
            End Property
            Private ReadOnly _includeLot As Boolean

            Public ReadOnly Property IncludeSerial As Boolean
                Get
                    Return _includeSerial
                End Get
            End Property
            Private ReadOnly _includeSerial As Boolean

            ''' <summary>
            ''' List of product ids used to generate the lines. The same list instance the caller
            ''' passed is held here.
            ''' </summary>
            Public ReadOnly Property ProductList As List(Of Integer)
                Get
                    Return _productList
                End Get
            End Property
            Private ReadOnly _productList As List(Of Integer)

            Public ReadOnly Property CostingMethods As String
                Get
                    Return _costingMethods
                End Get
            End Property
            Private ReadOnly _costingMethods As String

            Public ReadOnly Property IsAutomatic As Boolean
                Get
                    Return _isAutomatic
                End Get
            End Property
            Private ReadOnly _isAutomatic As Boolean

            ''' <summary>
            ''' Argument order differs from the field order. It matches the call in NewObject, so
            ''' both must change together.
            ''' </summary>
            Public Sub New(ByVal StocktakeNumber As String, ByVal TransactionDate As DateTime, ByVal CountedOn As DateTime, ByVal Description As String, ByVal ProductList As List(Of Integer), ByVal Products As String, ByVal Groups As String, ByVal SortCodes As String, ByVal Location As Integer, ByVal BatchNo As Integer, ByVal IncludeInactive As Boolean, ByVal CostingMethods As String, ByVal IncludeLot As Boolean, ByVal IncludeSerial As Boolean, ByVal IsAutomatic As Boolean)
                _stocktakeNumber = StocktakeNumber
                _transactionDate = CountedOn
                _countedOn = CountedOn
                _productList = ProductList
                _products = Products
                _groups = Groups
                _sortCodes = SortCodes
                _location = Location
                _batchNo = BatchNo
                _includeInactive = IncludeInactive
                _includeLot = IncludeLot
                _includeSerial = IncludeSerial
                _costingMethods = CostingMethods
                _description = Description
                _isAutomatic = IsAutomatic
            End Sub

        End Class

#End Region

    End Class

End Namespace
