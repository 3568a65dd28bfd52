' Models a sales picking slip as a CSLA transaction: header fields, a list of pick lines and a
' list of manufacture materials. A new slip is built by a stored procedure from chosen sales
' orders or order lines. An existing slip is fetched by id or by number. Every save goes through
' one merge procedure, used both for plain saves and for processing, which passes IsPosted as
' true. After processing, bulk actions fill pick quantities and set picked or packed flags, but
' only while AllowWriteAfterProcess holds. Validation rules keep the header Status in step with
' the lines and clear that flag once a delivery or invoice line refers to this pick.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

<Serializable()> _
Partial Public NotInheritable Class SalesPick
    Inherits Core.Transaction.CalvefenTransactionBase(Of SalesPick, SalesPickLineList, SalesPickLine)
    Implements Core.Transaction.ITransactionDocument, Common.Transaction.IMaterials

#Region " Property Registration "

    ''' <summary>
    ''' Database key; DataPortal_Create loads it from GetNextId, and DoInsertUpdate replaces it with
    ''' the merge procedure's output value on the first save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference", String.Empty))
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description", "Description", String.Empty))
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes", "Notes", String.Empty))
    ''' <summary>
    ''' CanWriteProperty refuses changes to this date once the slip is processed.
    ''' </summary>
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
    ''' <summary>
    ''' Has only a getter; the value comes from the create or fetch result set and is passed back
    ''' unchanged on save.
    ''' </summary>
    Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("DeliveryDate"))
    Private Shared ReadOnly _PickerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Picker"))
    ''' <summary>
    ''' Set by users within the limits in CanWriteProperty, and also overwritten silently by
    ''' UpdateSalesPickStatus through LoadProperty.
    ''' </summary>
    Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Core.Enumerations.SalesPickStatus) = RegisterProperty(Of Core.Enumerations.SalesPickStatus)(New PropertyInfo(Of Core.Enumerations.SalesPickStatus)("Status"))
    ''' <summary>
    ''' Starts true on create; on fetch it is the inverse of the PickUsed column, and
    ''' ValidateNotUsed can clear it during an update-state rule check.
    ''' </summary>
    Private Shared ReadOnly _AllowWriteAfterProcessProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("AllowWriteAfterProcess"))
    ''' <summary>
    ''' Filled on fetch from the third result set, created empty on demand by Materials, and written
    ''' only when the slip is posted.
    ''' </summary>
    Private Shared ReadOnly _MaterialsProperty As PropertyInfo(Of Common.Transaction.ManufactureMaterialLineList) = RegisterProperty(Of Common.Transaction.ManufactureMaterialLineList)(New PropertyInfo(Of Common.Transaction.ManufactureMaterialLineList)("Materials"))

#End Region

#Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Public Property Status() As Core.Enumerations.SalesPickStatus
        Get
            Return GetProperty(_StatusProperty)
        End Get
        Set(value As Core.Enumerations.SalesPickStatus)
            SetProperty(_StatusProperty, value)
        End Set
    End Property

    <StringLength(25)> _
    Public Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_ReferenceProperty, value)
        End Set
    End Property

    Public Property TransactionDate() As DateTime
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property

#End Region

#Region " Transient Properties "

    Public ReadOnly Property DeliveryDate() As DateTime
        Get
            Return GetProperty(_DeliveryDateProperty)
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionType() As Core.Enumerations.TransactionType
        Get
            Return Core.Enumerations.TransactionType.SalesPick
        End Get
    End Property

    Public Property Picker() As Integer
        Get
            Return GetProperty(_PickerProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PickerProperty, value)
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty list, so the base class gets no dates from this type to check.
    ''' </summary>
    Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
        Get
            Return New List(Of Date)
        End Get
    End Property

    Protected Overrides ReadOnly Property AllowWriteAfterProcess() As Boolean
        Get
            Return GetProperty(_AllowWriteAfterProcessProperty)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the protected flag to other types in the same assembly.
    ''' </summary>
    Friend ReadOnly Property IsAllowWriteAfterProcess() As Boolean
        Get
            Return AllowWriteAfterProcess
        End Get
    End Property

    ''' <summary>
    ''' True only after processing while post-process edits are still allowed; an unprocessed slip
    ''' returns false even though it is editable.
    ''' </summary>
    Public ReadOnly Property IsProcessedCanWrite() As Boolean
        Get
            Return AllowWriteAfterProcess AndAlso IsProcessed
        End Get
    End Property

#End Region

#Region " ITransactionDocument Implementation "

    ''' <summary>
    ''' A pick is not tied to one account, so this member of the document interface always returns
    ''' 0.
    ''' </summary>
    Private ReadOnly Property AccountId() As Integer Implements Core.Transaction.ITransactionDocument.AccountId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property SourceTransactionType() As Core.Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
        Get
            Return TransactionType
        End Get
    End Property

    Private ReadOnly Property TransactionId() As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
        Get
            Return Id
        End Get
    End Property

    Private ReadOnly Property TransactionReference() As String Implements Core.Transaction.ITransactionDocument.TransactionReference
        Get
            ' The interface reference is the transaction number, not the free-text Reference
            ' property.
            Return TransactionNumber
        End Get
    End Property

    Private ReadOnly Property TransactionType1() As Core.Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
        Get
            Return TransactionType
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Once processed, the slip is never savable through the normal save path, whatever the base
    ''' says; processing itself writes through DoProcess.
    ''' </summary>
    Public Overrides ReadOnly Property IsSavable() As Boolean
        Get
            Return MyBase.IsSavable AndAlso Not IsProcessed
        End Get
    End Property

    ''' <summary>
    ''' A pick has no batch, so 0 is returned.
    ''' </summary>
    Protected Overrides Function GetBatchNo() As Integer
        Return 0
    End Function

    Protected Overrides Sub DoCheckRulesWithLocking()
        MyBase.DoCheckRulesWithLocking()
    End Sub

    ''' <summary>
    ''' Runs the update-state rules first, because ValidateNotUsed only acts in that state. It then
    ''' forces every line dirty so the child update writes all of them, and merges with IsPosted
    ''' true, which also saves Materials and logs a Process entry.
    ''' </summary>
    Protected Overrides Sub DoProcess()
        CheckRules(ValidationRuleState.OnUpdate)

        ' Mark the lines dirty so they are saved too...
        Lines.
            ToList().
            ForEach(Sub(obj)
                        If Not obj.IsDirty Then obj.MarkAsDirty()
                    End Sub)

        DoInsertUpdate(True)
    End Sub

    ''' <summary>
    ''' Returns early while Lines has list events switched off, so bulk edits do not raise a Lines
    ''' notification for each line; the bulk methods raise a single one in their Finally blocks.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If Not Lines.RaiseListChangedEvents Then Return
        If TypeOf e.ChildObject Is SalesPickLineList OrElse TypeOf e.ChildObject Is SalesPickLine Then
            ' Fudge alert... 
            '
            ' If the lines have finally finished doing something,
            ' then fire off a change notification for "Lines"
            '
            ' Otherwise, change notifications seem to be "stalled"
            ' waiting for a Lines notification
            PropertyHasChanged(_LinesProperty.Name)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the slip is processed and post-process writes are allowed. For each line
    ''' not yet flagged Picked whose QuantityPick is writable, it copies QuantityToPick into
    ''' QuantityPick; for example, a line with 5 to pick and 2 picked ends with QuantityPick 5.
    ''' </summary>
    Public Sub PickAllNotMarkedPickedOrPacked()
        If Not IsProcessed Then Return
        If Not AllowWriteAfterProcess Then Return

        Try
            ' Events are off while looping so each line edit does not call OnChildChanged; Finally
            ' turns them back on and raises one Lines change even if a line throws.
            Lines.RaiseListChangedEvents = False

            ' Pick all of everything
            Lines.
                ToList().
                ForEach(Sub(line)
                            If line.Picked Then Return
                            ' Lines can refuse the write themselves, and those lines are left
                            ' untouched.
                            If Not line.CanWriteProperty("QuantityPick") Then Return
                            line.QuantityPick = line.QuantityToPick
                        End Sub)
        Finally
            Lines.RaiseListChangedEvents = True
            PropertyHasChanged(_LinesProperty.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets Picked on every writable line that is not already picked, under the same processed and
    ''' AllowWriteAfterProcess guard.
    ''' </summary>
    Public Sub MarkAllPicked()
        If Not IsProcessed Then Return
        If Not AllowWriteAfterProcess Then Return

        Try
            Lines.RaiseListChangedEvents = False

            ' Mark all lines as picked
            Lines.
                ToList().
                ForEach(Sub(line)
                            If line.Picked Then Return
                            If Not line.CanWriteProperty("Picked") Then Return
                            line.Picked = True
                        End Sub)
        Finally
            Lines.RaiseListChangedEvents = True
            PropertyHasChanged(_LinesProperty.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Only lines already marked Picked are packed, so a line that was never picked keeps Packed
    ''' false.
    ''' </summary>
    Public Sub MarkAllPacked()
        If Not IsProcessed Then Return
        If Not AllowWriteAfterProcess Then Return

        Try
            Lines.RaiseListChangedEvents = False

            ' Mark all picked lines as packed
            Lines.
                ToList().
                ForEach(Sub(line)
                            ' This guard is why the combined methods call MarkAllPicked before
                            ' MarkAllPacked.
                            If Not line.Picked Then Return
                            If line.Packed Then Return
                            If Not line.CanWriteProperty("Packed") Then Return
                            line.Packed = True
                        End Sub)
        Finally
            Lines.RaiseListChangedEvents = True
            PropertyHasChanged(_LinesProperty.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Quantities are filled first because MarkAllPicked sets Picked, and
    ''' PickAllNotMarkedPickedOrPacked skips any line that is already picked.
    ''' </summary>
    Public Sub PickAllAndMarkAllPicked()
        PickAllNotMarkedPickedOrPacked()
        MarkAllPicked()
    End Sub

    ''' <summary>
    ''' Picked must come first; otherwise MarkAllPacked would skip every line that is not yet
    ''' picked.
    ''' </summary>
    Public Sub MarkAllPickedAndPacked()
        MarkAllPicked()
        MarkAllPacked()
    End Sub

    Public Sub PickAllAndMarkAllPickedAndPacked()
        PickAllNotMarkedPickedOrPacked()
        MarkAllPickedAndPacked()
    End Sub

    ''' <summary>
    ''' Removes every line whose QuantityToPick is exactly zero, with no processed check; lines with
    ''' negative quantities stay. ToList takes a snapshot first, because removing items from Lines
    ''' while enumerating it would throw.
    ''' </summary>
    Public Sub RemoveUnusedPickLines()
        Try
            Lines.RaiseListChangedEvents = False
            ' Zero is not a valid quantity here
            ' ...having these also flags them for deletion
            Lines.
                Where(Function(obj) obj.QuantityToPick = 0D).
                ToList().
                ForEach(Sub(line) Lines.Remove(line))
        Finally
            Lines.RaiseListChangedEvents = True
            PropertyHasChanged(_LinesProperty.Name)
        End Try
    End Sub

#End Region

#End Region

#Region " Authorisation Rules "

    ''' <summary>
    ''' Adding, editing, deleting and access each need both the principal's right on this type and
    ''' the debtors UsePickingSlips setting.
    ''' </summary>
    Public Shared Function CanAdd() As Boolean
        Return Security.Principal.
            CurrentPrincipal().
            CanAddObject(GetType(SalesPick).FullName) AndAlso
            Common.DefaultManager.GetManager.DR.UsePickingSlips
    End Function

    Public Shared Function CanEdit() As Boolean
        Return Security.Principal.
            CurrentPrincipal().
            CanEditObject(GetType(SalesPick).FullName) AndAlso
            Common.DefaultManager.GetManager.DR.UsePickingSlips
    End Function

    Public Shared Function CanDelete() As Boolean
        Return Security.Principal.
            CurrentPrincipal().
            CanDeleteObject(GetType(SalesPick).FullName) AndAlso
            Common.DefaultManager.GetManager.DR.UsePickingSlips
    End Function

    Public Shared Function CanAccess() As Boolean
        Return Security.Principal.
            CurrentPrincipal().
            CanAccessObject(GetType(SalesPick).FullName) AndAlso
            Common.DefaultManager.GetManager.DR.UsePickingSlips
    End Function

    ''' <summary>
    ''' Status is writable only when processed. From Released it is always writable; from Picking it
    ''' is writable only while no line is picked or has a QuantityPick above zero; from any other
    ''' status it is refused. For example, a Picking slip with one line at QuantityPick 1 gives
    ''' false. Lines follows AllowWriteAfterProcess; everything else goes to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Date change forbidden afer process
        If propertyName.Equals(_TransactionDateProperty.Name) AndAlso IsProcessed Then
            Return False
        End If

        ' Status change..
        If propertyName.Equals(_StatusProperty.Name) Then
            ' Only allow changes to status when processed
            If Not IsProcessed Then Return False
            ' You can always change from Released
            If Status = Core.Enumerations.SalesPickStatus.Released Then Return True
            ' While picking, only when nothing has been picked yet
            If Status = Core.Enumerations.SalesPickStatus.Picking Then
                ' Any line that is flagged picked or holds a positive pick quantity locks the
                ' Status.
                Return Not (Lines.
                Any(Function(obj) obj.Picked OrElse
                                  obj.QuantityPick > 0D))
            Else
                Return False
            End If
        End If

        ' Lines depend on AllowWriteAfterProcess
        If propertyName.Equals(_LinesProperty.Name) Then
            ' Applies whether or not the slip is processed, so a fetched unprocessed slip whose
            ' pick is already used also has read-only lines.
            Return AllowWriteAfterProcess
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' UpdateSalesPickStatus is registered against both Lines and Status, so line edits and status
    ''' edits both recompute the header state.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Validate transaction number
        ValidationRules.AddRule(Of SalesPick, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(
            AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                                New CommonRules.NoAutoNumberDuplicatesAllowedArgs(
                                    _TransactionNumberProperty,
                                    _IdProperty.Name,
                                    _IsAutomaticProperty.Name,
                                    "[dr].[SalesPick]",
                                    "SalesPickNumber",
                                    "SalesPickId",
                                    Nothing))

        ' Minimum one item
        ValidationRules.AddRule(Of SalesPick)(
            AddressOf MustHaveAtLeastOneItem,
            _LinesProperty)

        ' Status change
        ValidationRules.AddRule(Of SalesPick)(
            AddressOf UpdateSalesPickStatus,
            _LinesProperty)

        ' Priority -1 makes this rule run before the priority 0 rules on Lines, so the write flag
        ' is settled before the other line rules run.
        ValidationRules.AddRule(Of SalesPick)(
            AddressOf ValidateNotUsed,
            _LinesProperty, -1)

        ' Valid pickers
        ValidationRules.AddRule(AddressOf CommonRules.ValidUser, _PickerProperty)

        ' Always mark the transaction as of the correct "pick" state
        ' (Nothing, Picked, PickedAndPacked)
        ValidationRules.AddRule(Of SalesPick)(
            AddressOf UpdateSalesPickStatus,
            _StatusProperty)
    End Sub

    ''' <summary>
    ''' Fails unless at least one line has a QuantityToPick above zero; lines at zero or below do
    ''' not count, and an empty list fails.
    ''' </summary>
    Private Shared Function MustHaveAtLeastOneItem(target As SalesPick, e As Csla.Validation.RuleArgs) As Boolean
        e.Description = "At least one line must have a quantity to pick"
        Return target.Lines.
                Any(Function(obj) obj.QuantityToPick > 0D)
    End Function

    ''' <summary>
    ''' Derives Status from the lines and never reports a broken rule. If all lines are packed, the
    ''' status becomes PickAndPacked. If all are picked, it becomes Picked. If any line is picked or
    ''' has quantity, it becomes Picking. Otherwise Picked and PickAndPacked fall back to Picking.
    ''' For example, Picking with every line picked but none packed becomes Picked. With no lines,
    ''' All returns true for both checks, so the result is PickAndPacked. LoadProperty sets the
    ''' value without raising a change or rerunning rules.
    ''' </summary>
    Private Shared Function UpdateSalesPickStatus(target As SalesPick, e As Csla.Validation.RuleArgs) As Boolean
        ' If the real status was changed, then our state is ok...
        If e.PropertyName.Equals("Status") AndAlso
            Not target.FieldManager.IsFieldDirty(_StatusProperty) Then
            Return True
        End If

        Dim AllPacked As Boolean = target.Lines.All(Function(obj) obj.Packed)
        Dim AllPicked As Boolean = target.Lines.All(Function(obj) obj.Picked)

        ' What's the transaction header state?
        If target.Status = Core.Enumerations.SalesPickStatus.PickAndPacked AndAlso
            AllPacked Then Return True
        ' A Picked header stays as it is only while every line is picked and at least one is still
        ' unpacked.
        If target.Status = Core.Enumerations.SalesPickStatus.Picked AndAlso
            AllPicked AndAlso
            Not AllPacked Then Return True

        If target.Status <> Core.Enumerations.SalesPickStatus.PickAndPacked AndAlso
            AllPacked Then
            ' Transition nothing -> PickedAndPacked
            target.LoadProperty(_StatusProperty,
                                Core.Enumerations.SalesPickStatus.PickAndPacked)
            Return True
        End If
        If target.Status <> Core.Enumerations.SalesPickStatus.Picked AndAlso
            AllPicked Then
            ' Transition nothing -> Picked
            target.LoadProperty(_StatusProperty,
                                Core.Enumerations.SalesPickStatus.Picked)
            Return True
        End If

        ' Reached only when not all lines are picked, so any progress at all means Picking.
        If target.Status <> Core.Enumerations.SalesPickStatus.Picking AndAlso
            target.Lines.Any(Function(obj) obj.Picked OrElse
                                           obj.QuantityPick > 0D) Then
            ' Transition nothing -> Picking
            target.LoadProperty(_StatusProperty,
                                Core.Enumerations.SalesPickStatus.Picking)
            Return True
        End If

        ' Transition from picked states -> picking
        If target.Status = Core.Enumerations.SalesPickStatus.Picked OrElse
            target.Status = Core.Enumerations.SalesPickStatus.PickAndPacked Then
            target.LoadProperty(_StatusProperty,
                                Core.Enumerations.SalesPickStatus.Picking)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears AllowWriteAfterProcess once a processed slip, checked in update state, is found to be
    ''' referenced by a delivery or invoice line. The rule always passes; its only effect is on the
    ''' flag.
    ''' </summary>
    Private Shared Function ValidateNotUsed(target As SalesPick, e As Csla.Validation.RuleArgs) As Boolean
        ' Dont care unless we're processed and deliveries/invoices have displaced our invoice ability
        If target.IsProcessed AndAlso
                target.AllowWriteAfterProcess AndAlso
                target.RuleState = ValidationRuleState.OnUpdate AndAlso
                target.PickUsed Then
            target.LoadProperty(Of Boolean)(_AllowWriteAfterProcessProperty, False)
        End If

        Return True 'Always true
    End Function

    ''' <summary>
    ''' Makes one existence query against the delivery lines and, only if that finds nothing, a
    ''' second against the invoice lines, both filtered to this pick's Id as the source document.
    ''' </summary>
    Private Function PickUsed() As Boolean
        Return ScalarCommand.RecordExists("SELECT NULL  FROM [dr].[SalesDeliveryLine] WHERE SourceDocumentType = 'SalesPick' AND SourceDocumentId = @Id", "@Id", Id) OrElse
               ScalarCommand.RecordExists("SELECT NULL  FROM [dr].[SalesInvoiceLine] WHERE SourceDocumentType = 'SalesPick' AND SourceDocumentId = @Id", "@Id", Id)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        MyBase.New()
    End Sub

#Region " Create "

    ''' <summary>
    ''' Carries either sales order ids or sales order line ids to DataPortal_Create; Type decides
    ''' which table parameter receives the list.
    ''' </summary>
    <Serializable()> _
    Private Class SalesPickCriteria
        Inherits CriteriaBase

        Friend Enum RecordType
            SalesOrders
            SalesOrderLines
        End Enum

        Private _Type As RecordType
        Private _Records As List(Of Integer)

        Public ReadOnly Property Type As RecordType
            Get
                Return _Type
            End Get
        End Property
        Public ReadOnly Property Records As List(Of Integer)
            Get
                Return _Records
            End Get
        End Property
        Public Sub New(type As RecordType, records As List(Of Integer))
            _Type = type
            _Records = records
        End Sub
    End Class

    ''' <summary>
    ''' Throws SecurityException when CanAdd is false, which also covers the picking-slip setting
    ''' being off.
    ''' </summary>
    Public Shared Function NewSalesPickFromSalesOrders(orders As List(Of Integer)) As SalesPick
        If Not SalesPick.CanAdd() Then
            Throw New System.Security.SecurityException(
                String.Format("User not authorised to {0} a {1}",
                              "Add", GetType(SalesPick).Name))
        End If
        Return DataPortal.Create(Of SalesPick)(
            New SalesPickCriteria(SalesPickCriteria.RecordType.SalesOrders, orders))
    End Function

    Public Shared Function NewSalesPickFromSalesOrderLines(orderLines As List(Of Integer)) As SalesPick
        If Not SalesPick.CanAdd() Then
            Throw New System.Security.SecurityException(
                String.Format("User not authorised to {0} a {1}",
                              "Add", GetType(SalesPick).Name))
        End If
        Return DataPortal.Create(Of SalesPick)(
            New SalesPickCriteria(SalesPickCriteria.RecordType.SalesOrderLines, orderLines))
    End Function

#End Region

#Region " Get "

    ''' <summary>
    ''' Looks up the id for a transaction number, then loads through the base GetObject; if no row
    ''' has that number, DoesNotExistException is thrown.
    ''' </summary>
    Public Shared Function GetObject(sourceObject As Core.Transaction.ITransaction, number As String) As SalesPick
        Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(
            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Number",
                          "SalesPickId",
                          "[dr].[SalesPick]",
                          "SalesPickNumber"),
                          "@Number", number)
        If Id.HasValue Then
            Return Core.Transaction.CalvefenTransactionBase(Of SalesPick, SalesPickLineList, SalesPickLine).GetObject(sourceObject, Id.Value)
        Else
            Throw New Core.Exception.DoesNotExistException(GetType(SalesPick))
        End If
    End Function

#End Region

#Region " Child Create "

    ''' <summary>
    ''' Data Portal create of a new pick from the given
    ''' sales orders or sales order lines.
    ''' </summary>
    Private Sub DataPortal_Create(criteria As SalesPickCriteria)
        ' The procedure returns a header row that supplies DeliveryDate, followed by a second
        ' result set of lines. If no header row comes back, the create fails with
        ' DoesNotExistException.
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[dr].[generateSalesPick]"
                    If criteria.Type = SalesPickCriteria.RecordType.SalesOrders Then
                        .Parameters.AddTableParameter("@SalesOrderId", criteria.Records)
                        ' The table parameter for the kind not chosen is given String.Empty.
                        .Parameters.AddTableParameter("@SalesOrderLineId", String.Empty)
                    Else
                        .Parameters.AddTableParameter("@SalesOrderId", String.Empty)
                        .Parameters.AddTableParameter("@SalesOrderLineId", criteria.Records)
                    End If
                End With

                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If Not .Read Then
                            Throw New Core.Exception.DoesNotExistException(GetType(SalesPick))
                        End If

                        ' Header
                        LoadProperty(_IdProperty, GetNextId())
                        ' A new slip starts on the system date from the user defaults, with status
                        ' Released and post-process writes allowed.
                        LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                        LoadProperty(_StatusProperty, Core.Enumerations.SalesPickStatus.Released)

                        ' Transient fields
                        LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                        LoadProperty(_AllowWriteAfterProcessProperty, True)

                        ' Lines
                        dr.NextResult()
                        ' NextResult moves the same reader to the line rows before the line list
                        ' reads them.
                        LoadProperty(_LinesProperty, SalesPickLineList.NewList(dr))
                    End With
                End Using
            End Using

            ' Rules run in fetch state once header and lines are loaded, before the base create
            ' completes.
            CheckRules(ValidationRuleState.OnFetch)
        End Using

        MyBase.DataPortal_Create()
    End Sub

#End Region

#Region " Root Fetch "

    ''' <summary>
    ''' Fetching by id goes through the read-view overload with its default mode.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of SalesPick, Integer))
        DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
    End Sub

    Private Sub DataPortal_Fetch(criteria As ReadObjectViewCriteria)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getSalesPick]"
                cmd.Parameters.AddWithValue("@SalesPickId", criteria.Value)
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read() Then
                        LoadProperty(_IdProperty, dr.GetInteger("SalesPickId"))
                        LoadProperty(_TransactionNumberProperty, dr.GetString("SalesPickNumber"))
                        ' The number is marked automatic whenever automatic numbering is in use,
                        ' so the duplicate-number rule treats it as auto-assigned.
                        If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                        LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
                        LoadProperty(_StatusProperty, dr.GetEnum(Of Core.Enumerations.SalesPickStatus)("StatusId"))
                        LoadProperty(_PickerProperty, dr.GetInteger("PickerId"))
                        LoadProperty(_DeliveryDateProperty, dr.GetDateTime("DeliveryDate"))
                        LoadProperty(_NotesProperty, dr.GetString("Notes"))

                        ' Read Only Status
                        LoadProperty(_AllowWriteAfterProcessProperty, Not dr.GetBoolean("PickUsed"))
                        If dr.GetBoolean("IsPosted") Then
                            MarkProcessed()
                        End If

                        ' Audit
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                        ' Result sets arrive in a fixed order: header, then lines, then materials.
                        dr.NextResult()
                        LoadProperty(_LinesProperty, SalesPickLineList.GetList(dr))

                        dr.NextResult()
                        LoadProperty(_MaterialsProperty, Common.Transaction.ManufactureMaterialLineList.GetList(dr, Core.Enumerations.TransactionType.SalesPick))
                    Else
                        Throw New Core.Exception.DoesNotExistException(GetType(SalesPick))
                    End If
                End Using
            End Using

            ' check all object rules and property rules
            If Not criteria.ReadObjectMode Then
                CheckRules(ValidationRuleState.OnFetch)
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
            End If
        End Using
    End Sub

#End Region

#Region " Child Update "

    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of SalesPick, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The delete is logged before the procedure runs, inside the same transaction scope.
            Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[deleteSalesPick]"
                With cmd
                    .Parameters.AddWithValue("@SalesPickId", criteria.Value)
                    .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes the header through one merge procedure, then the lines, and the materials only when
    ''' posting, all on one company connection. Id and LastModifiedOn are in/out parameters, so the
    ''' database returns the new identity and the stored timestamp.
    ''' </summary>
    Private Sub DoInsertUpdate(IsPosted As Boolean)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[mergeSalesPick]"
                Dim paramId = cmd.Parameters.AddWithValue("@SalesPickId", Id)
                paramId.Direction = ParameterDirection.InputOutput
                Dim paramLastModified = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                paramLastModified.Direction = ParameterDirection.InputOutput

                ' Don't assign transaction numbers until we save this object.
                If IsAutomatic AndAlso IsNew Then LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetNext(Me.GetType()))

                ' Header
                cmd.Parameters.AddWithValue("@SalesPickNumber", TransactionNumber)
                cmd.Parameters.AddWithValue("@Reference", Reference)
                cmd.Parameters.AddWithValue("@Description", Description)
                cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                cmd.Parameters.AddWithValue("@StatusId", Status)
                cmd.Parameters.AddWithValue("@PickerId", Picker)
                cmd.Parameters.AddWithValue("@DeliveryDate", DeliveryDate)
                cmd.Parameters.AddWithValue("@Notes", Notes)
                cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                ' Audit
                cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                cmd.ExecuteNonQuery()

                ' update with last changed values
                _LastModifiedDateTime = DirectCast(paramLastModified.Value, DateTime)
                _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                ' IsNew is still true inside the data portal call, so a first save reads back the
                ' identity and copies the modification audit into the creation fields.
                If IsNew Then
                    ' return the identity
                    LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If
            End Using

            ' Lines are saved after the header so a new slip's identity is already loaded when the
            ' children write.
            DataPortal.UpdateChild(Lines, Me, IsPosted)

            If IsPosted Then
                DataPortal.UpdateChild(Materials, Me, IsPosted)
            End If

            If IsPosted Then
                Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, Core.Enumerations.ApplicationLogAction.Process)
            Else
                ' The log action is chosen by IsNew, which still reflects the state before this
                ' save.
                Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Core.Enumerations.ApplicationLogAction.Insert, Core.Enumerations.ApplicationLogAction.Update))
            End If
        End Using
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Creates and loads an empty list the first time it is read when no materials were loaded, so
    ''' callers never get Nothing.
    ''' </summary>
    Public ReadOnly Property Materials As Common.Transaction.ManufactureMaterialLineList Implements Common.Transaction.IMaterials.Materials
        Get
            If Not FieldManager.FieldExists(_MaterialsProperty) Then
                LoadProperty(_MaterialsProperty, New Common.Transaction.ManufactureMaterialLineList)
            End If
            Return ReadProperty(_MaterialsProperty)
        End Get
    End Property
    Private ReadOnly Property Id1 As Integer Implements Common.Transaction.IMaterials.Id
        Get
            Return Id
        End Get
    End Property
    Private ReadOnly Property TransactionDate1 As Date Implements Common.Transaction.IMaterials.TransactionDate
        Get
            Return TransactionDate
        End Get
    End Property
    Private ReadOnly Property Reference1 As String Implements Common.Transaction.IMaterials.Reference
        Get
            Return Reference
        End Get
    End Property
    ''' <summary>
    ''' A pick has no single customer here, so the materials interface receives 0.
    ''' </summary>
    Private ReadOnly Property Customer As Integer Implements Common.Transaction.IMaterials.Customer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Reruns the rules registered on Lines, among them the status derivation, the one-line minimum
    ''' and the not-used check.
    ''' </summary>
    Private Sub CheckLineRules() Implements Common.Transaction.IMaterials.CheckLineRules
        CheckRules(_LinesProperty)
    End Sub
End Class

End Namespace
