' Records the work done against a service request, as a transaction document with header fields, a
' list of lines and a list of materials. It loads, saves and deletes itself through stored
' procedures in the sv schema. Lines come from one of two places: a service action template,
' applied by the service request rule, or accepted service quotes, copied by AddSourceDocument.
' While quote lines are copied, IgnoreServiceActionTemplate is set so that the template is not
' loaded over them. Customer, service item and meter are never stored on the action; they are read
' from the details of the current ServiceRequest, so that value must be set before they are used.
' Processing marks every line and material dirty and then saves with the posted flag set. General
' ledger postings are built from the base postings, then one pair per material, then each line's
' own postings.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common.Transaction
Imports System.Transactions
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security

Namespace Service.Transaction
    <Serializable()> _
    Partial Public NotInheritable Class ServiceAction
        Inherits CalvefenTransactionBase(Of ServiceAction, ServiceActionLineList, ServiceActionLine)
        Implements ITransactionDocument
        Implements ExtendedProperties.IExtendedProperty
        Implements IMaterials

        #Region " Fields "
        ''' <summary>
        ''' Each shared PropertyInfo registers a managed property. Its value lives in the CSLA field
        ''' manager and is reached only through GetProperty, ReadProperty, SetProperty or
        ''' LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Not loaded by create or fetch. LinesExtendedProperties fills this field on first read.
        ''' </summary>
        Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)
        ''' <summary>
        ''' Loaded from the third result set on fetch. For a new action it is created empty on first
        ''' read of Materials.
        ''' </summary>
        Private Shared ReadOnly _MaterialsProperty As PropertyInfo(Of ManufactureMaterialLineList) = RegisterProperty(Of ManufactureMaterialLineList)(Function(c) c.Materials)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceRequest)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        #End Region


        ''' <summary>
        ''' Also serves as the extended property ParentID. DataPortal_Create sets it from GetNextId,
        ''' and each save replaces it with the value the merge procedure returns.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ExtendedProperties.IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Pure pass-through to TransactionNumber: both names read and write the same stored value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property ServiceActionNumber() As String
            Get
                Return Me.TransactionNumber
            End Get
            Set(ByVal value As String)
                Me.TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Limited to 25 characters. AddSourceDocument copies a quote's Reference here without
        ''' shortening it, so a longer value shows up as a broken rule rather than being cut.
        ''' </summary>
        <StringLength(25)> _
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' TransactionDatesToCheck returns only this date. The ValidTransactionDate and
        ''' ValidTurnoverYear rules in AddBusinessRules also run on it.
        ''' </summary>
        <Required()> _
            Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty refuses writes to this property once the action has any lines, so the
        ''' request can only be chosen while the action is empty.
        ''' </summary>
        <Required()> _
        Public Property ServiceRequest() As Integer
            Get
                Return GetProperty(_ServiceRequestProperty)
            End Get
            Set(ByVal value As Integer)
                ' Assigning the current value does nothing. A real change goes through
                ' SetProperty, which runs the rules bound to this property, including
                ' SetServiceActionProperties; that rule can clear the lines and reload a template.
                If ReadProperty(_ServiceRequestProperty) <> value Then
                    SetProperty(_ServiceRequestProperty, value)
                End If
            End Set
        End Property

        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Derived on every read from the service request details, so it changes whenever
        ''' ServiceRequest changes. AddSourceDocument compares quotes against this value.
        ''' </summary>
        Public ReadOnly Property Customer() As Integer
            Get
                Return Me.ServiceRequestDetails.Customer.Id
            End Get
        End Property

        ''' <summary>
        ''' Derived the same way as Customer. CanWriteProperty always refuses "ServiceItem", so it
        ''' can never be set directly.
        ''' </summary>
        Public ReadOnly Property ServiceItem() As Integer
            Get
                Return Me.ServiceRequestDetails.ServiceItem.Id
            End Get
        End Property

        Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo
            Get
                ' Looked up through DetailInfoCache using the request id. Customer, ServiceItem
                ' and the meter properties all go through this lookup.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Me.ServiceRequest)
            End Get
        End Property

        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.Customer)
            End Get
        End Property

        Public ReadOnly Property ServiceItemDetails() As ServiceItemDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(Me.ServiceItem)
            End Get
        End Property

        Public ReadOnly Property ServiceItemMeterDetails() As ServiceItemMeterDetailInfo
            Get
                Return Me.ServiceRequestDetails.ServiceItemMeter
            End Get
        End Property

        Public ReadOnly Property ServiceRequestMeter() As Integer
            Get
                ' The null-conditional chain yields 0 when the request has no meter, or its meter
                ' has no Meter.
                Return (Me.ServiceRequestDetails.ServiceItemMeter?.Meter?.Id).GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' The enum name of this value, "ServiceAction", is the key for the header's extended
        ''' property lists. The same name with "Line" appended is the key for the line templates.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As Core.Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.ServiceAction
            End Get
        End Property

        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                Return New List(Of Date) From {Me.TransactionDate}
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowsTracking() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements ExtendedProperties.IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList
            Get
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    ' The key is built from the transaction type name plus "Line", giving
                    ' "ServiceActionLine", with id 0. After the first load FieldExists is true, so
                    ' the list is fetched only once per object.
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(Enumerations.TransactionType), Me.TransactionType)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Dim result As Boolean = True
                ' An error-severity broken rule that matches the ServiceRequest and
                ' TransactionNumber property names makes the action invalid straight away.
                ' Otherwise the base class decides.
                If BrokenRulesCollection.Any(Function(obj) obj.Severity = Csla.Validation.RuleSeverity.Error AndAlso obj.Property.Equals(False, _ServiceRequestProperty.Name, _TransactionNumberProperty.Name)) Then
                    result = False
                Else
                    result = MyBase.IsValid
                End If
                Return result
            End Get
        End Property

        Public ReadOnly Property AllowedSourceDocuments() As System.Collections.Generic.List(Of Enumerations.TransactionType)
            Get
                ' A new list is built on each read, so callers cannot change a shared list.
                ' Service quote is the only entry.
                Return New List(Of Enumerations.TransactionType) From {Enumerations.TransactionType.ServiceQuote}
            End Get
        End Property

        Public Overloads ReadOnly Property AllowedSourceTransactionTypes() As List(Of Enumerations.TransactionType)
            Get
                Return New List(Of Enumerations.TransactionType) From {Enumerations.TransactionType.ServiceQuote}
            End Get
        End Property

        ''' <summary>
        ''' Identifies if the payable has any transactions associated to it
        ''' </summary>
        Private ReadOnly Property HasSourceDocument() As Boolean
            Get
                ' Any line at all counts, including lines added from a template. So "has a source
                ' document" here means "already has lines", not that a line carries a SourceId.
                Return Me.Lines.Count > 0
            End Get
        End Property

        Public ReadOnly Property Materials() As ManufactureMaterialLineList Implements IMaterials.Materials
            Get
                If Not FieldManager.FieldExists(_MaterialsProperty) Then
                    ' Created empty for actions that were never fetched. On fetch the list comes
                    ' from the reader instead.
                    LoadProperty(_MaterialsProperty, New ManufactureMaterialLineList())
                End If
                Return ReadProperty(_MaterialsProperty)
            End Get
        End Property
#Region " ITransaction Implementation "

        ''' <summary>
        ''' Lets materials code re-run the validation rules bound to the Lines property, including
        ''' AtLeastOneLineRequired.
        ''' </summary>
        Private Sub IMaterials_CheckLineRules() Implements IMaterials.CheckLineRules
            CheckRules(_LinesProperty)
        End Sub

        ''' <summary>
        ''' Shadows the base member only so it can implement IMaterials.BaseCurrencyDetails; it
        ''' returns the base value unchanged.
        ''' </summary>
        Public Shadows ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo Implements IMaterials.BaseCurrencyDetails
            Get
                Return MyBase.BaseCurrencyDetails
            End Get
        End Property

        Private ReadOnly Property ITransaction_Defaults() As Common.DefaultManager Implements ITransaction.Defaults
            Get
                Return Me.Defaults
            End Get
        End Property
        Private ReadOnly Property ITransaction_Lines() As System.Collections.Generic.IEnumerable(Of ITransactionLine) Implements ITransaction.Lines
            Get
                Return DirectCast(Me.Lines, System.Collections.Generic.IEnumerable(Of ITransactionLine))
            End Get
        End Property
        ''' <summary>
        ''' A single property implements three interface members, all answering ServiceAction.
        ''' </summary>
        Private ReadOnly Property ITransaction_TransactionType() As Enumerations.TransactionType Implements ITransaction.TransactionType, ITransactionDocument.SourceTransactionType, ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property
        Private ReadOnly Property IMaterials_Id() As Integer Implements IMaterials.Id
            Get
                Return Me.Id
            End Get
        End Property
        Private ReadOnly Property ITransaction_AllowWriteAfterProcess() As Boolean Implements ITransaction.AllowWriteAfterProcess
            Get
                Return Me.AllowWriteAfterProcess
            End Get
        End Property
        Private ReadOnly Property ITransaction_TransactionDate() As Date Implements IMaterials.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property
        Private ReadOnly Property IProcessable_IsProcessed() As Boolean Implements IProcessable.IsProcessed
            Get
                Return Me.IsProcessed
            End Get
        End Property
        Private ReadOnly Property ITransaction_Reference() As String Implements IMaterials.Reference
            Get
                Return Me.Reference
            End Get
        End Property
        Private ReadOnly Property ITransactionLevel_Customer() As Integer Implements IMaterials.Customer
            Get
                Return Me.Customer
            End Get
        End Property
        Private ReadOnly Property ITransactionDocument_AccountId() As Integer Implements ITransactionDocument.AccountId
            Get
                ' This document has no account of its own to report, so it always returns 0.
                Return 0
            End Get
        End Property
        Private ReadOnly Property ITransactionDocument_Id() As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property
        Private ReadOnly Property ITransactionDocument_TransactionNo() As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property
        ''' <summary>
        ''' Every line and material is forced dirty before the save. The child updates in
        ''' DoInsertUpdate then send all of them with the posted flag, not only those edited since
        ''' the last save.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            Me.Lines.ToList.ForEach(Sub(obj)
                                        If Not obj.IsDirty Then
                                            obj.MarkAsDirty()
                                        End If
                                    End Sub)

            Me.Materials.ToList.ForEach(Sub(obj)
                                            If Not obj.IsDirty Then
                                                obj.MarkAsDirty()
                                            End If
                                        End Sub)
            ' True is passed as IsPosted. The merge procedure receives BatchNo and SequenceNo, and
            ' the log records a Process entry.
            Me.DoInsertUpdate(True)
        End Sub

        ''' <summary>
        ''' Appends the template's lines to any existing lines. Header values are copied only when
        ''' the action has no lines yet. For example, an action with 2 lines and a 3-line template
        ''' ends with 5 lines, and its Project, Reference and Notes are left unchanged.
        ''' </summary>
        Public Sub AddTemplateDocument(ByVal templateId As Integer)
            Dim template = ServiceActionTemplate.ReadObject(templateId)

            'Turn off list changed events as this can drastically slow down the add routine as 
            'a list changed request is raised for every collection item added.
            Dim RaiseListChangedEvents As Boolean = Me.Lines.RaiseListChangedEvents
            ' The project routing is read once and passed to every line's
            ' TemplatePopulateLineData.
            Dim ProjRouting As TransactionLevelMethod = Me.Defaults.SV.ProjectLevel

            ''Copy global information from the template only as no lines have been added
            If Me.Lines.Count = 0 Then
                ' The template project is used only under header routing, and only when it is not
                ' 0.
                If Me.Defaults.SV.ProjectLevel = Enumerations.TransactionLevelMethod.ByHeader AndAlso template.Project <> 0 Then
                    Me.Project = template.Project
                End If

                ' Blank template values never overwrite what the action already holds.
                If Not String.IsNullOrWhiteSpace(template.Reference) Then
                    Me.Reference = template.Reference
                End If
                If Not String.IsNullOrWhiteSpace(template.Notes) Then
                    Me.Notes = template.Notes
                End If
            End If

            Try
                ' The previous setting was saved above. The Finally block restores it even when a
                ' line fails to populate.
                Me.Lines.RaiseListChangedEvents = False

                For Each templateLine In template.Lines
                    ' AddNew creates a line of the template line's type, and
                    ' TemplatePopulateLineData then fills it from the template line.
                    Me.Lines.AddNew(templateLine.LineType).TemplatePopulateLineData(templateLine, ProjRouting)
                Next
            Finally
                Me.Lines.RaiseListChangedEvents = RaiseListChangedEvents
                ' One change notification for Lines replaces the per-item events that were
                ' suppressed.
                PropertyHasChanged(_LinesProperty.Name)
                ' Rules are checked in the OnFetch state. SetServiceActionProperties and
                ' ProjectValueUpdated only act when RuleState is Normal.
                CheckRules(ValidationRuleState.OnFetch)
            End Try
        End Sub

        ''' <summary>
        ''' Postings are built in this order: the base postings, then a pair of auto postings for
        ''' each material, then each line's own postings.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            'Add in Inventory postings
            For Each material In Materials
                ' Every account starts at 0. The labour and overhead branches below test for 0
                ' before posting.
                Dim inventoryAccountId As Integer = 0, inventoryManufacturingAccountId As Integer = 0, labourAccount As Integer = 0, labourAccrualAccount As Integer = 0, overheadAccount As Integer = 0, overheadAccrualAccount As Integer = 0

                'Distinguish between manual override and default posting routine
                If material.ProductDetails.PostingMethod = Enumerations.InventoryPostByMethod.ProductGroup Then
                    ' A product posted by ProductGroup takes all six accounts from its group. Any
                    ' other posting method takes them from the material's location.
                    inventoryAccountId = material.ProductDetails.Group.InventoryControl.Id
                    inventoryManufacturingAccountId = material.ProductDetails.Group.CostOfManufacturingControl.Id
                    labourAccount = material.ProductDetails.Group.LabourControl.Id
                    labourAccrualAccount = material.ProductDetails.Group.LabourAccrualControl.Id
                    overheadAccount = material.ProductDetails.Group.OverheadControl.Id
                    overheadAccrualAccount = material.ProductDetails.Group.OverheadAccrualControl.Id
                Else
                    inventoryAccountId = material.LocationDetails.InventoryControl.Id
                    inventoryManufacturingAccountId = material.LocationDetails.CostOfManufacturingControl.Id
                    labourAccount = material.LocationDetails.LabourControl.Id
                    labourAccrualAccount = material.LocationDetails.LabourAccrualControl.Id
                    overheadAccount = material.LocationDetails.OverheadControl.Id
                    overheadAccrualAccount = material.LocationDetails.OverheadAccrualControl.Id
                End If

                ' For diminishing stock, the direction depends on the quantity of the line whose
                ' Id equals material.TransactionLineId. First throws if no line has that Id. With
                ' a cost of 50 and a quantity of 2, the inventory account gets 50 in the third
                ' amount argument and cost of manufacturing gets 50 in the second. With zero or a
                ' negative quantity the two sides swap.
                If material.ProductDetails.IsDiminishingStock Then
                    'Dimishing Stock financial impact
                    If TryCast(Me.Lines.First(Function(obj) Convert.ToInt32(CObj(obj).Id) = material.TransactionLineId), IMaterialsLine).Quantity > 0 Then
                        'Inventory -> Cost of Manufacture
                        AutoPostings.Add(GLPosting.NewObject(inventoryAccountId, 0, material.Cost, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                        ' This is the second half of the pair, so the two postings balance at
                        ' material.Cost.
                        AutoPostings.Add(GLPosting.NewObject(inventoryManufacturingAccountId, material.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                    Else
                        AutoPostings.Add(GLPosting.NewObject(inventoryAccountId, material.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(inventoryManufacturingAccountId, 0, material.Cost, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                    End If
                Else
                    ' The labour pair is posted only when a labour account resolved to a non-zero
                    ' id. The overhead pair is gated on its accrual account. A material of any
                    ' other item type adds no auto postings here.
                    If material.ItemType = ComponentItemType.LabourItem AndAlso labourAccount <> 0 Then
                        AutoPostings.Add(GLPosting.NewObject(labourAccount, material.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(labourAccrualAccount, 0, material.Cost, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                    ElseIf material.ItemType = ComponentItemType.OverheadCost AndAlso overheadAccrualAccount <> 0 Then
                        AutoPostings.Add(GLPosting.NewObject(overheadAccount, material.Cost, 0, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(overheadAccrualAccount, 0, material.Cost, "AUTOPOSTING", TransactionNumber, Reference, Me.TransactionDate, TransactionType, 0))
                    End If
                End If
            Next

            ' Each line then adds its own postings to the same two lists.
            Me.Lines.ToList.ForEach(Sub(l) l.AddGeneralLedgerPostings(AutoPostings, Postings))
        End Sub
        Protected Overrides ReadOnly Property ServiceLedgerPostings() As System.Collections.Generic.IEnumerable(Of IPostSVTransactionLine)
            Get
                ' Built fresh on every read: a new list holding each line's service ledger
                ' postings, in line order.
                Dim Postings As New List(Of IPostSVTransactionLine)
                Lines.ToList.ForEach(Sub(l) l.AddServiceLedgerPostings(Postings))
                Return Postings
            End Get
        End Property

#End Region

#Region " Methods "
        ''' <summary>
        ''' Replaces all lines with the given documents. Mixed transaction types are rejected, and
        ''' documents are added newest date first, then highest Id first. For example, quotes (day
        ''' 1, id 4), (day 1, id 9) and (day 5, id 2) are added in the order id 2, id 9, id 4, so
        ''' the header comes from id 2. An empty list leaves the action with no lines.
        ''' </summary>
        Public Sub AddSourceDocument(ByVal documents As List(Of TransactionFinderInfo))
            If documents.Select(Function(doc) doc.TransactionType).Distinct.Count > 1 Then
                Throw New ArgumentOutOfRangeException("Only a single transaction type can be passed to this routine")
            End If

            ' Clearing the lines makes HasSourceDocument false for the first quote, so its header
            ' values are copied.
            Me.Lines.Clear()
            For Each tranInfo In documents.OrderByDescending(Function(doc) doc.TransactionDate).ThenByDescending(Function(doc) doc.Id)
                Me.AddSourceDocument(tranInfo.Id, tranInfo.TransactionType)
            Next
        End Sub

        ''' <summary>
        ''' Set while lines are copied from a source document, so the service request rule does not
        ''' load the request template's lines over them.
        ''' </summary>
        Private Property IgnoreServiceActionTemplate As Boolean

        ''' <summary>
        ''' Service quotes are the only documents an action is made from.
        ''' </summary>
        Private Sub AddSourceDocument(ByVal id As Integer, ByVal type As TransactionType)
            ' Any type other than ServiceQuote throws, matching AllowedSourceDocuments.
            Select Case type
                Case TransactionType.ServiceQuote
                    ' The quote is loaded with this action as the source object, then copied by
                    ' the overload below.
                    AddSourceDocument(ServiceQuote.GetObject(Me, id))
                Case Else
                    Throw New ArgumentOutOfRangeException("type", "Only service quotes can be added to a service action")
            End Select
        End Sub

        Private Sub AddSourceDocument(ByVal source As ServiceQuote)
            ' Only later quotes are compared. Each must belong to the same customer as the request
            ' set from the first quote.
            If Me.HasSourceDocument Then
                If Me.Customer <> source.Customer Then
                    Throw New ArgumentOutOfRangeException("Only a single customer account can be used in this routine")
                End If
            End If

            ' Header values come from the first quote only. Later quotes add lines but leave the
            ' header alone.
            If Not Me.HasSourceDocument Then
                If source.CanWriteProperty("TransactionNumber") Then
                    Me.TransactionNumber = source.TransactionNumber
                End If

                If source.CanWriteProperty("TransactionDate") Then
                    Me.TransactionDate = source.TransactionDate
                End If

                ' The flag makes SetServiceActionProperties return at once, so changing the
                ' request does not clear the lines or load the request's action template.
                Me.IgnoreServiceActionTemplate = True
                Me.ServiceRequest = source.ServiceRequest
                Me.IgnoreServiceActionTemplate = False

                ' Reference and Notes are always copied. The other header values are copied only
                ' when the quote's CanWriteProperty allows.
                Me.Reference = source.Reference
                Me.Notes = source.Notes

                If source.CanWriteProperty("Project") Then
                    Me.Project = source.Project
                End If
            End If

            ' Each quote line becomes a new action line of the same type. Optional fields are
            ' copied only where the new line's CanWriteProperty allows, so a line type that
            ' refuses a field keeps its own value.
            For Each sourceLine As ServiceQuoteLine In source.Lines
                Dim line As IServiceActionLine = Me.Lines.AddNew(sourceLine.LineType)
                With line
                    .LineType = sourceLine.LineType
                    .Account = sourceLine.Account
                    ' SourceId and SourceDocumentType are what HasServiceQuote's SQL matches to
                    ' treat a quote as already used.
                    .SourceId = source.Id
                    .SourceLineId = sourceLine.Id
                    ' The "g" format gives the enum name, the same text HasServiceQuote compares
                    ' against.
                    .SourceDocumentType = source.TransactionType.ToString("g")

                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Project") Then
                        .Project = sourceLine.Project
                    End If

                    'Only by header will be implemented
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("TransactionNumber") Then
                        .TransactionNumber = source.TransactionNumber
                    End If

                    .Description = sourceLine.Description
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("LabourType") Then
                        .LabourType = sourceLine.LabourType
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("LabourRate") Then
                        .LabourRate = sourceLine.LabourRate
                    End If
                    'Reverse copy locations here
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Location") Then
                        .Location = sourceLine.Location
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("UnitOfMeasure") Then
                        .UnitOfMeasure = sourceLine.UnitOfMeasure
                    End If
                    ' Quantity, Description, LineType and Account are copied for every line type.
                    .Quantity = sourceLine.Quantity
                    'Populate Costs if Possible
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("UnitCost") Then
                        .UnitCost = sourceLine.UnitCost
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Cost") Then
                        .Cost = sourceLine.Cost
                    End If
                    'Populate charges if possible
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("UnitCharge") Then
                        .UnitCharge = sourceLine.UnitCharge
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Charge") Then
                        .Charge = sourceLine.Charge
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("TaxCode") Then
                        .TaxCode = sourceLine.TaxCode
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("ExchangeRateIsFixed") Then
                        .ExchangeRateIsFixed = sourceLine.ExchangeRateIsFixed
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("ExchangeRate") Then
                        .ExchangeRate = sourceLine.ExchangeRate
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("SystemExchangeRate") Then
                        .SystemExchangeRate = sourceLine.SystemExchangeRate
                    End If
                    If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Assembly") Then
                        .Assembly = sourceLine.Assembly
                    End If
                    ' Notes is set through the ITransactionLine interface rather than the
                    ' IServiceActionLine reference.
                    DirectCast(line, ITransactionLine).Notes = sourceLine.Notes
                    ' Called once all fields are copied, so the line validates against its final
                    ' values.
                    .ValidateNewLine()
                End With
            Next
        End Sub

        Public Function HasServiceQuote() As Boolean
            ' True when the request has a posted quote with status Accepted that no action line
            ' names as its source. A quote is "used" once any line stores its id with
            ' SourceDocumentType equal to the ServiceQuote enum name.
            Dim Statement As String = String.Format("SELECT NULL   
                      FROM {0} SVQ 
                     WHERE SVQ.{1} = @ServiceRequestId
                       AND SVQ.{2} = @IsPosted
                       AND SVQ.{3} = @SVQuoteStatus
                       AND NOT EXISTS(SELECT NULL FROM {4} SAL 
                                      WHERE SAL.{5} = SVQ.{6} AND 
                                                {7} = '{8}')", "[sv].[ServiceQuote]", "ServiceRequestId", "IsPosted", "ServiceQuoteStatusId", "[sv].[ServiceActionLine]", "SourceId", "ServiceQuoteId", "SourceDocumentType", Enumerations.TransactionType.ServiceQuote.ToString("g"))
            ' Table and column names are fixed text formatted into the statement. The request id,
            ' posted flag and status value travel as parameters.
            Dim Params As New Dictionary(Of String, Object)
            Params.Add("@ServiceRequestId", Me.ServiceRequest)
            ' Only posted quotes count: 1 matches the IsPosted column.
            Params.Add("@IsPosted", 1)
            Params.Add("@SVQuoteStatus", CInt(ServiceQuoteStatus.Accepted))
            ' True when at least one row matches, meaning an accepted, posted quote for this
            ' request that no action line names as its source.
            Return ScalarCommand.RecordExists(Statement, Params)
        End Function

#End Region

#Region " Overrides "

        ''' <summary>
        ''' ServiceRequest is locked once any line exists. ServiceItem is never writable, since it
        ''' is derived from the request. Every other name is decided by the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Dim CanWrite As Boolean = True

            If _ServiceRequestProperty.Name.Equals(propertyName) AndAlso Me.Lines.Count > 0 Then
                CanWrite = False
            ElseIf propertyName.Equals("ServiceItem") Then
                CanWrite = False
            Else
                CanWrite = MyBase.CanWriteProperty(propertyName)
            End If

            Return CanWrite
        End Function

#End Region

#Region " Validation "
        Protected Overloads Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Rule registration: the base rules are added first, then the header rules below.
            ValidationRules.AddRule(Of ServiceAction)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of ServiceAction)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ' The duplicate check looks in [sv].[ServiceAction], matching the number column
            ' ServiceActionNumber and excluding this ServiceActionId.
            ValidationRules.AddRule(Of ServiceAction, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[sv].[ServiceAction]", "ServiceActionNumber", "ServiceActionId", Nothing), 0)
            ValidationRules.AddRule(Of ServiceAction)(AddressOf CommonRules.ValidServiceRequest, _ServiceRequestProperty)
            ' Bound to the name "ServiceItem", which has no registered property here.
            ' SetServiceActionProperties re-runs it by name after the request changes.
            ValidationRules.AddRule(Of ServiceAction)(AddressOf CommonRules.ValidServiceItem, "ServiceItem")
            ' Runs whenever ServiceRequest changes. This is where notes and template lines are
            ' loaded from the request.
            ValidationRules.AddRule(Of ServiceAction)(AddressOf SetServiceActionProperties, _ServiceRequestProperty)
            ' Runs whenever Project changes, to keep the header and line projects in line with the
            ' routing.
            ValidationRules.AddRule(Of ServiceAction)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
            ValidationRules.AddRule(Of ServiceAction)(AddressOf ProjectRequired, _ProjectProperty)
            ' Re-run through IMaterials.CheckLineRules as well as on Lines changes.
            ValidationRules.AddRule(Of ServiceAction)(AddressOf AtLeastOneLineRequired, _LinesProperty)
        End Sub

        Private Shared Function AtLeastOneLineRequired(ByVal target As ServiceAction, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The description is always set, but it only shows when the rule fails because there
            ' are no lines.
            e.Description = "At least one line is required."
            Return target.Lines.Count > 0
        End Function

        Private Shared Function SetServiceActionProperties(ByVal target As ServiceAction, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim propertiesUpdated As Boolean = True
            ' Does nothing outside the Normal rule state, or while quote lines are being copied.
            ' The rule always returns True, so it never breaks.
            If target.RuleState <> ValidationRuleState.Normal OrElse target.IgnoreServiceActionTemplate Then
                Return propertiesUpdated
            End If
            'We will just check if this template item is valid, not each of 
            'these collection lines if they are valid.
            Using target.BypassPropertyChecks
                ' Notes is overwritten with the request's Issue on every request change, replacing
                ' whatever was typed before.
                target.Notes = target.ServiceRequestDetails.Issue
                ' A template is applied only when the request details and the request template are
                ' valid, the template is active and the template id is positive. Lines are cleared
                ' first, so AddTemplateDocument also copies the template's header values.
                If target.ServiceRequestDetails.IsValid AndAlso target.ServiceRequestDetails.RequestTemplate.IsValid AndAlso target.ServiceRequestDetails.RequestTemplate.Active AndAlso target.ServiceRequestDetails.RequestTemplate.ServiceActionTemplate > 0 Then
                    target.Lines.Clear()
                    target.AddTemplateDocument(target.ServiceRequestDetails.RequestTemplate.ServiceActionTemplate)
                End If
                ' ServiceItem is derived from the request, so its rule is checked again after the
                ' request changes.
                target.ValidationRules.CheckRules("ServiceItem")
            End Using
            Return propertiesUpdated
        End Function

        ''' <summary>
        ''' Rules to check that a project value is specified when required
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As ServiceAction, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A processed action always passes. Otherwise, when a project is forced, routing is by
            ' header, lines exist and Project is 0, the rule fails with "A project is required".
            ' Any other case is decided by CommonRules.ValidProject. For example, an empty action
            ' with Project 0 skips the forced check and goes to ValidProject.
            Dim rtn As Boolean = False
            If target.IsProcessed Then
                rtn = True
            ElseIf target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso target.Lines.Any AndAlso target.Project = 0 Then
                e.Description = "A project is required"
                rtn = False
            Else
                rtn = CommonRules.ValidProject(target, e)
            End If
            Return rtn
        End Function

        ''' <summary>
        ''' Ensure line entry objects are updated where the User changes Project when 
        ''' Default routing is set to By Header
        ''' </summary>
        Private Shared Function ProjectValueUpdated(ByVal target As ServiceAction, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Acts only in the Normal rule state. Without header routing, a non-zero header
            ' project is reset to 0. With header routing, every line takes the header project.
            ' Line list events are suspended while this runs and restored afterwards. The rule
            ' always passes.
            Dim rtn As Boolean = False

            If target.RuleState = ValidationRuleState.Normal Then
                Dim raise As Boolean = target.Lines.RaiseListChangedEvents
                Try
                    target.Lines.RaiseListChangedEvents = False
                    If target.Defaults.SV.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso target.Project <> 0 Then
                        ' This reset sets Project again, which runs this rule once more. On that
                        ' pass Project is 0, so neither branch changes anything.
                        target.Project = 0
                    ElseIf target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader Then
                        For Each line As ServiceActionLine In target.Lines
                            line.Project = target.Project
                        Next
                    End If
                Finally
                    target.Lines.RaiseListChangedEvents = raise
                End Try
            End If
            rtn = True

            Return rtn
        End Function

#End Region

        Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal number As String) As ServiceAction
            Dim returnValue As ServiceAction
            ' Finds the id for a transaction number. No row throws DoesNotExistException;
            ' otherwise the action is loaded through the id-based GetObject.
            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Number", "ServiceActionId", "[sv].[ServiceAction]", "ServiceActionNumber"), "@Number", number)
            If Id.HasValue Then
                returnValue = GetObject(sourceObject, Id.Value)
            Else
                Throw New DoesNotExistException(GetType(ServiceAction))
            End If
            Return returnValue
        End Function

#Region " Factory "
        Private Sub New()
            MyBase.New()
            ' The flag starts false, so the service request rule loads templates unless
            ' AddSourceDocument is running.
            Me.IgnoreServiceActionTemplate = False
        End Sub

        ''' <summary>
        ''' A new action gets a fresh id, the system date, an empty line list and extended
        ''' properties keyed by type name with id 0. The base create runs last.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_LinesProperty, ServiceActionLineList.NewList)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType), 0))
            'Super class
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Fetches ServiceAction object from supplied criteria
        ''' </summary>
        ''' <param name="criteria">SingleCriteria object containing Id property</param>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceAction, Integer))
            ' The procedure returns three result sets, read in order: the header row, the lines,
            ' then the materials.
            Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceAction]"
                    cmd.Parameters.AddWithValue("@ServiceActionId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            LoadProperty(_IdProperty, dr.GetInteger("ServiceActionId"))
                            LoadProperty(_TransactionNumberProperty, dr.GetString("ServiceActionNumber"))
                            ' IsAutomatic is raised on fetch only when the document uses automatic
                            ' numbering.
                            If UseAutomaticNumbering Then
                                LoadProperty(_IsAutomaticProperty, True)
                            End If

                            'Populate values from the search
                            LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
                            LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                            LoadProperty(_NotesProperty, dr.GetString("Notes"))
                            LoadProperty(_ServiceRequestProperty, dr.GetInteger("ServiceRequestId"))
                            ' Extended properties are keyed by the type name and the fetched id,
                            ' unlike the id 0 used on create.
                            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType), criteria.Value))

                            If dr.GetBoolean("IsPosted") Then
                                ' Marked processed before the lines are loaded, so the line list
                                ' receives the correct IsProcessed value.
                                Me.MarkProcessed()
                            End If

                            ' The stored project is loaded only for processed actions or under
                            ' header routing. Otherwise Project stays 0.
                            If IsProcessed OrElse (Me.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader) Then
                                LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
                            End If

                            _CreatedBy = dr.GetString("CreatedBy")
                            _CreationDateTime = dr.GetDateTime("CreatedOn")
                            _LastModifiedBy = dr.GetString("LastModifiedBy")
                            _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                            ' Moves the reader to the lines result set.
                            dr.NextResult()

                            LoadProperty(_LinesProperty, ServiceActionLineList.GetList(dr, IsProcessed))

                            CheckRules(ValidationRuleState.OnFetch)

                            ' Moves to the materials result set.
                            dr.NextResult()

                            LoadProperty(_MaterialsProperty, ManufactureMaterialLineList.GetList(dr, Enumerations.TransactionType.ServiceAction))
                        Else
                            ' No header row means no such action.
                            Throw New DoesNotExistException(GetType(ServiceAction))
                        End If
                    End Using
                End Using
                ' Rules are checked again after the reader is closed, once for the whole object
                ' and once for the Lines property.
                CheckRules(ValidationRuleState.OnFetch)
                'Need to mark it or it will throw an exception during the process
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
            End Using
        End Sub

        ''' <summary>
        ''' Inserts Service Action object to database
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share one path. The merge procedure decides which applies, and
            ' both run inside a TransactionScope with IsPosted false.
            Me.DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Updates Service Action object to database
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            Me.DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' Deletes Service Action object from database
        ''' </summary>
        ''' <param name="criteria">SingleCriteria object containing Id property</param>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceAction, Integer))
            Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the procedure runs.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceAction]"
                    With cmd.Parameters
                        .AddWithValue("@ServiceActionId", criteria.Value)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the header through one merge procedure and then saves the children. The id and
        ''' LastModifiedOn are sent in and read back. IsPosted selects whether batch and sequence
        ''' numbers are sent and which log action is written.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
            Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceAction]"
                    With cmd.Parameters
                        Dim idParam As SqlParameter = .AddWithValue("@ServiceActionId", Me.Id)
                        idParam.Direction = ParameterDirection.InputOutput
                        Dim lmdParam As SqlParameter = .AddWithValue("@LastModifiedOn", Now)
                        lmdParam.Direction = ParameterDirection.InputOutput

                        ' An automatic number is drawn only on the first save of a new action,
                        ' just before the header is sent.
                        If IsAutomatic AndAlso IsNew Then
                            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                        End If
                        .AddWithValue("@ServiceActionNumber", Me.TransactionNumber)

                        .AddWithValue("@Notes", Me.Notes)
                        .AddWithValue("@TransactionDate", Me.TransactionDate)
                        .AddWithValue("@ServiceRequestId", Me.ServiceRequest)
                        .AddWithValue("@Reference", Me.Reference)
                        .AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        .AddWithValue("@IsPosted", IsPosted)
                        .AddWithValue("@ProjectId", Project)
                        ' IIf evaluates both arms, so BatchNo and SequenceNo are read either way.
                        ' Unless IsPosted is true, DBNull is sent.
                        .AddWithValue("@BatchNo", IIf(IsPosted, BatchNo, DBNull.Value))
                        .AddWithValue("@SequenceNo", IIf(IsPosted, SequenceNo, DBNull.Value))
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        cmd.ExecuteNonQuery()

                        ' Read back after execution, so a new action's id becomes whatever the
                        ' procedure returned.
                        LoadProperty(_IdProperty, CType(idParam.Value, Integer))
                        _LastModifiedDateTime = CType(lmdParam.Value, Date)
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' IsNew still reports the pre-save state at this point, so creation stamps
                        ' are set only on the first save.
                        If Me.IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                        If IsPosted Then
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Process)
                        Else
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                        End If
                    End With
                    ' Lines are updated explicitly, then FieldManager.UpdateChildren passes the
                    ' same IsPosted value to the other managed child fields.
                    DataPortal.UpdateChild(Me.Lines, Me, IsPosted)
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using
        End Sub
#End Region

    End Class

End Namespace
