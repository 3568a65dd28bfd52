' Manufacture issue transaction: it draws stock and costs from a manufacture order and posts them,
' built on the shared manufacture transaction base. A header can be copied from a source order
' with AddSourceDocumentHeaderAndLineInfo, which also adds one issue line per order line that
' still has quantity left to issue. Validation rules guard the work order status, priority, source
' type and transaction numbers. Before the rules run, the products being issued are locked in the
' database. Saving writes the header first and then its children. Posting also updates the source
' order, writes general ledger entries for materials and lines, and archives custom fields.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Sales
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Inventory.Transaction

    <Serializable()> _
    Public NotInheritable Class ManufactureIssue
        Inherits ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)


#Region " Properties "
        ''' <summary>
        ''' Fixed type for every issue; the postings and the custom field archive names below use
        ''' it.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return TransactionType.ManufactureIssue
            End Get
        End Property

#Region " SalesOrderId "

        ''' <summary>
        ''' Loaded only through LoadProperty from a source order, so it has no setter and setting it
        ''' never triggers rules.
        ''' </summary>
        Public Shared ReadOnly _SalesOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesOrderId)

        ''' <summary>
        ''' Source manufacture Sales orders's id
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Manufacture Sales orders's id as Integer</returns>
        Public ReadOnly Property SalesOrderId() As Integer
            Get
                Return GetProperty(_SalesOrderIdProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Methods & Validations "

        ''' <summary>
        ''' Only manufacture orders may be the source of an issue. A new list is built on each read,
        ''' so changes made by a caller are not kept.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As List(Of TransactionType)
            Get
                Return New List(Of TransactionType) From {TransactionType.ManufactureOrder}
            End Get
        End Property

        ''' <summary>
        ''' Adds balanced debit and credit pairs to AutoPostings after the base postings.
        ''' GLPosting.NewObject takes the account, then the debit, then the credit. For example, a
        ''' stock-reducing material that costs 150 credits Inventory by 150 and debits Cost of
        ''' Manufacturing by 150. An issue line with a stock value of 150 does the reverse.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of Core.Transaction.IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' SUMMARY VIEW ACCOUNTS
            For Each materialline As ManufactureMaterialLine In Me.Materials

                ' Account ids default to 0, so a Labour account of 0 skips the labour pair.
                Dim Inventory As integer = 0
                Dim CostOfMFG As integer = 0
                Dim Labour As integer = 0
                Dim LAccrual As integer = 0
                Dim Overhead As integer = 0
                Dim OHAccrual As integer = 0

                ' Product-group posting takes every account from the product's group. Any other
                ' posting method takes them from the material's location.
                If materialline.ProductDetails.PostingMethod = Enumerations.InventoryPostByMethod.ProductGroup Then
                    Inventory = materialline.ProductDetails.Group.InventoryControl.Id
                    CostOfMFG = materialline.ProductDetails.Group.CostOfManufacturingControl.Id
                    Labour = materialline.ProductDetails.Group.LabourControl.Id
                    LAccrual = materialline.ProductDetails.Group.LabourAccrualControl.Id
                    Overhead = materialline.ProductDetails.Group.OverheadControl.Id
                    OHAccrual = materialline.ProductDetails.Group.OverheadAccrualControl.Id
                Else
                    Inventory = materialline.LocationDetails.InventoryControl.Id
                    CostOfMFG = materialline.LocationDetails.CostOfManufacturingControl.Id
                    Labour = materialline.LocationDetails.LabourControl.Id
                    LAccrual = materialline.LocationDetails.LabourAccrualControl.Id
                    Overhead = materialline.LocationDetails.OverheadControl.Id
                    OHAccrual = materialline.LocationDetails.OverheadAccrualControl.Id
                End If

                ' Stock items move their cost out of inventory and into manufacturing. For items
                ' that are not stock, only labour and overhead items post, and other item types
                ' post nothing.
                If materialline.ProductDetails.IsDiminishingStock = True Then

                    AutoPostings.Add(GLPosting.NewObject(Inventory, 0, materialline.Cost,
                                                   "AUTOPOSTING", TransactionNumber,
                                                   "", TransactionDate, TransactionType, 0))

                    AutoPostings.Add(GLPosting.NewObject(CostOfMFG, materialline.Cost, 0,
                                                  "AUTOPOSTING", TransactionNumber,
                                                  "", TransactionDate, TransactionType, 0))
                Else

                    'DEBIT LABOUR // CREDIT ACCRUAL
                    If materialline.ItemType = Enumerations.ComponentItemType.LabourItem AndAlso Labour <> 0 Then
                        AutoPostings.Add(GLPosting.NewObject(Labour, materialline.Cost, 0, "AUTOPOSTING", TransactionNumber,
                                                       "", TransactionDate, TransactionType, 0))

                        AutoPostings.Add(GLPosting.NewObject(LAccrual, 0, materialline.Cost,
                                                       "AUTOPOSTING", TransactionNumber,
                                                       "", TransactionDate, TransactionType, 0))
                        'DEBIT OVERHEAD // CREDIT ACCRUAL
                    ElseIf materialline.ItemType = Enumerations.ComponentItemType.OverheadCost AndAlso OHAccrual <> 0 Then
                        AutoPostings.Add(GLPosting.NewObject(Overhead, materialline.Cost, 0, "AUTOPOSTING", TransactionNumber,
                                                       "", TransactionDate, TransactionType, 0))

                        AutoPostings.Add(GLPosting.NewObject(OHAccrual, 0, materialline.Cost,
                                                       "AUTOPOSTING", TransactionNumber,
                                                       "", TransactionDate, TransactionType, 0))

                    End If

                End If

            Next
            'Posting for ManufactureIssueLine
            For Each line As ManufactureIssueLine In Me.Lines
                ' Only stock-reducing products post here, and they use StockValue rather than
                ' Cost. Outside group posting, the accounts come from the line's destination
                ' location, not its source.
                If line.ProductDetails.IsDiminishingStock = True Then
                    Dim Inventory As integer = 0
                    Dim CostOfMFG As integer = 0
                    If line.ProductDetails.PostingMethod = Enumerations.InventoryPostByMethod.ProductGroup Then
                        Inventory = line.ProductDetails.Group.InventoryControl.Id
                        CostOfMFG = line.ProductDetails.Group.CostOfManufacturingControl.Id
                    Else
                        Inventory = line.DestinationLocationDetails.InventoryControl.Id
                        CostOfMFG = line.DestinationLocationDetails.CostOfManufacturingControl.Id
                    End If
                    AutoPostings.Add(GLPosting.NewObject(Inventory, line.StockValue, 0,
                                                "AUTOPOSTING", TransactionNumber,
                                                "", TransactionDate, TransactionType, 0))

                    AutoPostings.Add(GLPosting.NewObject(CostOfMFG, 0, line.StockValue,
                                                  "AUTOPOSTING", TransactionNumber,
                                                  "", TransactionDate, TransactionType, 0))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Locks every product touched by this issue through [ic].[lockProductProcessing] before
        ''' the base rule check runs. The lock is sent as a one-column table parameter.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()

            Dim lstIds As new List(Of Integer)
            Using ProductIds As new datatable
                ProductIds.Columns.Add("ProductId", gettype(Integer))

                ' Products from lines and from materials are gathered separately and deduplicated
                ' again below. For example, product 5 on one line and on two materials gives one
                ' row.
                For Each productId As Integer In ((Me.Lines.Cast(Of IManufactureTransactionLine).ToList).Select(Function(ln) ln.Product)).ToList.Distinct.ToList
                    lstIds.Add(productId)
                Next

                For Each productId As Integer In (From mat As ManufactureMaterialLine In Me.Materials Select mat.Product).ToList.Distinct.ToList
                    LstIds.Add(productId)
                Next

                For Each value As Integer In lstIds.Distinct.ToList
                    ProductIds.Rows.Add(value)
                Next
                ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]",
                                         New Dictionary(Of String, Object) From {{"@Products", ProductIds}}, False)

            End Using

            ' Base checks run only after the lock call has returned.
            MyBase.DoCheckRulesWithLocking()
        End Sub

        Protected overrides function GetShortTransactionName as String

            Return "Issue"

        end function

        ''' <summary>
        ''' Copies the header from a manufacture order and adds one line for each order line that is
        ''' not fully issued. The status is set to ProcessReady whatever the source status is.
        ''' LoadProperty is used so no rules fire while the object is half filled.
        ''' </summary>
        Public Sub AddSourceDocumentHeaderAndLineInfo(source As ManufactureOrder)

            LoadProperty(_SalesOrderIdProperty, source.SalesOrderId)
            LoadProperty(_CustomerCodeAndNameProperty, source.CustomerCodeAndName)
            LoadProperty(_CustomerIdProperty, source.CustomerId)

            LoadProperty(_ManufactureWorkOrderStatusProperty, Enumerations.ManufactureWorkOrderStatus.ProcessReady)
            LoadProperty(_UseWorkOrderProperty, source.UseWorkOrder)
            LoadProperty(_ManufactureOnProperty, source.ManufactureOn)
            LoadProperty(_ManufactureBeforeProperty, source.ManufactureBefore)
            LoadProperty(_ManufactureCompletedOnProperty, source.ManufactureCompletedOn)

            ' List change events are switched off during the bulk add so bound views do not
            ' refresh once per line. The Finally block turns them back on even if an import fails.
            Lines.RaiseListChangedEvents = False

            Try
                For Each linetoImport As ManufactureOrderLine In source.Lines

                    If CanAddNewLine(linetoImport, Me.GetType.Name) Then
                        'Adding Order line
                        Dim newLine As ManufactureIssueLine = Me.Lines.AddNew
                        newLine.PopulateLineData(source, Me.GetType(), LineToImport)
                        ' A new line starts with the quantity still open on the order line,
                        ' ordered minus net issued.
                        newLine.Quantity = LineToImport.QuantityOrdered - LineToImport.QuantityNetIssued

                        newLine.MarkSalesOrderLineId(LineToImport.SalesOrderLineId)

                    End If

                Next
            Finally
                Lines.RaiseListChangedEvents = True

                ' Rules run once, with the OnFetch state, after all lines are in place.
                ' OnUnknownPropertyChanged then tells bindings to refresh every property.
                CheckRules(ValidationRuleState.OnFetch)

                OnUnknownPropertyChanged()
            End Try


        End Sub


        ''' <summary>
        ''' A line qualifies when the absolute quantity ordered is more than the absolute quantity
        ''' issued less the absolute quantity returned. For example, 10 ordered, 6 issued and 2
        ''' returned gives 10 &gt; 4, so it is added. 10 ordered, 12 issued and 2 returned gives 10
        ''' &gt; 10, which is false. SourceType does not affect the result.
        ''' </summary>
        Private Function CanAddNewLine(line As IManufactureTransactionLine, SourceType As String) As Boolean
            Return Math.Abs(line.QuantityOrdered) > (MAth.ABs(line.QuantityIssued) - MAth.ABs(line.QuantityReturned))
        End Function


        ''' <summary>
        ''' Marks a processed work-order issue as complete in the database, and only when its status
        ''' is QualityAssuranceReady. Any other combination returns without a call. The status held
        ''' in memory is not changed here.
        ''' </summary>
        Friend Sub MarkAndSaveAsComplete()

            If Not IsProcessed Then Exit Sub


            If Not UseWorkOrder Then Exit Sub


            If ManufactureWorkOrderStatus = Enumerations.ManufactureWorkOrderStatus.QualityAssuranceReady Then

                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using Command = cm.Connection.CreateCommand
                        Command.CommandType = CommandType.StoredProcedure
                        Command.CommandText = "[ic].[markManufactureIssueAsComplete]"
                        With Command

                            .Parameters.AddWithValue("@ManufactureIssueId", Me.Id)
                            .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                            .ExecuteNonQuery()

                        End With
                    End Using
                End Using

            End If


        End Sub

        ''' <summary>
        ''' Adds this class's rules after the base rules. The trailing 0 and 1 arguments are rule
        ''' priorities.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Checks numbers given by the automatic generator against the issue table's number and
            ' id columns.
            ValidationRules.AddRule(
                                    AddressOf NoDuplicateAutoTransactionNumberAllowed,
                                    New NoAutoNumberDuplicatesAllowedArgs(ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._TransactionNumberProperty _
                                                                            , ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._IdProperty.Name _
                                                                            , CalvefenTransactionBase(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._IsAutomaticProperty.Name _
                                                                            , "[ic].[ManufactureIssue]" _
                                                                            , "ManufactureIssueNumber" _
                                                                            , "ManufactureIssueId" _
                                                                            , Nothing))
            ValidationRules.AddRule(
                                    AddressOf PreventDuplicateTransactionNumber,
                                    CalvefenTransactionBase(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._TransactionNumberProperty, 1)
            ValidationRules.AddRule(
                                    AddressOf PreventDeleteOfProcessedLines,
                                    Calvefen.Vision.Platform.Core.Transaction.CalvefenTransactionBase(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._LinesProperty)

            ' Registered on both the source type and the source line id, so a change to either one
            ' checks again.
            ValidationRules.AddRule(AddressOf SourceTransactionValidated, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._SourceTransactionTypeProperty, 0)
            ValidationRules.AddRule(AddressOf SourceTransactionValidated, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._SourceTransactionLineIdProperty, 0)

            ValidationRules.AddRule(AddressOf ValidWorkOrderStatus, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._ManufactureWorkOrderStatusProperty)
            ValidationRules.AddRule(AddressOf UseWorkOrderChanged, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._UseWorkOrderProperty)


            ' Registered through the interface type, so ValidPriority relies only on
            ' IManufactureTransaction members.
            ValidationRules.AddRule(Of IManufactureTransaction)(AddressOf ValidPriority, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._PriorityProperty)


        End Sub

        ''' <summary>
        ''' Acts only when RuleState is None. Changes made during fetch or import, which run with
        ''' OnFetch, keep their loaded status. Turning work orders on resets the status to Queued.
        ''' Turning them off clears it.
        ''' </summary>
        Private Shared Function UseWorkOrderChanged(target As ManufactureIssue, e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.None Then

                If target.UseWorkOrder Then
                    'Default back to Queued
                    target.LoadProperty(_ManufactureWorkOrderStatusProperty, Enumerations.ManufactureWorkOrderStatus.Queued)

                    'Default back to Quality Assurance Location if WorkOrder set
                    Dim defaultQALocation As Integer = target.Defaults.MF.QualityAssuranceLocation
                    ' For an Integer, Nothing is 0, so this means a QA location is configured.
                    ' Each line's destination is then moved to it.
                    If defaultQALocation <> Nothing Then
                        For Each issueLine As ManufactureIssueLine In target.Lines

                            issueLine.DestinationLocation = defaultQALocation

                        Next
                    End If
                Else

                    target.LoadProperty(_ManufactureWorkOrderStatusProperty, Nothing)
                End If

                ' Raised by hand because LoadProperty does not notify bindings or rerun the status
                ' rule.
                target.PropertyHasChanged(_ManufactureWorkOrderStatusProperty.Name)

            End If


            ' Always passes; it only resets dependent values.
            Return True

        End Function


        ''' <summary>
        ''' A priority id of 0 or below means no priority and passes. A positive id must exist and
        ''' be active for manufacturing, and each failure gives its own message.
        ''' </summary>
        Private Shared Function ValidPriority(target As IManufactureTransaction, e As RuleArgs) As Boolean

            If target.PriorityDetails.Id > 0 Then
                If Not target.PriorityDetails.IsValid Then

                    e.Description = "Priority does not exist"
                    Return False

                ElseIf Not target.PriorityDetails.ManufacturingActive Then

                    e.Description = "Priority must be active"
                    Return False

                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Processed issues are exempt. Otherwise only Complete is rejected, so a cleared status
        ''' (Nothing) passes.
        ''' </summary>
        Private Shared Function ValidWorkOrderStatus(target As ManufactureIssue, e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If target.ManufactureWorkOrderStatus = Enumerations.ManufactureWorkOrderStatus.Complete Then

                e.Description = "Status must be set as Queued or Process Ready or Quality Assurance Ready"
                Return False
            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Applies only to unprocessed issues that point at a manufacture order line. It fails if
        ''' any line's assembly is not allowed to be manufactured on delivery.
        ''' </summary>
        Private Shared Function SourceTransactionValidated(target As ManufactureIssue, e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If target.SourceTransactionLineId > 0 Then
                If target.SourceTransactionType = TransactionType.ManufactureOrder Then
                    If target.Lines.Any(Function(obj) obj.AssemblyDetails.CanManufactureOnDelivery = False) Then
                        e.Description = "The assemblies in this manufacture are all not manufacturable on sales deliveries"
                        Return False
                    End If
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' After processing, any line removed from the list makes the issue invalid until the
        ''' removal is undone.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(target As ManufactureIssue, e As RuleArgs) As Boolean

            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after manufacture issue has been processed"
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Applies only to new issues with manual numbers, when the manufacture order type has no
        ''' auto generator. The description is set first so it is already in place if
        ''' NoDuplicatesAllowed fails. The lookup is against the [ic].[ManufactureOrder] number and
        ''' id columns.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(target As ManufactureIssue, e As RuleArgs) As Boolean

            If target.IsNew AndAlso Not target.IsAutomatic AndAlso Not TransactionAutoNumber.UseAutoGenerator(GetType(ManufactureOrder)) Then

                e.Description = "A Manufacture Order with this value already exists"
                Return NoDuplicatesAllowed(target, New NoDuplicatesAllowedArgs(ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)._TransactionNumberProperty,
                                                                                "[ic].[ManufactureOrder]",
                                                                                "ManufactureOrderNumber",
                                                                                "ManufactureOrderId",
                                                                                Nothing))
            Else
                Return True
            End If

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so objects are created only through the factory methods.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Finds the id for a transaction number and then loads through the id overload. The number
        ''' is passed as a query parameter, and only fixed table and column names go into the SQL
        ''' text. No match throws DoesNotExistException.
        ''' </summary>
        Public Overloads Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As ManufactureIssue

            Dim id = ScalarCommand.Execute(Of Integer?)(
                                            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                                        "ManufactureIssueId",
                                                        "[ic].[ManufactureIssue]",
                                                        "ManufactureIssueNumber"), "@TransactionNumber", transactionNumber)

            If id.HasValue Then Return GetObject(sourceObject, id.Value)

            Throw New DoesNotExistException(GetType(ManufactureIssue))

        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub OnCreate()
            ' A new issue starts with an empty line list.
            LoadProperty(_LinesProperty, ManufactureIssueLineList.NewList)
        End Sub

        ''' <summary>
        ''' Reads three result sets in order: the header, then the lines, then the materials.
        ''' NextResult moves between them, so the reads must stay in this order.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[getManufactureIssue]"

                    command.Parameters.AddWithValue("@ManufactureIssueId", Id)
                    Using SDR As New ExtendedSafeDataReader(command.ExecuteReader)

                        ' No header row means the id is unknown, so the fetch stops before any
                        ' property is loaded.
                        If Not SDR.Read() Then Throw New DoesNotExistException(GetType(ManufactureIssue))
                        With SDR
                            LoadProperty(_IdProperty, .GetInteger("ManufactureIssueId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("ManufactureIssueNumber"))

                            ' The stored number is still loaded, but a type that uses automatic
                            ' numbering is flagged so the rules treat it as generated.
                            If Me.UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)

                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))

                            LoadProperty(_UseWorkOrderProperty, .GetBoolean("UseWorkOrder"))

                            LoadProperty(_ManufactureWorkOrderStatusProperty, .GetNullableEnum(Of Enumerations.ManufactureWorkOrderStatus)("ManufactureWorkOrderStatusId"))

                            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
                            LoadProperty(_CustomerCodeAndNameProperty, .GetString("CustomerCodeAndName"))

                            LoadProperty(_PriorityProperty, .GetInteger("PriorityId"))
                            LoadProperty(_ManufactureOnProperty, .GetNullableDateTime("ManufactureOn"))

                            LoadProperty(_ManufactureBeforeProperty, .GetNullableDateTime("ManufactureBefore"))
                            LoadProperty(_ManufactureCompletedOnProperty, .GetNullableDateTime("ManufactureCompletedOn"))

                            LoadProperty(_SourceTransactionIdProperty, .GetInteger("SourceTransactionId"))
                            LoadProperty(_SourceTransactionLineIdProperty, .GetInteger("SourceTransactionLineId"))
                            LoadProperty(_SourceTransactionTypeProperty, .GetNullableEnum(Of TransactionType)("SourceTransactionTypeId"))

                            ' A posted row is marked processed before the lines load, and this
                            ' also decides whether rules are checked below.
                            If .GetBoolean("IsPosted") Then
                                MarkProcessed()
                            End If

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            .NextResult()

                            LoadProperty(_LinesProperty, ManufactureIssueLineList.GetList(SDR))
                            .NextResult()

                            LoadProperty(_MaterialsProperty, ManufactureMaterialLineList.GetList(SDR, Me.TransactionType))

                            ' Processed issues are read-only history, so their rules are not run
                            ' again on load.
                            If Not Me.IsProcessed Then CheckRules(ValidationRuleState.OnFetch)

                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the header through [ic].[mergeManufactureIssue], then the lines and materials,
        ''' which take the header's Id. Posting updates the source order first and its quantities
        ''' after, as a return does.
        ''' </summary>
        Protected Overrides Sub OnInsertUpdate(IsPosted As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' A generated number is taken only when a new automatic issue is first saved, so
                ' later edits keep it.
                If IsAutomatic AndAlso MyBase.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))
                If IsPosted Then ManufactureOrder.UpdateOrder(Me)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[mergeManufactureIssue]"
                    With command.Parameters
                        ' The id and modified time are input and output, so the procedure can
                        ' return a new id and the stored timestamp.
                        Dim idParam = .AddWithValue("@ManufactureIssueId", Id)
                        idParam.Direction = ParameterDirection.InputOutput
                        Dim modifiedParam = .AddWithValue("@LastModifiedOn", DateTime.Now)
                        modifiedParam.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@ManufactureIssueNumber", TransactionNumber)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@SourceTransactionTypeId", If(SourceTransactionType.HasValue, CObj(Convert.ToInt32(SourceTransactionType)), DBNull.Value))
                        .AddWithValue("@SourceTransactionId", SourceTransactionId)
                        .AddWithValue("@SourceTransactionLineId", SourceTransactionLineId)
                        .AddWithValue("@TransactionDate", TransactionDate)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@UseWorkOrder", UseWorkOrder)
                        .AddWithValue("@ManufactureWorkOrderStatusId", If(ManufactureWorkOrderStatus.HasValue, CObj(Convert.ToInt32(ManufactureWorkOrderStatus)), DBNull.Value))
                        .AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                        ' A priority of 0 is saved as NULL, which matches ValidPriority treating 0
                        ' as no priority.
                        .AddWithValue("@PriorityId", If(Priority = 0, DBNull.Value, CObj(Priority)))
                        .AddWithValue("@ManufactureOn", If(ManufactureOn.HasValue, CObj(ManufactureOn.Value), DBNull.Value))
                        .AddWithValue("@ManufactureBefore", If(ManufactureBefore.HasValue, CObj(ManufactureBefore.Value), DBNull.Value))
                        .AddWithValue("@ManufactureCompletedOn", If(ManufactureCompletedOn.HasValue, CObj(ManufactureCompletedOn.Value), DBNull.Value))
                        .AddWithValue("@IsPosted", IsPosted)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                        ' Batch and sequence numbers are sent only when posting.
                        If IsPosted Then
                            .AddWithValue("@BatchNo", BatchNo)
                            .AddWithValue("@SequenceNo", SequenceNo)
                        End If
                        command.ExecuteNonQuery()

                        _LastModifiedBy = Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(modifiedParam.Value)
                        ' For a first save, the returned id is loaded, and the creation fields
                        ' copy the modification fields because both describe the same write.
                        If MyBase.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If
                    End With
                End Using

                If IsPosted Then
                    ' Quantities on the source order are updated only after the header row is
                    ' written. The log entry is then written, and custom fields are archived under
                    ' the type name, such as ManufactureIssue for the header and
                    ' ManufactureIssueLine for each line.
                    ManufactureOrder.UpdateQuantities(Me)
                    ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Process)
                    Core.ExtendedProperties.ExtendedPropertyList.ArchiveCustomFields(Me, [Enum].GetName(GetType(TransactionType), TransactionType))
                    For Each ln As ManufactureIssueLine In Lines
                        Core.ExtendedProperties.ExtendedPropertyList.ArchiveCustomFields(ln, String.Format("{0}Line", [Enum].GetName(GetType(TransactionType), TransactionType)))
                    Next
                Else
                    ' Unposted saves are logged as Add or Edit depending on whether the object was
                    ' new.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(MyBase.IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
                End If

                ' Children are saved after the header, so new lines and materials can use its Id.
                Csla.DataPortal.UpdateChild(Lines, Me, IsPosted)
                ' Updates the child fields held by the field manager, passing the same posting
                ' flag.
                FieldManager.UpdateChildren(Me, IsPosted)
            End Using
        End Sub

        ''' <summary>
        ''' The delete is logged before the procedure runs, so an entry is written even if the
        ''' delete then fails.
        ''' </summary>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)
                Using Command = cm.Connection.CreateCommand
                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = "[ic].[deleteManufactureIssue]"
                    Command.Parameters.AddWithValue("@ManufactureIssueId", Id)
                    Command.ExecuteNonQuery()
                End Using
            End Using

        End Sub

#End Region

    End Class
End Namespace
