' Loads, saves, deletes and posts a manufacture return that is raised against a manufacture order
' or a manufacture issue, on top of the shared manufacture transaction base. Fetch reads a header
' row, then the return lines, then the materials, from successive result sets of one stored
' procedure. Save merges the header first and then pushes the lines and other children through the
' data portal. Before rules run, every product on the lines and materials is locked through a
' stored procedure. Posting adds paired ledger entries for materials and for diminishing-stock
' return lines after the base postings.
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder

Namespace Inventory.Transaction

    ''' <summary>
    ''' Sealed and serializable; the constructor is private, so instances come only from the factory
    ''' and data access paths.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ManufactureReturn
        Inherits ManufactureTransaction(Of  ManufactureReturn, ManufactureReturnLineList, ManufactureReturnLine)


#Region "CalvefenTransactionBase Override"

        ''' <summary>
        ''' Identifies the object as a manufacture return; the value is reused below as the
        ''' materials list type, in every ledger posting and in the names under which custom fields
        ''' are archived.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As Core.Enumerations.TransactionType
            Get
                Return Core.Enumerations.TransactionType.ManufactureReturn
            End Get
        End Property

        ''' <summary>
        ''' Only manufacture orders and manufacture issues may be the source of a return. A new list
        ''' is built on each read, so changing a returned list does not affect later reads.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of Core.Enumerations.TransactionType)
            Get
                Return New List(Of Core.Enumerations.TransactionType) From
                         {Core.Enumerations.TransactionType.ManufactureOrder, Core.Enumerations.TransactionType.ManufactureIssue}
            End Get
        End Property

        ''' <summary>
        ''' Description of the automatic ledger postings, as on a manufacture issue.
        ''' </summary>
        Private Const _AUTOPOSTING As String = "AUTOPOSTING"

        ''' <summary>
        ''' Base postings are added first, then two entries for each qualifying material line and
        ''' each diminishing-stock return line, all with the same description, number, date and
        ''' type.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As Core.Transaction.AutoPostingList, Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' Control accounts come from the product group when the product posts by group,
            ' otherwise from the line's location; each account stays 0 until it is assigned.
            For Each Line As ManufactureMaterialLine In Materials
                Dim MaterialInventoryControl As Integer = 0
                Dim MaterialCostOfManufactureControl As Integer = 0
                Dim LabourControl As Integer = 0
                Dim LabourAccrualControl As Integer = 0
                Dim OverheadControl As Integer = 0
                Dim OverheadAccrualControl As Integer = 0

                If Line.ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                    MaterialInventoryControl = Line.ProductDetails.Group.InventoryControl.Id
                    MaterialCostOfManufactureControl = Line.ProductDetails.Group.CostOfManufacturingControl.Id
                    LabourControl = Line.ProductDetails.Group.LabourControl.Id
                    LabourAccrualControl = Line.ProductDetails.Group.LabourAccrualControl.Id
                    OverheadControl = Line.ProductDetails.Group.OverheadControl.Id
                    OverheadAccrualControl = Line.ProductDetails.Group.OverheadAccrualControl.Id
                Else
                    MaterialInventoryControl = Line.LocationDetails.InventoryControl.Id
                    MaterialCostOfManufactureControl = Line.LocationDetails.CostOfManufacturingControl.Id
                    LabourControl = Line.LocationDetails.LabourControl.Id
                    LabourAccrualControl = Line.LocationDetails.LabourAccrualControl.Id
                    OverheadControl = Line.LocationDetails.OverheadControl.Id
                    OverheadAccrualControl = Line.LocationDetails.OverheadAccrualControl.Id
                End If
                ' A diminishing-stock material puts Line.Cost in the first amount on the inventory
                ' control and in the second amount on the cost-of-manufacturing control, so the
                ' pair balances.
                If Line.ProductDetails.IsDiminishingStock Then
                    AutoPostings.Add(GLPosting.NewObject(MaterialInventoryControl, Line.Cost, 0, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                    AutoPostings.Add(GLPosting.NewObject(MaterialCostOfManufactureControl, 0, Line.Cost, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                Else
                    ' Non-stock materials post only when they are labour or overhead items. A
                    ' labour line is skipped when its labour control is 0, and an overhead line
                    ' when its overhead accrual control is 0; any other item type adds nothing.
                    If Line.ItemType = Core.Enumerations.ComponentItemType.LabourItem AndAlso LabourControl <> 0 Then
                        ' Here the cost goes in the second amount on the labour control and in the
                        ' first on the accrual, the reverse of the stock pair above.
                        AutoPostings.Add(GLPosting.NewObject(LabourControl, 0, Line.Cost, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(LabourAccrualControl, Line.Cost, 0, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                    End If
                    ' Overhead follows the labour pattern: the cost goes in the second amount on
                    ' the overhead control and in the first on the overhead accrual.
                    If Line.ItemType = Core.Enumerations.ComponentItemType.OverheadCost AndAlso OverheadAccrualControl <> 0 Then
                        AutoPostings.Add(GLPosting.NewObject(OverheadControl, 0, Line.Cost, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(OverheadAccrualControl, Line.Cost, 0, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                    End If
                End If
            Next

            ' Return lines that are not diminishing stock add no postings.
            For Each Line As ManufactureReturnLine In Lines
                If Line.ProductDetails.IsDiminishingStock Then
                    Dim InventoryControl As Integer = 0
                    Dim CostOfManufactureControl As Integer = 0
                    If Line.ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                        InventoryControl = Line.ProductDetails.Group.InventoryControl.Id
                        CostOfManufactureControl = Line.ProductDetails.Group.CostOfManufacturingControl.Id
                    Else
                        ' The location fallback uses the return line's source location, not the
                        ' location used for materials.
                        InventoryControl = Line.SourceLocationDetails.InventoryControl.Id
                        CostOfManufactureControl = Line.SourceLocationDetails.CostOfManufacturingControl.Id
                    End If
                    ' Stock value sits opposite to the material pair: second amount on inventory,
                    ' first on cost of manufacturing. For example, a line with stock value 50 adds
                    ' 0/50 on inventory and 50/0 on cost of manufacturing.
                    AutoPostings.Add(GLPosting.NewObject(InventoryControl, 0, Line.StockValue, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                    AutoPostings.Add(GLPosting.NewObject(CostOfManufactureControl, Line.StockValue, 0, _AUTOPOSTING, TransactionNumber, String.Empty, TransactionDate, TransactionType, 0))
                End If
            Next
        End Sub

        ''' <summary>
        ''' During processing of Manufacture Return transactions any items/products that are linked to the transaction 
        ''' are locked to prevent simultaneous access, therefore we ensure that this is lock is obtained before
        ''' determining wip etc
        ''' </summary>
        ''' <remarks>
        ''' Methods depend on this mechanism:
        ''' <list type="bullet">
        '''      <item>ManufactureReturnLine.GetStockValue</item>
        ''' </list>
        ''' </remarks>
        Protected Overrides Sub DoCheckRulesWithLocking()

            ' Product ids from lines and materials are gathered into one list and then
            ' de-duplicated again below, because the same product can appear in both.
            Dim products = New List(Of Integer)()

            ' The table goes to the procedure as a table-valued parameter with a single ProductId
            ' column, one row per distinct product.
            Using ProductsToLock As New DataTable()
                ProductsToLock.Columns.Add("ProductId", GetType(Integer))

                ' Each line is viewed through IManufactureTransactionLine to read its Product id.
                For Each ProductId As Integer In
                    (From ln As IManufactureTransactionLine In Lines.Cast(Of IManufactureTransactionLine) Select ln.Product).ToList().Distinct().ToList()
                    products.Add(ProductId)
                Next

                For Each ProductId As Integer In
                    (From mat In Materials Select mat.Product).ToList.Distinct().ToList()
                    products.Add(ProductId)
                Next

                ' Example: lines with products 3, 3 and 7, and materials with 7 and 9, give rows
                ' 3, 7 and 9.
                For Each ProductId As Integer In products.Distinct().ToList()
                    ProductsToLock.Rows.Add(ProductId)
                Next

                ' The lock must be taken before MyBase.DoCheckRulesWithLocking runs; calling the
                ' base first would compute values before the lock is held.
                ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", New Dictionary(Of String, Object) From {{"@Products", ProductsToLock}}, False)
            End Using

            MyBase.DoCheckRulesWithLocking()
        End Sub

        Protected Overloads Overrides Function GetShortTransactionName() As String
            Return "Return"
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Rejects a duplicate automatic number. It passes the id and automatic-flag property
            ' names, plus the table, number column and key column to check against.
            ValidationRules.AddRule(AddressOf NoDuplicateAutoTransactionNumberAllowed, New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[ic].[ManufactureReturn]", "ManufactureReturnNumber", "ManufactureReturnId"))
            ' Re-evaluated whenever the Lines property is checked.
            ValidationRules.AddRule(Of ManufactureReturn)(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)
        End Sub

        ''' <summary>
        ''' Fails only when the return is processed and the line list holds deleted lines; an
        ''' unprocessed return may drop lines freely.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(target As ManufactureReturn, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted() Then
                e.Description = "Cannot delete lines after manufacture return has been processed"
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region "Constructor"

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "Factory Methods"

        Public Overloads Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As ManufactureReturn

            ' Resolve the primary key of the manufacture return
            Dim ManufactureReturnId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                                 "ManufactureReturnId",
                                                 "[ic].[ManufactureReturn]",
                                                 "ManufactureReturnNumber"),
                                                 "@TransactionNumber", transactionNumber)
            ' A number with no matching row yields no value, and the method then throws
            ' DoesNotExistException instead of returning Nothing.
            If ManufactureReturnId.HasValue Then
                Return GetObject(sourceObject, ManufactureReturnId.Value)
            End If

            Throw New DoesNotExistException(GetType(ManufactureReturn))
        End Function

#End Region

#Region "Data Access - Root Level"

        ''' <summary>
        ''' A new return starts with an empty line list; materials are not assigned here.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            ' no need to call base - property objects are created during initialization
            LoadProperty(_LinesProperty, ManufactureReturnLineList.NewList())
        End Sub

        ''' <summary>
        ''' Reads three result sets in a fixed order: header, return lines, then materials. The
        ''' NextResult steps depend on the procedure keeping that order.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)
            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = Manager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[getManufactureReturn]"
                    command.Parameters.AddWithValue("@ManufactureReturnId", Id)
                    Using reader As ExtendedSafeDataReader = New ExtendedSafeDataReader(command.ExecuteReader)
                        If reader.Read Then
                            With reader
                                LoadProperty(_IdProperty, .GetInteger("ManufactureReturnId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("ManufactureReturnNumber"))
                                ' IsAutomatic is not read from the row; it is set from the
                                ' UseAutomaticNumbering setting.
                                If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                                LoadProperty(_NotesProperty, .GetString("Notes"))
                                LoadProperty(_SourceTransactionIdProperty, .GetInteger("SourceTransactionId"))
                                LoadProperty(_SourceTransactionLineIdProperty, .GetInteger("SourceTransactionLineId"))
                                LoadProperty(_SourceTransactionTypeProperty, .GetNullableEnum(Of Core.Enumerations.TransactionType)("SourceTransactionTypeId"))
                                ' A posted row marks the object processed, which skips the
                                ' fetch-time rule check below and makes the delete-lines rule fail
                                ' if lines are removed.
                                If .GetBoolean("IsPosted") Then MarkProcessed()
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                .NextResult()
                                LoadProperty(_LinesProperty, ManufactureReturnLineList.GetList(reader))
                                .NextResult()
                                LoadProperty(_MaterialsProperty, ManufactureMaterialLineList.GetList(reader, TransactionType))
                                ' Processed returns are loaded without rechecking rules.
                                If Not IsProcessed Then CheckRules(Validation.ValidationRuleState.OnFetch)
                            End With
                        Else
                            ' No header row means the id does not exist.
                            Throw New DoesNotExistException(GetType(ManufactureReturn))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the header through one merge procedure, then saves the lines and remaining
        ''' children inside the same connection manager scope.
        ''' </summary>
        Protected Overrides Sub OnInsertUpdate(IsPosted As Boolean)
            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' A new automatic return draws its next number before the merge, so the stored
                ' number is the generated one.
                If IsAutomatic AndAlso MyBase.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))
                If IsPosted Then
                    ' When posting, the manufacture order is updated before the header is written,
                    ' and its quantities are updated after the merge.
                    ManufactureOrder.UpdateOrder(Me)
                End If
                Using command As SqlClient.SqlCommand = Manager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[mergeManufactureReturn]"
                    With command
                        ' Id and LastModifiedOn are in/out parameters. The procedure returns the
                        ' new id for inserts and the stored modification time, and these replace
                        ' the local values below.
                        Dim parameterIdOutputValue = .Parameters.AddWithValue("@ManufactureReturnId", Id)
                        parameterIdOutputValue.Direction = ParameterDirection.InputOutput
                        Dim parameterLastModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                        parameterLastModifiedOn.Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@ManufactureReturnNumber", TransactionNumber)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@TransactionDate", TransactionDate)
                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)
                        .Parameters.AddWithValue("@Notes", Notes)
                        .Parameters.AddWithValue("@SourceTransactionTypeId", Convert.ToInt32(SourceTransactionType))
                        .Parameters.AddWithValue("@SourceTransactionId", SourceTransactionId)
                        .Parameters.AddWithValue("@SourceTransactionLineId", SourceTransactionLineId)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "<application-key>")
                        ' Batch and sequence numbers are sent only when posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If
                        .ExecuteNonQuery()
                        _LastModifiedBy = Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(parameterLastModifiedOn.Value)
                        ' For a new record the creator fields copy the modifier values just set,
                        ' so creation and last-modified match on insert.
                        If MyBase.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(parameterIdOutputValue.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        If IsPosted Then
                            ManufactureOrder.UpdateQuantities(Me)
                            'Update ApplicationLog
                            ApplicationLog.WriteEntry(Convert.ToInt32(parameterIdOutputValue.Value), Me.GetType(), Core.Enumerations.ApplicationLogAction.Process)
                            'Archive custom fields
                            ExtendedPropertyList.ArchiveCustomFields(Me, [Enum].GetName(GetType(Core.Enumerations.TransactionType), TransactionType))

                            ' Each return line's custom fields are archived under the type name
                            ' with a Line suffix, for example ManufactureReturnLine.
                            For Each ln As ManufactureReturnLine In Lines
                                ExtendedPropertyList.ArchiveCustomFields(ln, String.Format("{0}Line", [Enum].GetName(GetType(Core.Enumerations.TransactionType), TransactionType)))
                            Next
                        Else
                            ' Unposted saves log Add for new records and Update otherwise.
                            ApplicationLog.WriteEntry(Convert.ToInt32(parameterIdOutputValue.Value), Me.GetType(), If(MyBase.IsNew, Core.Enumerations.ApplicationLogAction.Add, Core.Enumerations.ApplicationLogAction.Update))
                        End If
                    End With

                    ' Lines are saved after the header, with this object as parent and the posted
                    ' flag, so a newly loaded id is available to them.
                    Csla.DataPortal.UpdateChild(Lines, Me, IsPosted)
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Only the id is passed to the delete procedure; the log entry is written first, using the
        ''' same id.
        ''' </summary>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)
            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(Id, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)
                Using command As SqlClient.SqlCommand = Manager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[deleteManufactureReturn]"
                    With command
                        .Parameters.AddWithValue("@ManufactureReturnId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
