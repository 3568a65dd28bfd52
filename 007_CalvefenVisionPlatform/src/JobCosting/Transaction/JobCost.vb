' Represents a job cost transaction as a CSLA business object that loads, saves, deletes and posts
' itself through stored procedures in the jc schema. It owns two child collections: the cost
' lines, and the material lines exposed through IMaterials. A fetch reads both from later result
' sets of the same reader that supplied the header. Processing marks every material line dirty and
' then defers to the base class. When the base class builds general ledger postings, this class
' adds control-account postings for each material line before each cost line adds its own. Once
' processed, the object cannot be saved and the stop-costs rule no longer blocks it.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction
    ''' <summary>
    ''' Typed through JobTransaction with its own list and line types, so Lines yields JobCostLine
    ''' items. Implementing IMaterials lets shared materials code read this transaction through the
    ''' bridging members at the end of the class.
    ''' </summary>
    <Serializable()> _
    Public Class JobCost
        Inherits JobTransaction(Of JobCost, JobCostLineList, JobCostLine)
        Implements IMaterials

#Region " Class Methods "

        Public Overrides ReadOnly Property TransactionType() As Core.Enumerations.TransactionType
            Get
                Return Core.Enumerations.TransactionType.JobCost
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowsTracking() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Collects job ledger postings by passing one shared list to every cost line, and each
        ''' line appends its own entries. ToList iterates a snapshot of Lines rather than the live
        ''' collection.
        ''' </summary>
        Protected Overrides ReadOnly Property JobLedgerPostings() As IEnumerable(Of Core.Transaction.IPostJCTransactionLine)
            Get
                Dim postings As New List(Of IPostJCTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddJobLedgerPostings(postings))
                Return postings
            End Get
        End Property

        Protected Overrides ReadOnly Property BankPostings() As IEnumerable(Of IPostBKTransactionLine)
            Get
                Dim postings As New List(Of IPostBKTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddBankPostings(postings))
                Return postings
            End Get
        End Property

        ''' <summary>
        ''' Fixed at zero whatever the lines hold; this transaction type does not derive a
        ''' charge-to-cost ratio from estimates.
        ''' </summary>
        Public Overrides ReadOnly Property EstimatedChargeToEstimatedCostPercentage() As Decimal
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Forces every material line into the dirty state before base processing. The later child
        ''' update pass, which CSLA runs for dirty children, then writes each one again with the
        ''' posted flag even if it was unchanged since the fetch.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            Materials.ToList.ForEach(Sub(obj)
                                         If Not obj.IsDirty Then obj.MarkAsDirty()
                                     End Sub)
            MyBase.DoProcess()
        End Sub

        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As Core.Transaction.AutoPostingList, Postings As List(Of Core.Transaction.IPostGLTransactionLine))
            ' Base postings are added first, so the material and line postings below are appended
            ' after whatever the base class puts into AutoPostings.
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' Each material line produces at most two balancing auto postings of equal amount. The
            ' six control ids start at zero and stay zero when the chosen source has none.
            For Each materialLine In Materials
                Dim inventoryLedgerControl As Integer = 0
                Dim costLedgerControl As Integer = 0
                Dim labourControl As Integer = 0
                Dim labourAccrualControl As Integer = 0
                Dim overheadControl As Integer = 0
                Dim overheadAccrualControl As Integer = 0

                ' The product's posting method decides whether the control accounts come from the
                ' product group or from the stock location. Each branch reads all six ids from the
                ' same source.
                If materialLine.ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                    inventoryLedgerControl = materialLine.ProductDetails.Group.InventoryControl.Id
                    costLedgerControl = materialLine.ProductDetails.Group.CostOfManufacturingControl.Id
                    labourControl = materialLine.ProductDetails.Group.LabourControl.Id
                    labourAccrualControl = materialLine.ProductDetails.Group.LabourAccrualControl.Id
                    overheadControl = materialLine.ProductDetails.Group.OverheadControl.Id
                    overheadAccrualControl = materialLine.ProductDetails.Group.OverheadAccrualControl.Id
                Else
                    inventoryLedgerControl = materialLine.LocationDetails.InventoryControl.Id
                    costLedgerControl = materialLine.LocationDetails.CostOfManufacturingControl.Id
                    labourControl = materialLine.LocationDetails.LabourControl.Id
                    labourAccrualControl = materialLine.LocationDetails.LabourAccrualControl.Id
                    overheadControl = materialLine.LocationDetails.OverheadControl.Id
                    overheadAccrualControl = materialLine.LocationDetails.OverheadAccrualControl.Id
                End If

                ' Diminishing-stock products move cost between the inventory and
                ' cost-of-manufacturing controls. Other products are treated as labour or overhead
                ' by ItemType, and any other item type adds nothing here.
                If materialLine.ProductDetails.IsDiminishingStock Then
                    ' Matches the material to its cost line by reading each line's Id through late
                    ' binding. First throws if no cost line has the material's TransactionLineId.
                    Dim jobLine As JobCostLine = Me.Lines.First(Function(obj) Convert.ToInt32(CallByName(obj, "Id", CallType.Get)) = materialLine.TransactionLineId)
                    With TryCast(jobLine, IMaterialsLine)
                        ' The sign of the cost line's quantity picks the direction. For example,
                        ' with quantity 2 and cost 150, inventory receives (0, 150) and cost of
                        ' manufacturing receives (150, 0) as the second and third amount
                        ' arguments. A quantity of 0 or -2 swaps those two positions.
                        If .Quantity > 0 Then
                            'have to reverse from here
                            AutoPostings.Add(GLPosting.NewObject(inventoryLedgerControl, 0, materialLine.Cost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))

                            AutoPostings.Add(GLPosting.NewObject(costLedgerControl, materialLine.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))

                        Else
                            AutoPostings.Add(GLPosting.NewObject(inventoryLedgerControl, materialLine.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))

                            AutoPostings.Add(GLPosting.NewObject(costLedgerControl, 0, materialLine.Cost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))
                        End If

                    End With

                Else
                    ' Labour postings are skipped when the labour control id is zero. The accrual
                    ' account is then not checked.
                    If materialLine.ItemType = ComponentItemType.LabourItem Then
                        If labourControl <> 0 Then
                            AutoPostings.Add(GLPosting.NewObject(labourControl, materialLine.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))

                            AutoPostings.Add(GLPosting.NewObject(labourAccrualControl, 0, materialLine.Cost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))
                        End If
                    ElseIf materialLine.ItemType = ComponentItemType.OverheadCost Then
                        ' Overhead postings are guarded by the accrual control id rather than the
                        ' overhead control id. When the accrual id is zero, neither overhead
                        ' posting is added.
                        If overheadAccrualControl <> 0 Then
                            AutoPostings.Add(GLPosting.NewObject(overheadControl, materialLine.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))

                            AutoPostings.Add(GLPosting.NewObject(overheadAccrualControl, 0, materialLine.Cost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, 0))
                        End If
                    End If
                End If
            Next

            ' The lines add their general ledger postings last, after every material posting, and
            ' they receive the same AutoPostings and Postings lists.
            Lines.ToList.ForEach(Sub(obj) obj.AddGeneralLedgerPostings(AutoPostings, Postings))

        End Sub

        ''' <summary>
        ''' Shadows the base member only to expose the base currency details publicly.
        ''' </summary>
        Public Shadows ReadOnly Property BaseCurrencyDetails As Common.CurrencyDetailInfo
            Get
                Return MyBase.BaseCurrencyDetails
            End Get
        End Property

        ''' <summary>
        ''' A processed transaction reports not savable even when the base class would allow saving.
        ''' </summary>
        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                Return MyBase.IsSavable AndAlso Not Me.IsProcessed
            End Get
        End Property

        ''' <summary>
        ''' Returns a fresh list holding only JobEstimate on each call, so callers may change it
        ''' without affecting later calls.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As List(Of Core.Enumerations.TransactionType)
            Get
                Dim types As New List(Of Core.Enumerations.TransactionType)
                types.Add(Core.Enumerations.TransactionType.JobEstimate)
                Return types
            End Get
        End Property

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Stops an automatically numbered transaction from reusing a JobCostNumber already
            ' stored in [jc].[JobCost]. The rule receives the id and automatic-flag property names
            ' so it can tell a record apart from its own saved row.
            ValidationRules.AddRule(Of JobCost, CommonRules.NoAutoNumberDuplicatesAllowedArgs)( _
                  AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed _
                  , New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                                      _IdProperty.Name, _
                                                                      _IsAutomaticProperty.Name, _
                                                                      "[jc].[JobCost]", _
                                                                      "JobCostNumber", _
                                                                      "JobCostId"))

            ' Attaches the stop-costs check to the Job property at priority 2. It therefore runs
            ' after any priority 0 or 1 rules on that property.
            ValidationRules.AddRule(Of JobCost) _
                           (AddressOf StopCostsValidated, _
                            _JobProperty, _
                            2)

        End Sub

        ''' <summary>
        ''' Fails validation while the selected job has StopCosts set. Once the transaction is
        ''' processed, the rule passes unconditionally.
        ''' </summary>
        Private Shared Function StopCostsValidated(target As JobCost, _
                                                       e As Csla.Validation.RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If target.JobDetails.StopCosts Then
                Dim HasHoldReason As Boolean = Not String.IsNullOrWhiteSpace(target.JobDetails.HoldReason)
                ' The hold reason goes on a new line only when it has non-whitespace text. For
                ' example, reason "Awaiting deposit" gives "Job is flagged to stop costs!"
                ' followed by a line break and "Reason: Awaiting deposit". A blank reason leaves
                ' only the first sentence.
                e.Description = String.Format("Job is flagged to stop costs!{0}", _
                                               If(HasHoldReason, _
                                                 String.Format("{0}Reason: {1}", _
                                                               Environment.NewLine, _
                                                               target.JobDetails.HoldReason), _
                                                 String.Empty))
                Return False
            Else
                Return True
            End If

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the factory and data portal methods.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            'Do nothing in particular
        End Sub

        ''' <summary>
        ''' Resolves a transaction number to its JobCostId with a scalar query, then loads through
        ''' the id-based GetObject overload.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal sourceObject As Core.Transaction.ITransaction, ByVal transactionNumber As String) As JobCost
            Dim settingId As Integer? _
           = ScalarCommand.Execute(Of Integer?)( _
               String.Format("SELECT {0} FROM {1} WHERE {2} = @TransactionNumber" _
                             , "JobCostId" _
                             , "[jc].[JobCost]" _
                             , "JobCostNumber"), _
            "@TransactionNumber", transactionNumber)

            ' A number with no matching row raises DoesNotExistException instead of returning
            ' Nothing.
            If (settingId.HasValue) Then
                GetObject = GetObject(sourceObject, settingId.Value)
            Else
                Throw New DoesNotExistException(GetType(JobCost))
            End If
        End Function


        ''' <summary>
        ''' A new job cost starts with an empty line list. Materials are created on first access
        ''' instead.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            LoadProperty(_LinesProperty, JobCostLineList.NewList)
        End Sub

        ''' <summary>
        ''' Expects the stored procedure to return three result sets in order: the header row, the
        ''' cost lines and the material lines. The header must be read before each NextResult call.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)
            Using cnm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cnm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getJobCost]"
                    cmd.Parameters.AddWithValue("@JobCostId", Id)
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If sdr.Read Then
                            LoadProperty(_IdProperty, sdr.GetInteger("JobCostId"))
                            LoadProperty(_TransactionNumberProperty, sdr.GetString("JobCostNumber"))

                            ' The automatic flag is not stored with the row; it is restored from
                            ' the current numbering setting on every fetch.
                            If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)

                            LoadProperty(_JobProperty, sdr.GetInteger("JobId"))
                            LoadProperty(_ReferenceProperty, sdr.GetString("Reference"))
                            LoadProperty(_TransactionDateProperty, sdr.GetDateTime("TransactionDate"))
                            LoadProperty(_NotesProperty, sdr.GetString("Notes"))
                            LoadProperty(_LocationProperty, sdr.GetInteger("LocationId"))

                            ' A posted row is loaded as processed, which blocks saving through
                            ' IsSavable and disables the stop-costs rule.
                            If sdr.GetBoolean("IsPosted") Then MarkProcessed()

                            _CreatedBy = sdr.GetString("CreatedBy")
                            _CreationDateTime = sdr.GetDateTime("CreatedOn")
                            _LastModifiedBy = sdr.GetString("LastModifiedBy")
                            _LastModifiedDateTime = sdr.GetDateTime("LastModifiedOn")

                            sdr.NextResult()
                            LoadProperty(_LinesProperty, JobCostLineList.GetList(sdr))

                            ' Rules run after the lines are loaded but before the materials, so a
                            ' rule that reads Materials at this point sees no fetched material
                            ' rows.
                            CheckRules(ValidationRuleState.OnFetch)

                            sdr.NextResult()
                            LoadProperty(_MaterialsProperty, ManufactureMaterialLineList.GetList(sdr, Core.Enumerations.TransactionType.JobCost))

                        Else
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the header through one merge procedure for both insert and update, then saves the
        ''' children. The IsPosted flag passes to the procedure and on to every child.
        ''' </summary>
        Protected Overrides Sub OnInsertUpdate(ByVal IsPosted As Boolean)
            Using cnm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cnm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobCost]"

                    ' The id goes in as an InputOutput parameter, so a new row's generated id can
                    ' be read back after the call.
                    Dim newId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@JobCostId", Me.Id)
                    newId.Direction = ParameterDirection.InputOutput

                    ' Sent as the local time but read back afterwards, so the stored modification
                    ' time is whatever the procedure returns.
                    Dim lastModifiedOn As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModifiedOn.Direction = ParameterDirection.InputOutput

                    ' An automatic number is drawn only for a new record, and before the number
                    ' parameter is added. An existing record keeps its number.
                    If Me.IsAutomatic AndAlso Me.IsNew Then
                        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    cmd.Parameters.AddWithValue("@JobCostNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@JobId", Job)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)

                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                    cmd.Parameters.AddWithValue("@TotalCharge", TotalCharge)
                    ' @TotalCost receives the base-currency total, while the foreign total is
                    ' taken from TotalCost.
                    cmd.Parameters.AddWithValue("@TotalCost", TotalBaseCost)
                    cmd.Parameters.AddWithValue("@ForeignTotal", TotalCost)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    ' Batch and sequence numbers are sent only when posting, and the procedure
                    ' gets no such parameters on an ordinary save.
                    If IsPosted Then
                        cmd.Parameters.AddWithValue("@BatchNo", BatchNo)
                        cmd.Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If

                    cmd.ExecuteNonQuery()

                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModifiedOn.Value)

                    ' Posting logs a Process entry. Otherwise IsNew, still true at this point for
                    ' a first save, chooses between Insert and Update.
                    If IsPosted Then
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(newId.Value), Me.GetType, ApplicationLogAction.Process)
                    Else
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(newId.Value), Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End If

                    ' For a new record, the returned id is loaded and the creation details copy
                    ' the just-set modification details.
                    If Me.IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(newId.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Children are saved after the header so they can read the parent's id. Each
                    ' receives the parent and the posting flag as arguments.
                    DataPortal.UpdateChild(Lines, New Object() {Me, IsPosted})
                    Me.FieldManager.UpdateChildren(New Object() {Me, IsPosted})
                End Using
            End Using
        End Sub

        Protected Overrides Sub OnDelete(ByVal Id As Integer)

            Using cnm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the stored procedure runs, on the same connection
                ' scope.
                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = cnm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobCost]"
                    cmd.Parameters.AddWithValue("@JobCostId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Materials Support "

        ''' <summary>
        ''' Registered as a managed child property, so the field manager's child update in the save
        ''' includes the materials list.
        ''' </summary>
        Public Shared ReadOnly _MaterialsProperty As PropertyInfo(Of ManufactureMaterialLineList) = RegisterProperty(Of ManufactureMaterialLineList)(Function(c) c.Materials)

        <Browsable(False)> _
        Public ReadOnly Property Materials() As ManufactureMaterialLineList Implements IMaterials.Materials
            Get
                ' Created lazily on first read. Reading Materials on a new object therefore adds
                ' an empty list rather than returning Nothing.
                If Not FieldManager.FieldExists(_MaterialsProperty) Then
                    LoadProperty(_MaterialsProperty, New ManufactureMaterialLineList)
                End If

                Return ReadProperty(_MaterialsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Re-runs the rules attached to the Lines property when materials code asks for a recheck.
        ''' </summary>
        Private Sub CheckLineRules() Implements IMaterials.CheckLineRules
            CheckRules(_LinesProperty)
        End Sub


        ''' <summary>
        ''' The following interface members only forward to the transaction's own properties. The
        ''' IMaterials view always matches the object's current state.
        ''' </summary>
        ReadOnly Property IMaterials_Defaults() As Common.DefaultManager Implements IMaterials.Defaults
            Get
                Return Defaults
            End Get
        End Property

        ReadOnly Property IMaterials_Lines() As IEnumerable(Of Core.Transaction.ITransactionLine) Implements IMaterials.Lines
            Get
                Return Lines
            End Get
        End Property

        Private ReadOnly Property IMaterials_TransactionType() As Core.Enumerations.TransactionType Implements IMaterials.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IMaterials_Id() As Integer Implements IMaterials.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IMaterials_AllowWriteAfterProcess() As Boolean Implements IMaterials.AllowWriteAfterProcess
            Get
                Return AllowWriteAfterProcess
            End Get
        End Property

        Private ReadOnly Property IMaterials_TransactionDate() As Date Implements IMaterials.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        Private ReadOnly Property IMaterials_IsProcessed() As Boolean Implements IMaterials.IsProcessed
            Get
                Return IsProcessed
            End Get
        End Property

        Private ReadOnly Property IMaterials_Reference() As String Implements IMaterials.Reference
            Get
                Return Reference
            End Get
        End Property


        ''' <summary>
        ''' The customer comes from the job's customer id, not from a value stored on this
        ''' transaction.
        ''' </summary>
        Public ReadOnly Property Customer As Integer Implements IMaterials.Customer
            Get
                Return Me.JobCustomerId
            End Get
        End Property


#End Region


    End Class

End Namespace
