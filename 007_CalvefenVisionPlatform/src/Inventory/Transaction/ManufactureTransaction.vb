' Abstract CSLA base for manufacture documents, generic over the concrete document type, its line
' list and its line type. It holds the header fields, a lazily created materials list and the
' extended properties, and lets a document be filled from other manufacture documents through
' AddSourceDocument: the header comes from the first source and the lines are filtered by
' remaining quantity while list events are off. The material-generation methods rebuild the
' materials list and then recompute each line's base quantity. Validation adds date, non-empty and
' duplicate-serial rules and folds the materials' broken rules into the document's own. Subclasses
' supply the data access that the data portal methods and DoProcess call.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

    ''' <summary>
    ''' Base object to allow for manufacturing actions
    ''' </summary>
    ''' <remarks>
    ''' Initially we will allow orders to hold up to two SOs. The primary SO will populate the customer details
    ''' however there may well be a case were orders are produced to a single SO with additional SOs added later for
    ''' more effective materials management
    ''' </remarks>
    <Serializable>
    Partial Public MustInherit Class ManufactureTransaction(Of T As {ManufactureTransaction(Of T, L, C)}, L As {BusinessListBase(Of L, C)}, C As {ICheckRules, IManufactureTransactionLine})
        Inherits CalvefenTransactionBase(Of T, L, C)
        Implements IManufactureTransaction, ITransactionDocument, ICloneAsNew, IExtendedProperty

#Region "Properties & Methods"

#Region "Business Properties"

        Public Overrides ReadOnly Property Id As Integer Implements IManufactureTransaction.TransactionId, IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Id is read-only to callers; it is loaded from GetNextId in DataPortal_Create and again
        ''' in CloneAsNew.
        ''' </summary>
        Public Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))

        Public Property Description As String Implements IManufactureTransaction.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description"))

#End Region

#Region "Source Transaction Details"

        Public ReadOnly Property SourceTransactionType As TransactionType? Implements IManufactureTransaction.SourceTransactionType
            Get
                Return GetProperty(_SourceTransactionTypeProperty)
            End Get
        End Property
        Public Shared ReadOnly _SourceTransactionTypeProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(New PropertyInfo(Of TransactionType?)("SourceTransactionType"))

        Public ReadOnly Property SourceTransactionId As Integer Implements IManufactureTransaction.SourceTransactionId
            Get
                Return GetProperty(_SourceTransactionIdProperty)
            End Get
        End Property
        Public Shared ReadOnly _SourceTransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SourceTransactionId"))

        ''' <summary>
        ''' Optional for Manufacture Order
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property SourceTransactionLineId As Integer Implements IManufactureTransaction.SourceTransactionLineId
            Get
                Return GetProperty(_SourceTransactionLineIdProperty)
            End Get
        End Property
        Public Shared ReadOnly _SourceTransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SourceTransactionLineId"))

#End Region

        Public Property TransactionDate As Date Implements IManufactureTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
        ''' <summary>
        ''' Supplies the dates that the base class checks. A manufacture order yields an empty list
        ''' and so is exempt from those checks. Every other document type yields its single
        ''' TransactionDate.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                If TransactionType = TransactionType.ManufactureOrder Then
                    Return New List(Of Date)
                Else
                    Return New List(Of Date) From {TransactionDate}
                End If
            End Get
        End Property

        Public Property Notes As String Implements IManufactureTransaction.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes"))

#Region "Manufacture Control Properties"

        Public Property UseWorkOrder As Boolean Implements IManufactureTransaction.UseWorkOrder
            Get
                Return GetProperty(_UseWorkOrderProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseWorkOrderProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _UseWorkOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("UseWorkOrder"))


        Public Property ManufactureWorkOrderStatus As ManufactureWorkOrderStatus? Implements IManufactureTransaction.ManufactureWorkOrderStatus
            Get
                ' The stored value is hidden while UseWorkOrder is False, so a status kept from
                ' earlier reads as Nothing until work orders are turned on again.
                If Me.UseWorkOrder Then
                    Return GetProperty(_ManufactureWorkOrderStatusProperty)
                End If
                Return Nothing
            End Get
            Set(value As ManufactureWorkOrderStatus?)
                ' Writes Nothing whenever UseWorkOrder is False, so UseWorkOrder must be set
                ' before the status is assigned. AddSourceDocument follows that order.
                SetProperty(_ManufactureWorkOrderStatusProperty, If(Me.UseWorkOrder, value, Nothing))
            End Set
        End Property
        Public Shared ReadOnly _ManufactureWorkOrderStatusProperty As PropertyInfo(Of ManufactureWorkOrderStatus?) = RegisterProperty(Of ManufactureWorkOrderStatus?)(New PropertyInfo(Of ManufactureWorkOrderStatus?)("ManufactureWorkOrderStatus"))

#End Region

#End Region

        Protected Overrides ReadOnly Property AllowsTracking As Boolean
            ''' <summary>
            ''' Tracking is enabled
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Get
                ' A constant True, so every manufacture document takes part in tracking, whatever
                ' its subtype.
                Return True
            End Get
        End Property

#Region "Extended Properties"

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, IManufactureTransaction.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property
        Public Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(New PropertyInfo(Of ExtendedPropertyList)("ExtendedProperties"))

        ''' <summary>
        ''' Line level specific extended properties
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList Implements IManufactureTransaction.LinesExtendedProperties
            Get
                ' Loaded once on first read, with a template name built from the enum name plus
                ' "Line". For example, a TransactionType of ManufactureIssue asks for
                ' "ManufactureIssueLine". A later change of TransactionType does not reload it.
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", [Enum].GetName(GetType(TransactionType), TransactionType)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property
        Public Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(New PropertyInfo(Of ExtendedPropertyTemplateItemInfoList)("LinesExtendedProperties"))

#End Region

#Region "Validation"

        ''' <summary>
        ''' Return true if there exist at least one line that has a source document
        ''' </summary>
        ''' <remarks></remarks>
        Protected ReadOnly Property HasSourceDocument() As Boolean Implements IManufactureTransaction.HasSourceDocument
            Get
                ' Any line with the SourceOrderId > 0
                Return Lines.Any(Function(obj) obj.SourceOrderId > 0)
            End Get
        End Property

        ''' <summary>
        ''' Returns True if at least one source transaction is allowed and no line has been linked
        ''' to a sales order.
        ''' </summary>
        ''' <remarks></remarks>
        Protected ReadOnly Property CanAddSourceDocument() As Boolean Implements IManufactureTransaction.CanAddSourceDocument
            Get

                ' Nothing is treated the same as an empty list, so a subtype that allows no
                ' sources can return either.
                If Me.AllowedSourceTransactionTypes Is Nothing Then
                    Return False
                End If

                ' Three conditions must all hold: at least one type is allowed, no line already
                ' has a SourceOrderId above zero, and the document is not a return that already
                ' has lines. A return with one line of any kind therefore refuses further sources.
                Return Me.AllowedSourceTransactionTypes.Count > 0 AndAlso
                    Not HasSourceDocument AndAlso
                    Not (TransactionType = TransactionType.ManufactureReturn AndAlso Lines.Count > 0)
            End Get
        End Property

#End Region

#Region "SO Details"

        ''' <summary>
        ''' Primary customer source assosciated with the first SO
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CustomerId As Integer Implements IManufactureTransaction.CustomerId
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property
        Public Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("CustomerId"))


        Public ReadOnly Property CustomerCodeAndName As String Implements IManufactureTransaction.CustomerCodeAndName
            Get
                Return GetProperty(_CustomerCodeAndNameProperty)
            End Get
        End Property
        Public Shared ReadOnly _CustomerCodeAndNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("CustomerCodeAndName"))

#End Region

        Public ReadOnly Property Materials As ManufactureMaterialLineList Implements IManufactureTransaction.Materials
            ''' <summary>
            ''' All of the materials
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Get
                ' Created empty on first access so callers never see Nothing. ReadProperty is used
                ' rather than GetProperty, so this getter skips CSLA read authorization.
                If Not FieldManager.FieldExists(_MaterialsProperty) Then
                    LoadProperty(_MaterialsProperty, New ManufactureMaterialLineList)
                End If

                Return ReadProperty(_MaterialsProperty)
            End Get

        End Property
        Public Shared ReadOnly _MaterialsProperty As PropertyInfo(Of ManufactureMaterialLineList) = RegisterProperty(Of ManufactureMaterialLineList)(New PropertyInfo(Of ManufactureMaterialLineList)("Materials"))

#Region "Priority"

        Public Property Priority As Integer Implements IManufactureTransaction.Priority
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Priority"))

        Public ReadOnly Property PriorityDetails As PriorityDetailInfo Implements IManufactureTransaction.PriorityDetails
            Get
                ' The cache is refreshed whenever its Id no longer matches Priority. For example,
                ' if Priority changes from 2 to 5, the cached detail Id 2 differs and the detail
                ' for 5 is fetched on the next read.
                If Not FieldManager.FieldExists(_PriorityDetails) OrElse ReadProperty(_PriorityDetails).Id <> Me.Priority Then
                    LoadProperty(_PriorityDetails, PriorityDetailInfo.GetObject(Me.Priority))
                End If
                Return GetProperty(_PriorityDetails)
            End Get
        End Property
        Public Shared ReadOnly _PriorityDetails As PropertyInfo(Of PriorityDetailInfo) = RegisterProperty(Of PriorityDetailInfo)(New PropertyInfo(Of PriorityDetailInfo)("PriorityDetails"))

#End Region

        Public Property ManufactureOn As Date? Implements IManufactureTransaction.ManufactureOn
            ''' <summary>
            ''' Cannot supply more material for the job before this date supplied date
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Get
                ' ReadProperty bypasses read authorization, the same as the other two manufacture
                ' date getters below.
                Return ReadProperty(_ManufactureOnProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_ManufactureOnProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _ManufactureOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(New PropertyInfo(Of Date?)("ManufactureOn"))


        Public Property ManufactureBefore As Date? Implements IManufactureTransaction.ManufactureBefore
            Get
                Return ReadProperty(_ManufactureBeforeProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_ManufactureBeforeProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _ManufactureBeforeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(New PropertyInfo(Of Date?)("ManufactureBefore"))

        Public Property ManufactureCompletedOn As Date? Implements IManufactureTransaction.ManufactureCompletedOn
            ''' <summary>
            ''' Date the work order was taken out of service
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Get
                Return ReadProperty(_ManufactureCompletedOnProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_ManufactureCompletedOnProperty, value)
            End Set
        End Property
        Public Shared ReadOnly _ManufactureCompletedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(New PropertyInfo(Of Date?)("ManufactureCompletedOn"))

        ''' <summary>
        ''' Removes lines whose Product is 0, that is, lines with no product chosen.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            Dim RaiseListEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                ' List events are switched off so the removals do not each raise a change.
                ' OnChildChanged also skips the Lines notification while they are off.
                Lines.RaiseListChangedEvents = False
                ' ToList takes a snapshot first, because removing items while enumerating Lines
                ' directly would invalidate the enumerator.
                Lines.Where(Function(obj) obj.Product = 0).ToList.ForEach(Sub(obj) Lines.Remove(obj))

            Finally
                ' Restores the caller's setting rather than forcing True, so a caller that had
                ' events off keeps them off.
                Lines.RaiseListChangedEvents = RaiseListEvents
            End Try
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Runs when the document is processed. An empty materials list is filled automatically for
        ''' every type except orders.
        ''' </summary>
        Protected Overrides Sub DoProcess()

            If Not Materials.Any Then
                ' Automatically generate the materials list for inventory production jobs
                If Not Me.TransactionType = TransactionType.ManufactureOrder Then
                    ' Generation first strips blank lines, then builds base-level materials and
                    ' recomputes line base quantities.
                    GenerateStandardMaterialList()
                    ' Only errors count. Warnings and information on materials do not stop
                    ' processing.
                    If Materials.Any(Function(mat) mat.BrokenRulesCollection.Any(Function(rul) rul.Severity = RuleSeverity.Error)) Then
                        ' The document refuses to process if any generated material carries an
                        ' error-severity rule, so the user can regenerate and review the list
                        ' first.
                        Throw New ValidationException("Please generate the materials list to identify any broken rules")
                    End If
                End If
            End If

            ' Every material and line is forced dirty so that OnInsertUpdate writes all of them
            ' during processing, including rows that were not edited.
            Materials.ToList.ForEach(
                Sub(obj)
                    If Not obj.IsDirty Then
                        obj.MarkAsDirty()
                    End If
                End Sub)

            Lines.ToList.ForEach(
                Sub(obj)
                    If Not obj.IsDirty Then
                        obj.MarkAsDirty()
                    End If
                End Sub)

            'Timing Fix
            OnInsertUpdate(True)

        End Sub

        ''' <summary>
        ''' Turns child edits into a property change on the owning list's property, so the UI and
        ''' rules see Lines, ExtendedProperties or Materials as changed.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is IManufactureTransactionLineList OrElse
                TypeOf e.ChildObject Is IManufactureTransactionLine Then

                ' Skipped while the list's events are suppressed, so bulk operations such as
                ' ClearNewLines and AddSourceDocument do not raise a change per item.
                If Lines.RaiseListChangedEvents Then
                    PropertyHasChanged(_LinesProperty.Name)
                End If

            End If

            If TypeOf e.ChildObject Is ExtendedPropertyList Then
                If ExtendedProperties.RaiseListChangedEvents Then
                    PropertyHasChanged(_ExtendedPropertiesProperty.Name)
                End If
            End If

            If TypeOf e.ChildObject Is ManufactureMaterialLine OrElse TypeOf e.ChildObject Is ManufactureMaterialLineList Then
                If Materials.RaiseListChangedEvents Then
                    PropertyHasChanged(_MaterialsProperty.Name)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Adds nothing of its own; all postings come from the base implementation.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As Generic.List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
        End Sub

        ''' <summary>
        ''' Copies values by matching property Name and walks this document's list, so properties
        ''' that exist only on the source are ignored. Properties with no match on the source keep
        ''' their current values. The first source property with a matching name wins.
        ''' </summary>
        Private Sub CopyHeaderCustomFieldData(source As IManufactureTransaction)
            For Each Property1 In Me.ExtendedProperties
                Dim ch = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = Property1.Name)
                If Not ch Is Nothing Then
                    Property1.ObjectValue = ch.ObjectValue
                End If
            Next
        End Sub


        ''' <summary>
        ''' Fills this document from one source. The header is copied only while no line yet has a
        ''' source order, so with several sources the first one sets the header and later ones only
        ''' add lines.
        ''' </summary>
        Private Sub AddSourceDocument(source As IManufactureTransaction)
            If Not HasSourceDocument Then

                ' BypassPropertyChecks is needed because CanWriteProperty refuses UseWorkOrder and
                ' ManufactureWorkOrderStatus outright.
                Using BypassPropertyChecks
                    LoadProperty(_SourceTransactionTypeProperty, source.TransactionType)
                    LoadProperty(_SourceTransactionIdProperty, source.TransactionId)
                    Priority = source.Priority
                    ManufactureOn = source.ManufactureOn
                    ManufactureBefore = source.ManufactureBefore
                    ManufactureCompletedOn = source.ManufactureCompletedOn
                    Notes = source.Notes
                    UseWorkOrder = source.UseWorkOrder

                    LoadProperty(_CustomerCodeAndNameProperty, source.CustomerCodeAndName)
                    LoadProperty(_CustomerIdProperty, source.CustomerId)

                    ' Only sticks if the copied UseWorkOrder is True. Otherwise the status setter
                    ' stores Nothing, which is why UseWorkOrder is copied first.
                    ManufactureWorkOrderStatus = Core.Enumerations.ManufactureWorkOrderStatus.ProcessReady

                    ' The source's materials are cloned and then marked new so that saving inserts
                    ' fresh rows for this document instead of updating the source's materials.
                    LoadProperty(_MaterialsProperty, source.Materials.Clone)
                    Materials.CloneAsNew()

                    ' Clone the custom field data
                    CopyHeaderCustomFieldData(source)

                End Using

            End If


            ' Events are off for the whole line loop, so adding many lines raises no per-line
            ' Lines change.
            Lines.RaiseListChangedEvents = False

            Try

                For Each line As IManufactureTransactionLine In source.Lines
                    ' The type name of this document, not of the source, decides how remaining
                    ' quantity is judged.
                    If CanAddNewLine(line, Me.GetType.Name) Then
                        Dim l = CType(Lines, IManufactureTransactionLineList).AddNew
                        l.PopulateLineData(source, Me.GetType(), line)

                    Else
                        ' A source line that cannot be carried over also loses its materials, so
                        ' no materials remain for a line that was never added.
                        Materials.ClearMaterials(line.Id)
                    End If

                Next

            Finally
                ' Events are set back to True unconditionally, and the rules are run in OnFetch
                ' state so that DuplicateSerialNumbersExist checks the merged lines and materials.
                Lines.RaiseListChangedEvents = True
                CheckRules(ValidationRuleState.OnFetch)
            End Try
        End Sub

        ''' <summary>
        ''' Decides from absolute quantities whether a source line still has quantity left for the
        ''' target document type; the signs of the quantities are ignored.
        ''' </summary>
        Private Function CanAddNewLine(line As IManufactureTransactionLine, SourceType As String) As Boolean
            Select Case SourceType
                Case GetType(ManufactureIssue).Name
                    ' For an issue, the ordered quantity must exceed the net issued quantity. For
                    ' example, ordered 10, issued 8 and returned 3 gives 10 > 5, so the line is
                    ' added. Ordered 10, issued 10 and returned 0 gives 10 > 10, which is false,
                    ' so the line is skipped.
                    Return System.Math.Abs(line.QuantityOrdered) > Math.Abs(line.QuantityIssued) - Math.Abs(line.QuantityReturned)
                Case GetType(ManufactureReturn).Name
                    ' For a return, something must still be out. For example, issued 8 and
                    ' returned 8 is not added, while issued 8 and returned 5 is.
                    Return Math.Abs(line.QuantityIssued) > Math.Abs(line.QuantityReturned)
                Case Else
                    ' Any other target type takes every source line.
                    Return True

            End Select

        End Function

        Public Sub AddSourceDocument(SourceId As Integer, SourceTransactionType As TransactionType) Implements IManufactureTransaction.AddSourceDocument

            ' Rejects types the subtype does not list, with a readable message built from the
            ' friendly names of the enum value and of this class.
            If Not Me.AllowedSourceTransactionTypes.Contains(SourceTransactionType) Then
                Throw New ArgumentException(String.Format("Invalid transaction type passed, cannot accept {0} in a {1}", [Enum].GetName(GetType(TransactionType), SourceTransactionType).ToFriendlyName, Me.GetType.Name.ToFriendlyName))
            End If

            ' Only issue and order sources are read here, each through its own concrete CSLA type,
            ' before being passed to the private overload.
            Select Case SourceTransactionType

                Case TransactionType.ManufactureIssue
                    AddSourceDocument(CalvefenTransactionBase(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine).ReadObject(SourceId))

                Case TransactionType.ManufactureOrder
                    AddSourceDocument(CalvefenTransactionBase(Of ManufactureOrder, ManufactureOrderLineList, ManufactureOrderLine).ReadObject(SourceId))

            End Select

        End Sub

        Public Sub AddSourceDocument(documents As List(Of TransactionFinderInfo)) Implements IManufactureTransaction.AddSourceDocument
            ' Mixing types throws. An empty list passes this check and adds nothing.
            If documents.Select(Function(doc) doc.TransactionType).Distinct.Count > 1 Then
                Throw New ArgumentOutOfRangeException("Only a single transaction type can be passed to this routine")
            End If

            ' Newest transaction date first, then highest Id, so the most recent document supplies
            ' the header. For example, of two documents, the later-dated one is added first.
            For Each doc In documents.OrderByDescending(Function(d) d.TransactionDate).ThenByDescending(Function(d) d.Id)
                Me.AddSourceDocument(doc.Id, doc.TransactionType)
            Next

        End Sub

        ''' <summary>
        ''' The checks run in order and the first refusal wins. A saved, processed document is
        ''' locked unless AllowWriteAfterProcess is set. The transaction date stays locked after
        ''' processing even when that flag is set.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Not Me.IsNew AndAlso Me.IsProcessed AndAlso Not Me.AllowWriteAfterProcess Then
                Return False
            End If

            If propertyName.Equals(_TransactionDateProperty.Name) AndAlso IsProcessed Then
                Return False
            End If

            ' UseWorkOrder, the work-order status and the customer text are never writable through
            ' normal setters. Code changes them with LoadProperty or inside BypassPropertyChecks.
            If propertyName.Equals(_UseWorkOrderProperty.Name) Then
                Return False
            End If

            If propertyName.Equals(_ManufactureWorkOrderStatusProperty.Name) Then
                Return False
            End If

            If propertyName.Equals(_CustomerCodeAndNameProperty.Name) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Rechecks the materials too, passing the document's current RuleState so material rules
        ''' run under the same state as the header.
        ''' </summary>
        Public Overrides Sub CheckRules()
            MyBase.CheckRules()
            Materials.ToList.ForEach(Sub(mat) mat.CheckRules(Me.RuleState))

        End Sub
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Both date rules are attached to TransactionDate and are generic over the concrete
            ' type T.
            ValidationRules.AddRule(Of T)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)

            ' Typed on the interface so the same shared rule serves every subtype.
            ValidationRules.AddRule(Of IManufactureTransaction)(AddressOf MustHaveAtLeastOneItem, _LinesProperty)

            ' The rule is attached by the name "Lines" with priority 50, so it is ordered after
            ' the rules with the default priority 0 on that property.
            ValidationRules.AddRule(Of T)(AddressOf DuplicateSerialNumbersExist, "Lines", 50)

        End Sub

        ''' <summary>
        ''' Only runs in OnFetch or OnUpdate state and passes in every other state. Serials from
        ''' lines and materials share one dictionary, so a serial used on a line and again on a
        ''' material is also reported.
        ''' </summary>
        Private Shared Function DuplicateSerialNumbersExist(target As T, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.OnFetch OrElse
                target.RuleState = ValidationRuleState.OnUpdate Then

                Dim sb As New System.Text.StringBuilder
                Dim SysNoHash As New Generic.Dictionary(Of Integer, Integer)
                For Each line As IManufactureTransactionLine In target.Lines

                    Dim ln As ITrackingTransactionLine = TryCast(line, ITrackingTransactionLine)
                    If Not ln?.Tracking Is Nothing Then

                        For Each SerialNumber In ln.Tracking?.SerialNumbers

                            Try
                                SysNoHash.Add(If(SerialNumber.SourceId > 0, SerialNumber.SourceId, SerialNumber.Id), line.LineNo)

                            Catch ex As System.Exception
                                sb.AppendLine(String.Format("Line {0} has a duplicate serial number of {1} on line {2}", line.LineNo, SerialNumber.SerialNumber, SysNoHash(If(SerialNumber.SourceId > 0, SerialNumber.SourceId, SerialNumber.Id))))

                            End Try

                        Next

                    End If

                Next

                For Each Material In target.Materials
                    Dim material_tracking = TryCast(Material, ITrackingTransactionLine)
                    If Not material_tracking?.Tracking Is Nothing Then

                        For Each Serial In material_tracking?.Tracking?.SerialNumbers
                            Try
                                ' Materials are recorded under the line number of the manufacture
                                ' line they belong to, so messages point at the owning line.
                                SysNoHash.Add(If(Serial.SourceId > 0, Serial.SourceId, Serial.Id), Material.ManufactureTransactionLineNo)

                            Catch ex As System.Exception
                                sb.AppendLine(String.Format("Materials for line {0} has a duplicate serial number of {1} on line {2}", Material.ManufactureTransactionLineNo, Serial.SerialNumber, SysNoHash(If(Serial.SourceId > 0, Serial.SourceId, Serial.Id))))

                            End Try

                        Next

                    End If

                Next

                ' All duplicates are collected into one description before the rule fails, rather
                ' than stopping at the first.
                If sb.ToString.Length > 0 Then
                    e.Description = sb.ToString
                    Return False
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' The description is set before the test so it is ready if the rule fails. It uses the
        ''' subtype's short name in lower case. Only a Quantity strictly above zero counts, so lines
        ''' with zero or negative quantities alone break the rule.
        ''' </summary>
        Protected Shared Function MustHaveAtLeastOneItem(target As IManufactureTransaction, e As RuleArgs) As Boolean
            e.Description = String.Format("At least one line must have a positive {0} quantity", target.GetShortTransactionName.ToLower)
            Return target.Lines.Cast(Of IManufactureTransactionLine).Any(Function(obj) obj.Quantity > 0)
        End Function

        Public Overrides Sub BrokenRuleExists(findError As Boolean, findWarning As Boolean, findInformation As Boolean,
                                              ByRef errorFound As Boolean, ByRef warningFound As Boolean, ByRef informationFound As Boolean)
            ' The base result comes first; then each material is checked, and the loop stops as
            ' soon as an error has been found. Warning and information flags accumulate through
            ' the ByRef arguments until then.
            MyBase.BrokenRuleExists(findError, findWarning, findInformation, errorFound, warningFound, informationFound)

            For Each line In Materials
                CType(line, IGetAllBrokenRules).BrokenRuleExists(findError, findWarning, findInformation, errorFound, warningFound, informationFound)
                If errorFound Then
                    Exit Sub
                End If
            Next

        End Sub

        ''' <summary>
        ''' Appends each material's broken rules under the name "Materials".
        ''' </summary>
        Public Overrides Function GetBrokenRuleInfo() As List(Of BrokenRuleInfo)
            Dim BaseInfo = MyBase.GetBrokenRuleInfo

            ' Broken rules for the materials list
            For Each line As IEditableBusinessObject In Materials
                For Each Broken In CType(line, Csla.Core.BusinessBase).BrokenRulesCollection
                    ' LineNo and Id are read late-bound with CallByName, so every material object
                    ' must expose properties with those exact names.
                    BaseInfo.Add(BrokenRuleInfo.GetObject("Materials", CallByName(line, "LineNo", CallType.Get), Broken, 1, CallByName(line, "Id", CallType.Get)))
                Next
            Next


            Return BaseInfo

        End Function

        ''' <summary>
        ''' Protected so instances come through the data portal factories. DisableIEditableObject
        ''' turns off CSLA's IEditableObject handling for these objects.
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Reads the document through the base GetObject and returns a new-state copy from
        ''' ObjectCloner.CloneAsNew.
        ''' </summary>
        Public Shared Function FetchAndClone(ByVal sourceObject As ITransaction, ByVal transactionId As Integer) As ManufactureTransaction(Of T, L, C)

            Return Core.ObjectCloner.CloneAsNew(CalvefenTransactionBase(Of T, L, C).GetObject(sourceObject, transactionId))

        End Function

        Protected Overrides Sub DataPortal_Create()
            ' Header extended properties come from the enum name of TransactionType with 0 as the
            ' owner id, because a new document has no stored values yet.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList([Enum].GetName(GetType(TransactionType), TransactionType), 0))

            LoadProperty(_IdProperty, GetNextId)

            LoadProperty(_UseWorkOrderProperty, False)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' Picks the first manufacturing-active priority, ordered by SortOrder and then Code,
            ' and falls back to 0 when none is active, since the null-conditional yields Nothing.
            LoadProperty(_PriorityProperty, If(PriorityLookupInfoList.GetList.OrderBy(Function(obj) obj.SortOrder).ThenBy(Function(obj2) obj2.Code).FirstOrDefault(Function(obj) obj.ManufacturingActive)?.Id, 0))

            ' The subtype's OnCreate runs after these defaults so it can override them, and before
            ' the base create.
            OnCreate()

            MyBase.DataPortal_Create()

        End Sub


        ''' <summary>
        ''' Converts a plain id criteria into a ReadObjectViewCriteria so that both kinds of fetch
        ''' share one path.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As ReadObjectViewCriteria)

            ' Extended properties are keyed by this document's id.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList([Enum].GetName(GetType(TransactionType), TransactionType), criteria.Value))
            OnFetch(criteria.Value)

            ' Read-only views skip rule checking. Otherwise the rules are run for the whole object
            ' and then explicitly for Lines.
            If Not criteria.ReadObjectMode Then
                CheckRules(ValidationRuleState.OnFetch)
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
            End If

        End Sub

        ''' <summary>
        ''' Insert and update both call OnInsertUpdate with False inside a TransactionScope, whereas
        ''' DoProcess passes True.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            OnInsertUpdate(False)
        End Sub


        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of T, Integer))
            OnDelete(criteria.Value)
        End Sub

#End Region

#Region "Interfaces"

        ''' <summary>
        ''' Manufacture documents have no account, so the interface always gets 0.
        ''' </summary>
        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The ITransactionDocument member returns this document's own TransactionType, not the
        ''' SourceTransactionType property.
        ''' </summary>
        Private ReadOnly Property SourceTransactionType1 As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property


        Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property TransactionType2 As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Each manufacture document supplies its own short name, allowed source documents and
        ''' data access for create, fetch, save and delete.
        ''' </summary>
        Protected MustOverride Function GetShortTransactionName() As String Implements IManufactureTransaction.GetShortTransactionName
        ''' <summary>
        ''' CanAddSourceDocument treats Nothing or an empty list as allowing no sources, and the
        ''' public AddSourceDocument only accepts types in this list.
        ''' </summary>
        Public MustOverride ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType) Implements IManufactureTransaction.AllowedSourceTransactionTypes
        Protected MustOverride Sub OnCreate()
        Protected MustOverride Sub OnFetch(Id As Integer)
        ''' <summary>
        ''' IsPosted is True when called from DoProcess and False from DataPortal_Insert and
        ''' DataPortal_Update.
        ''' </summary>
        Protected MustOverride Sub OnInsertUpdate(IsPosted As Boolean)
        Protected MustOverride Sub OnDelete(Id As Integer)

        ''' <summary>
        ''' Clears key information, typically used to clone a transaction or create multiple copies
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub CloneAsNew()
            ' Sets the object to new so the next save inserts it. The fields below are then reset
            ' to new-document values.
            MarkNew()

            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_DescriptionProperty, String.Empty)

            ' LoadProperty is used because the setter and CanWriteProperty would refuse or alter
            ' these values.
            LoadProperty(_ManufactureWorkOrderStatusProperty, CType(Nothing, ManufactureWorkOrderStatus?))

            LoadProperty(_UseWorkOrderProperty, False)
            LoadProperty(_NotesProperty, String.Empty)

            ' Materials are replaced by an empty list rather than copied. Lines, extended
            ' properties, priority and the manufacture dates are left as they were.
            LoadProperty(_MaterialsProperty, New ManufactureMaterialLineList)

            ' With automatic numbering, the number is set to the default placeholder text and
            ' flagged as automatic. Otherwise it is left blank for the user to enter.
            If Me.UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)

            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)

            End If

            LoadProperty(_SourceTransactionIdProperty, 0)
            LoadProperty(_SourceTransactionLineIdProperty, 0)
            LoadProperty(_SourceTransactionTypeProperty, CType(Nothing, TransactionType?))

            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            ' Rules run in OnFetch state so the duplicate-serial rule, which only fires in OnFetch
            ' or OnUpdate, is included.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub

        ''' <summary>
        ''' Routes the interface call to the overridable CloneAsNew, so a subtype override also runs
        ''' when the clone is made through ICloneAsNew.
        ''' </summary>
        Private Sub CloneAsNew1() Implements ICloneAsNew.CloneAsNew
            Me.CloneAsNew()
        End Sub

        ''' <summary>
        ''' Exposes the base TransactionNumber through IManufactureTransaction under a private name.
        ''' </summary>
        Private Property TransactionNumber1 As String Implements IManufactureTransaction.TransactionNumber
            Get
                Return Me.TransactionNumber
            End Get
            Set(value As String)
                Me.TransactionNumber = value

            End Set
        End Property

#Region "Manufacture Control"

        ''' <summary>
        ''' Adds all like materials together
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub AggregateMaterialList() Implements IManufactureTransaction.AggregateMaterialList
            ' The change is raised by the name "Materials", which matches the name registered for
            ' _MaterialsProperty.
            Materials.Aggregate()
            Me.PropertyHasChanged(NameOf(Materials))
        End Sub

        ''' <summary>
        ''' Generate a standard list of materials, typically just the base level components
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GenerateStandardMaterialList() Implements IManufactureTransaction.GenerateStandardMaterialList
            ' Documents sourced from a stock count refuse all material regeneration. The same
            ' guard opens each method in this region.
            If Me.SourceTransactionType = TransactionType.ManufactureStockCount Then
                Throw New NotSupportedException("Changes not allowed")
            End If

            ' Blank lines are removed first, so lines with no product do not feed material
            ' generation.
            ClearNewLines()
            ' Level -1 gives base-level materials. The second argument is True only for returns.
            Materials.GenerateMaterials(-1, Me.TransactionType() = TransactionType.ManufactureReturn)
            ' Line base quantities are recomputed after every regeneration, which keeps them
            ' matched to the current lines.
            ResetMaterialQuantityPerLine()
            PropertyHasChanged(NameOf(Materials))

        End Sub

        ''' <summary>
        ''' Generate a full list of components to the lowest level
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GenerateToComponentMaterialList() Implements IManufactureTransaction.GenerateToComponentMaterialList
            If Me.SourceTransactionType = TransactionType.ManufactureStockCount Then
                Throw New NotSupportedException("Changes not allowed")
            End If

            ClearNewLines()
            ' Integer.MaxValue as the level explodes without any depth limit.
            Materials.GenerateMaterials(Integer.MaxValue, Me.TransactionType() = TransactionType.ManufactureReturn)
            ResetMaterialQuantityPerLine()
            PropertyHasChanged(NameOf(Materials))

        End Sub

        ''' <summary>
        ''' Explodes to the level specified. Level 1 will only explode in an unordered manner, as no 
        ''' part numbers will be assosciated with the explosion
        ''' </summary>
        ''' <param name="Level">
        ''' The materials list to explode to. 
        ''' &gt; 0 to specify a maximum explosion level
        ''' = 0 to remove all explosion levels
        ''' &lt; 0 to set a starting point for the base level of explosion.</param>
        ''' <remarks></remarks>
        Public Sub GenerateLevelMaterialList(Level As Integer) Implements IManufactureTransaction.GenerateLevelMaterialList
            If Me.SourceTransactionType = TransactionType.ManufactureStockCount Then
                Throw New NotSupportedException("Changes not allowed")
            End If

            ClearNewLines()
            ' The caller's level is passed straight through, with the same return flag as the
            ' other generators.
            Materials.GenerateMaterials(Level, Me.TransactionType() = TransactionType.ManufactureReturn)
            ResetMaterialQuantityPerLine()
            PropertyHasChanged(NameOf(Materials))

        End Sub

        Public Sub ClearMaterialList() Implements IManufactureTransaction.ClearMaterialList
            If Me.SourceTransactionType = TransactionType.ManufactureStockCount Then
                Throw New NotSupportedException("Changes not allowed")
            End If

            ' Unlike AddSourceDocument, which clears materials for one source line id, this passes
            ' 0. Base quantities are recomputed afterwards, as in the generators.
            Materials.ClearMaterials(0)
            ResetMaterialQuantityPerLine()
            PropertyHasChanged(NameOf(Materials))


        End Sub

        ''' <summary>
        ''' Adds in all the components for the assembly line selected
        ''' </summary>
        ''' <param name="line">The line that is requesting an explosion</param>
        ''' <param name="toLowest">Explode to the lowest level</param>
        ''' <remarks></remarks>
        Public Sub Explode(line As ManufactureMaterialLine, toLowest As Boolean) Implements IManufactureTransaction.Explode
            If Me.SourceTransactionType = TransactionType.ManufactureStockCount Then
                Throw New NotSupportedException("Changes not allowed")
            End If

            ' Unlike the generators, this neither removes blank lines nor recomputes line base
            ' quantities.
            Materials.Explode(line, toLowest, Me.TransactionType = TransactionType.ManufactureReturn)
            PropertyHasChanged(NameOf(Materials))

        End Sub

#End Region

        ''' <summary>
        ''' Each line's MaterialBaseQuantity becomes Quantity times UnitOfMeasureFactor. For
        ''' example, a Quantity of 4 with a UnitOfMeasureFactor of 12 gives 48.
        ''' </summary>
        Private Sub ResetMaterialQuantityPerLine()
            For Each line As C In Lines
                line.MaterialBaseQuantity = line.Quantity * line.UnitOfMeasureFactor
            Next
        End Sub

    End Class

End Namespace
