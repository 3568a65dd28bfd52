' Holds a stock transfer document as a CSLA business object: header fields for number,
' description, date and landed cost settings, plus a list of transfer lines. DataPortal_Create
' sets defaults, DataPortal_Fetch reads the header and then the lines from two result sets, and
' DataPortal_Insert and DataPortal_Update save it unposted through DoInsertUpdate(False).
' DoProcess posts instead: it runs update rules, marks every line dirty and calls
' DoInsertUpdate(True), which first spreads the landed cost over the lines.
' DoCheckRulesWithLocking locks the products on the lines before the base rule check. The ledger
' posting members collect job, service and general ledger entries from each line, and Reverse
' swaps every line's direction.
Imports Calvefen.Vision.Platform.Core.BusinessExtensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Common.BusinessObjectFactory
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Common.BackgroundProcess
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Inventory.Validation.CommonRules
Imports Csla.Data


Namespace Inventory.Transaction

    <Serializable>
    Partial Public NotInheritable Class StockTransfer
        Inherits CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine)
        Implements IStockTransaction, ITransactionDocument, ICloneAsNew

#Region " Business Methods "

#Region "Overrides"

        ''' <summary>
        ''' Registered property infos back the properties below; LoadProperty on them, as used by
        ''' the data portal methods, sets values without the write checks that SetProperty goes
        ''' through.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _LandedCostMethodProperty As PropertyInfo(Of LandedCostCalculationMethod) = RegisterProperty(Of LandedCostCalculationMethod)(Function(c) c.LandedCostMethod)
        Private Shared ReadOnly _LandedCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LandedCost)


        ''' <summary>
        ''' Returns the transaction Id
        ''' </summary>
        ''' <value>An integer value representing the unique Id of the object</value>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Id has no setter; it is set only by LoadProperty during fetch and after the
                ' first insert, and by SetProperty in CloneAsNew.
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns / sets the transaction number.
        ''' </summary>
        ''' <value>A string value representing the transaction number</value>
        ''' <remarks></remarks>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Shadows Property TransactionNumber As String
            Get
                ' Both accessors forward to the base property, so reading or writing through this
                ' type or through the base class gives the same value.
                Return MyBase.TransactionNumber
            End Get
            Set(value As String)
                MyBase.TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Returns / sets the document description.
        ''' </summary>
        ''' <value>A string value representing the document description</value>
        ''' <remarks></remarks>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                ' Writes go through SetProperty, so the CanWriteProperty override in this class
                ' decides whether the change is allowed, for example after the transfer is
                ' processed.
                SetProperty(_DescriptionProperty, value)

            End Set
        End Property

        ''' <summary>
        ''' Returns / sets the TransactionDate of the object
        ''' </summary>
        ''' <value>A date value representing the transaction date</value>
        ''' <remarks></remarks>
        Public Property TransactionDate() As Date Implements IStockTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal Value As Date)
                ' The ValidTransactionDate and ValidTurnoverYear rules are attached to this
                ' property in AddBusinessRules, so they run again on each change.
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property

        Protected Overrides ReadOnly Property LockDescription As String
            Get
                Return "Product Transfer"
            End Get
        End Property

        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                ' Only the header date is offered for the date checks; the lines add no dates of
                ' their own here.
                Return New List(Of Date) From {TransactionDate}
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.StockTransfer
            End Get
        End Property

        Protected Overrides Sub DoProcess()
            ' The OnUpdate state is one of the two states in which DuplicateSerialNumbersExist
            ' does its check, so posting cannot go ahead on duplicate serial numbers without that
            ' rule being evaluated.
            CheckRules(ValidationRuleState.OnUpdate) 'Run rules to ensure all objects have been checked / marked

            ' Every line is flagged dirty so that the child update in DoInsertUpdate saves all
            ' lines with the posted flag, not only the lines edited since the last save.
            Lines _
                .ToList() _
                .ConvertAll(Function(obj) DirectCast(obj, ITransactionLine)) _
                .ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty()) 'Flag the object as dirty

            ' Passing True makes the save a posting: landed cost is split across the lines, batch
            ' and sequence numbers are sent, and the log entry is recorded as a Process action.
            DoInsertUpdate(True)

        End Sub

        Protected Overrides ReadOnly Property JobLedgerPostings As IEnumerable(Of IPostJCTransactionLine)
            Get
                ' Each line appends its own job ledger entries to this shared list; lines with
                ' nothing to post add nothing, and an empty transfer gives an empty list.
                Dim list As New List(Of IPostJCTransactionLine)
                Lines.ToList() _
                     .ForEach(Sub(obj) obj.AddJobLedgerPostings(list))

                Return list
            End Get
        End Property

        Protected Overrides ReadOnly Property ServiceLedgerPostings As IEnumerable(Of IPostSVTransactionLine)
            Get
                ' Same pattern as the job postings: one list filled by each line in turn.
                Dim list As New List(Of IPostSVTransactionLine)
                Lines.ToList() _
                     .ForEach(Sub(obj) obj.AddServiceLedgerPostings(list))
                Return list
            End Get
        End Property

        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            ' Base postings go into the list first, then each line appends its general ledger
            ' entries using the same auto posting settings.
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            Lines.ToList() _
                 .ForEach(Sub(obj) obj.AddGeneralLedgerPostings(AutoPostings, Postings))

        End Sub

        Protected Overrides Sub DoCheckRulesWithLocking()
            'Lock products from being modified until we commit / rollback
            Dim ProductIds As New DataTable

            ' A one-column table is built so the product ids can be passed to the stored procedure
            ' as a single table-valued parameter.
            ProductIds.Columns.Add("ProductId", GetType(Integer))

            ' Distinct keeps each product once, so a product appearing on three lines is sent and
            ' locked only once.
            Dim Products = (From obj As IStockTransferLine In Lines
                            Select obj.Product).Distinct

            For Each Id As Integer In Products
                ProductIds.Rows.Add(Id)
            Next

            ' The lock runs before the base rule check, so the products stay locked while the
            ' rules run and until the surrounding transaction commits or rolls back.
            ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", New Dictionary(Of String, Object) From {{"@Products", ProductIds}}, False)

            MyBase.DoCheckRulesWithLocking()

        End Sub

        ''' <summary>
        ''' Reverses the transfer by swapping the source and destination of each line
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Reverse()

            ' Try/Finally makes sure list change events are switched back on and the change notice
            ' is raised even if building a replacement line throws.
            Try
                ' Events are suppressed while items are replaced one by one, so bound views get a
                ' single notice from PropertyHasChanged instead of one per item.
                DirectCast(Lines, ComponentModel.BindingList(Of StockTransferLine)).RaiseListChangedEvents = False

                Dim newLines As New List(Of StockTransferLine)
                Dim intTotalCount As Integer = 0

                ' Source and destination are copied before anything is changed, so the swap uses
                ' the original values of each line.
                Dim locSourceCopy As Integer = 0
                Dim locDestinationCopy As Integer = 0
                Dim line As StockTransferLine = Nothing

                Lines.ToList().ForEach( _
                                             Sub(obj)
                                                 locSourceCopy = obj.Source
                                                 locDestinationCopy = obj.Destination
                                                 line = Nothing

                                                 ' A location-to-location line is reversed in place,
                                                 ' while job and supplier transfers are replaced by a
                                                 ' new line of the mirrored type because the
                                                 ' direction is part of the line type. For example, a
                                                 ' J2L line from source 7 to destination 3 becomes an
                                                 ' L2J line with source 3 and destination 7.
                                                 If TypeOf obj IsNot L2LStockTransferLine Then

                                                     Select Case True
                                                         Case TypeOf obj Is J2LStockTransferLine
                                                             line = L2JStockTransferLine.NewObject

                                                         Case TypeOf obj Is L2JStockTransferLine
                                                             line = J2LStockTransferLine.NewObject

                                                         Case TypeOf obj Is S2LStockTransferLine
                                                             line = L2SStockTransferLine.NewObject

                                                         Case TypeOf obj Is L2SStockTransferLine
                                                             line = S2LStockTransferLine.NewObject

                                                     End Select

                                                     'Set additional properties
                                                     If line.CanWriteProperty("Charge") Then line.Charge = obj.Charge
                                                     ' Optional values are copied only when the new line
                                                     ' type allows writing them, so properties that exist
                                                     ' on one direction but not the other are skipped.
                                                     If line.CanWriteProperty("Cost") Then line.Cost = obj.Cost
                                                     If line.CanWriteProperty("CostCategory") Then line.CostCategory = obj.CostCategory
                                                     If line.CanWriteProperty("CostCentre") Then line.CostCentre = obj.CostCentre
                                                     If line.CanWriteProperty("Stage") Then line.Stage = obj.Stage

                                                     'Set normal values
                                                     line.Source = locDestinationCopy
                                                     ' The swap itself: the new line runs from the old
                                                     ' destination back to the old source.
                                                     line.Destination = locSourceCopy
                                                     line.Notes = obj.Notes
                                                     line.Product = obj.Product
                                                     ' Product, quantity, notes and unit of measure are
                                                     ' copied unchanged, so the reversed line moves the
                                                     ' same amount of the same product.
                                                     line.Quantity = obj.Quantity
                                                     If line.CanWriteProperty("Charge") Then
                                                         line.Charge = obj.Charge
                                                     End If
                                                     If line.CanWriteProperty("Tracking") Then
                                                         line.Tracking = obj.Tracking
                                                     End If
                                                     line.UnitOfMeasure = obj.UnitOfMeasure
                                                     newLines.Add(line)
                                                 Else
                                                     obj.Source = locDestinationCopy
                                                     obj.Destination = locSourceCopy
                                                     newLines.Add(obj)
                                                 End If

                                                 intTotalCount += 1
                                             End Sub)

                ' The collected lines are written back only when at least one of them is not a
                ' comment-type line.
                If newLines.Any(Function(obj) obj.TransferType <> TransferType.Comment) Then

                    ' The counter is reset here because it now serves as the index into Lines.
                    intTotalCount = 0

                    For Each line In newLines

                        ' Lines are replaced by position, so the count and order of the lines stay
                        ' the same as before the reversal.
                        Lines.Item(intTotalCount) = line

                        intTotalCount += 1
                    Next
                End If
            Finally
                DirectCast(Lines, ComponentModel.BindingList(Of StockTransferLine)).RaiseListChangedEvents = True
                ' One property-changed notice for Lines stands in for all the item changes
                ' suppressed above.
                Me.PropertyHasChanged(_LinesProperty.Name)
            End Try

            ' Rules are re-run on the list because most of its items are now new line objects that
            ' have not been checked yet.
            Lines.CheckRules()
        End Sub

        ''' <summary>
        ''' The order of the checks matters: the four totals are never writable; next, an existing
        ''' processed transfer refuses every other property unless AllowWriteAfterProcess is set;
        ''' only then do the landed cost and number cases apply. For example, LandedCostMethod on a
        ''' posted transfer returns False, although the branch for it would return True.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals("TotalVolumeIn") OrElse _
                propertyName.Equals("TotalVolumeOut") OrElse _
                propertyName.Equals("TotalWeightIn") OrElse _
                propertyName.Equals("TotalWeightOut") Then

                Return False

            ElseIf (Not IsNew) AndAlso IsProcessed AndAlso Not AllowWriteAfterProcess Then
                Return False

            ElseIf propertyName.Equals("TransferNumber") Then
                ' TransferNumber is treated as an alias, so it gets the same permission as
                ' TransactionNumber.
                Return MyBase.CanWriteProperty("TransactionNumber")

            ElseIf propertyName.Equals(_LandedCostMethodProperty.Name) Then
                Return True

            ElseIf propertyName.Equals(_LandedCostProperty.Name) Then
                ' LandedCost can only be edited once a calculation method other than None has been
                ' chosen.
                Return LandedCostMethod <> Enumerations.LandedCostCalculationMethod.None

            Else
                Return MyBase.CanWriteProperty(propertyName)

            End If

        End Function


#End Region

#Region "Property Overrides"

        Protected Overrides ReadOnly Property AllowsTracking As Boolean
            Get
                ' Returning True lets the base transaction handle serial and batch tracking data
                ' on the lines.
                Return True
            End Get
        End Property

#End Region

#Region "Properties"

        Public Property LandedCostMethod As LandedCostCalculationMethod
            Get
                Return GetProperty(_LandedCostMethodProperty)
            End Get
            Set(value As LandedCostCalculationMethod)
                SetProperty(_LandedCostMethodProperty, value)
            End Set
        End Property

        Public Property LandedCost As Decimal
            Get
                Return GetProperty(_LandedCostProperty)
            End Get
            Set(value As Decimal)
                ' The amount is rounded to the base currency's decimal places when set; with two
                ' places, Math.Round on a Decimal rounds midpoints to even, so 10.005 becomes
                ' 10.00 and 10.015 becomes 10.02.
                SetProperty(_LandedCostProperty, Math.Round(value, BaseCurrencyDetails.Decimals))
            End Set
        End Property

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Adds validation rules to the base class
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()

            ' Base rules are added first, then the transfer-specific ones.
            MyBase.AddBusinessRules()

            ' The transaction number must not already exist in the TransferNumber column of
            ' [ic].[Transfer], with TransferId given as the table's key column.
            ValidationRules.AddRule(Of StockTransfer, NoDuplicatesAllowedArgs) _
                                              (AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[ic].[Transfer]", "TransferNumber", "TransferId", Nothing))

            ValidationRules.AddRule(Of StockTransfer)(AddressOf ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of StockTransfer)(AddressOf ValidTurnoverYear, _TransactionDateProperty)

            ' The serial number check is tied to the Lines property, so it is evaluated whenever
            ' Lines is checked, with 50 as its rule priority.
            ValidationRules.AddRule(Of StockTransfer)(AddressOf DuplicateSerialNumbersExist, "Lines", 50)
        End Sub

        ''' <summary>
        ''' Outside the OnFetch and OnUpdate states the rule always passes. In those states it
        ''' records, for each serial number, the LineNo of the first line that uses it, and reports
        ''' every later use in one combined message.
        ''' </summary>
        Private Shared Function DuplicateSerialNumbersExist(target As StockTransfer, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.OnUpdate Then

                Dim message As New System.Text.StringBuilder
                Dim lineSerialNumbers As New Dictionary(Of Integer, Integer) 'KEY = SourceId; Value = Line Number

                For Each detail As StockTransferLine In target.Lines
                    ' Serial numbers are read through the tracking interface of each line.
                    Dim trackingLine As ITrackingTransactionLine = detail

                    ' Lines without tracking data are skipped, so untracked products never fail
                    ' this rule.
                    If trackingLine?.Tracking IsNot Nothing Then
                        For Each serialNumber As SerialNumberTransactionInfo In trackingLine.Tracking?.SerialNumbers
                            ' The source record id is used when there is one, otherwise the
                            ' serial's own id, so two entries that point to the same source record
                            ' count as the same serial.
                            Dim serialKey As Integer = If(serialNumber.SourceId > 0, serialNumber.SourceId, serialNumber.Id)
                            Try
                                lineSerialNumbers.Add(serialKey, detail.LineNo)
                            Catch ex As System.Exception
                                message.AppendLine(String.Format("Line {0} has a duplicate serial number of {1} on line {2}", detail.LineNo, serialNumber.SerialNumber, lineSerialNumbers(serialKey)))
                            End Try
                        Next
                    End If

                Next

                ' Any collected text means at least one duplicate was found, so the rule fails
                ' with all duplicates listed together.
                If message.ToString.Length > 0 Then
                    e.Description = message.ToString
                    Return False
                End If
            End If

            Return True

        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents a developer from calling this method
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'Prevents direct creation
        End Sub

        Public Shared Function FetchAndClone(ByVal sourceObject As ITransaction, ByVal transactionId As Integer) As StockTransfer
            ' Loads the existing transfer, blanks its description and landed cost settings with
            ' LoadProperty, then returns a copy made as new. LoadProperty is used because
            ' SetProperty would be refused on a processed transfer.
            Dim result = GetObject(sourceObject, transactionId)

            result.LoadProperty(Of String)(_DescriptionProperty, String.Empty)

            result.LoadProperty(Of LandedCostCalculationMethod)(_LandedCostMethodProperty, Enumerations.LandedCostCalculationMethod.None)

            result.LoadProperty(Of Decimal)(_LandedCostProperty, 0D)

            Return ObjectCloner.CloneAsNew(result)

        End Function

        ''' <summary>
        '''  Retrieves an instance using a TransactionNumber
        ''' </summary>
        ''' <param name="transactionNumber">A string representing the transaction number</param>
        ''' <returns>A populated instance of the object class</returns>
        Public Overloads Shared Function GetObject(sourceObject As ITransaction, ByVal transactionNumber As String) As StockTransfer
            Dim result As StockTransfer
            ' The number is passed as a parameter, and the nullable result lets a missing number
            ' come back as Nothing instead of zero.
            Dim transactionId = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "TransferId", "[ic].[Transfer]", "TransferNumber"), "@TransactionNumber", transactionNumber)

            If transactionId.HasValue Then
                result = GetObject(sourceObject, transactionId.Value)
            Else
                ' When no transfer has that number, the caller gets DoesNotExistException rather
                ' than an empty object.
                Throw New DoesNotExistException(GetType(StockTransfer))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Initialises a new instance of the object
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' A new transfer is dated with the user's system date and starts with an empty line
            ' list.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_LinesProperty, StockTransferLineList.NewList)

            ' With automatic numbering on, the number starts as placeholder text; the real number
            ' is taken in DoInsertUpdate on the first save.
            If UseAutomaticNumbering Then
                'Set up defaults for autonumbering of transaction numbers
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

            End If

            ' The base create runs after these defaults have been loaded.
            MyBase.DataPortal_Create()

        End Sub


        ''' <summary>
        ''' The getTransfer procedure returns two result sets, the header row first and then the
        ''' lines, read in that order.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StockTransfer, Integer))

            'Perform fetch
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandText = "[ic].[getTransfer]"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@TransferId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        With dr
                            .Read()

                            LoadProperty(_IdProperty, .GetInteger("TransferId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("TransferNumber"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            ' The automatic numbering flag comes from the current setting, not
                            ' from a stored value.
                            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                            LoadProperty(_LandedCostMethodProperty, .GetEnum(Of LandedCostCalculationMethod)("LandedCostCalculationMethodId"))
                            LoadProperty(_LandedCostProperty, .GetDecimal("LandedCost"))
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            ' A posted transfer is marked processed, which makes CanWriteProperty
                            ' refuse writes from then on.
                            If .GetBoolean("IsPosted") Then
                                MarkProcessed()
                            End If

                            ' Moves to the second result set so the line list reads the lines from
                            ' the same reader.
                            .NextResult()

                            LoadProperty(_LinesProperty, StockTransferLineList.GetList(dr))

                            ' Rules run in the OnFetch state, so the duplicate serial check is
                            ' applied to the loaded lines.
                            CheckRules(ValidationRuleState.OnFetch)

                        End With
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert saves the transfer as unposted inside a transaction scope; posting only happens
        ''' through DoProcess.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate(False)
        End Sub


        ''' <summary>
        ''' Update takes the same path as insert; the merge procedure and IsNew decide between
        ''' creating and updating.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate(False)
        End Sub


        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of StockTransfer, Integer))

            'Perform delete
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The delete is logged before the delete procedure runs, with the same transfer
                ' id.
                ApplicationLog _
                    .WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteTransfer]"
                    cmd.Parameters.AddWithValue("@TransferId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Spreads the landed cost over the lines that take it, in proportion to each line's base
        ''' quantity, cost, product weight (kg) or volume (litres) as LandedCostMethod says. Lines
        ''' that take none, or a method of None, get 0.
        ''' </summary>
        Private Sub CalculateLandedCostPerLine()
            ' Each line's share is its weight in the split: 0 for lines that do not take landed
            ' cost, otherwise its base quantity, cost, weight in kilograms times base quantity, or
            ' volume in litres times base quantity.
            Dim share As Func(Of StockTransferLine, Decimal) =
                Function(line)
                    If Not line.ApplyLandingCost Then Return 0D
                    Select Case LandedCostMethod
                        Case LandedCostCalculationMethod.Quantity
                            Return line.BaseQuantity
                        Case LandedCostCalculationMethod.Value
                            Return line.Cost
                        Case LandedCostCalculationMethod.Weight
                            ' The product's mass is copied into a new Mass before converting, so
                            ' the product details keep their own unit; a 500 g product converts to
                            ' 0.5 kg, and 4 units give a share of 2.
                            Dim mass As New Core.UnitManagement.Mass With {.Value = line.ProductDetails.Mass.Value, .Measure = line.ProductDetails.Mass.Measure}
                            mass.Convert(Core.UnitManagement.Enumerations.MassUnit.Kilogram)
                            Return line.BaseQuantity * mass.Value
                        Case LandedCostCalculationMethod.Volume
                            Dim volume As New Core.UnitManagement.Volume With {.Value = line.ProductDetails.Volume.Value, .Measure = line.ProductDetails.Volume.Measure}
                            volume.Convert(Core.UnitManagement.Enumerations.VolumeUnit.Litre)
                            Return line.BaseQuantity * volume.Value
                        Case Else
                            Return 0D
                    End Select
                End Function
            ' The total covers all lines; lines that do not take landed cost add 0 to it.
            Dim total As Decimal = Lines.Sum(share)
            For Each line As StockTransferLine In Lines
                line.SetLandedCost(If(total = 0D, 0D, LandedCost * share(line) / total))
            Next
        End Sub

        ''' <summary>
        ''' Performs the insert / update DML statements
        ''' </summary>
        Private Sub DoInsertUpdate(IsPosted As Boolean)

            With Me

                ' A number is taken from automatic numbering only on the first save, so a saved
                ' transfer keeps its number.
                If .IsAutomatic AndAlso .IsNew Then
                    'Don't assign a new key if it already has one
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                End If

                If IsPosted Then
                    ' The landed cost split happens only when posting, so draft saves store the
                    ' header amount without per-line values.
                    CalculateLandedCostPerLine()
                End If

                Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    'Update object values
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[mergeTransfer]"

                        ' The id is sent in and read back: a new transfer sends its current id and
                        ' receives the stored id, which is loaded after the command.
                        Dim pId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@TransferId", Id)
                        pId.Direction = ParameterDirection.InputOutput

                        ' The server's modification time replaces the local one after the command,
                        ' so the audit value matches the database.
                        Dim pLmd As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                        pLmd.Direction = ParameterDirection.InputOutput

                        cmd.Parameters.AddWithValue("@TransferNumber", MyBase.TransactionNumber)
                        cmd.Parameters.AddWithValue("@Description", .Description)
                        cmd.Parameters.AddWithValue("@TransactionDate", .TransactionDate)
                        cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        cmd.Parameters.AddWithValue("@LandedCostCalculationMethodId", .LandedCostMethod)
                        cmd.Parameters.AddWithValue("@LandedCost", .LandedCost)
                        cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                        'Audit fields
                        cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        cmd.Parameters.AddWithValue("@ApplicationKey", "<application-key>")
                        ' Batch and sequence numbers are only sent when posting; draft saves leave
                        ' them out.
                        If IsPosted Then
                            cmd.Parameters.AddWithValue("@BatchNo", .BatchNo)
                            cmd.Parameters.AddWithValue("@SequenceNo", .SequenceNo)

                        End If

                        cmd.ExecuteNonQuery()

                        ' Audit fields are updated from the current user and the returned
                        ' timestamp.
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = CDate(pLmd.Value)

                        ' IsNew still reflects the state before this save here, so creation audit
                        ' values and the returned id are taken only on the first insert.
                        If .IsNew Then
                            LoadProperty(_IdProperty, CInt(pId.Value))
                            'Set audit values
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime

                        End If

                        ' Posting logs a Process action; other saves log Insert or Update
                        ' depending on whether this is the first save. After this, the lines are
                        ' saved with the same posted flag on the same connection.
                        If IsPosted Then
                            ApplicationLog _
                                 .WriteEntry(CType(pId.Value, Integer), Me.GetType, ApplicationLogAction.Process)
                        Else
                            ApplicationLog _
                              .WriteEntry(CType(pId.Value, Integer), Me.GetType, If(.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                        End If


                    End Using

                    'Update child values
                    FieldManager.UpdateChildren(Me, IsPosted)

                End Using

            End With

        End Sub

#End Region

#Region " IStockTransaction "

#Region "ITransactionDocument"

        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                ' A stock transfer has no account, so 0 is returned for the document's account.
                Return 0
            End Get
        End Property

        Private ReadOnly Property IStockTransaction_SourceTransactionType As Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IStockTransaction_TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IStockTransaction_TransactionNumber As String Implements ITransactionDocument.TransactionReference
            Get
                ' The document reference is the transaction number held by the base class.
                Return MyBase.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property IStockTransaction_TransactionType As Enumerations.TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

#End Region

#End Region

#Region " Cloneable As New Overrides "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            ' MarkNew comes first, so the next save inserts a new record, and the SetProperty call
            ' below is not refused by the processed check in CanWriteProperty.
            MarkNew()
            SetProperty(_IdProperty, GetNextId)

            ' Numbering, the number placeholder and the date are reset as for a new transfer, so
            ' the copy does not carry over the source's number or date.
            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

            If UseAutomaticNumbering Then
                'Set up defaults for autonumbering of transaction numbers
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
            End If

            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            ' OnFetch rules re-check the copied lines, including the duplicate serial check.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub


#End Region


    End Class


End Namespace
