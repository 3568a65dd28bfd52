' Generic base for job-costing transactions, built on CSLA registered properties, which holds the
' job, reference, date, notes, location and estimate status and sums line cost, base cost and
' charge. Lines can be filled from job estimates as source documents or from estimate templates;
' after each fill the rules are rechecked in the OnFetch state, so JobValueUpdated can copy the
' customer's sales location. CanWriteProperty locks fields once the transaction is processed or
' has lines. Storage is left to derived classes through OnCreate, OnFetch, OnInsertUpdate and
' OnDelete, which the data-portal methods and DoProcess call. Job details come from the shared
' DetailInfoCache, keyed by job id.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Transaction

    <Serializable()>
    Partial Public MustInherit Class JobTransaction(Of T As {JobTransaction(Of T, L, C)}, L As BusinessListBase(Of L, C), C As {IJobTransactionLine, Core.Transaction.ICheckRules})
        Inherits Core.Transaction.CalvefenTransactionBase(Of T, L, C)
        Implements IJobTransaction, Core.Transaction.ITransactionDocument, ICloneAsNew

        ''' <summary>
        ''' Registered descriptors for the header fields. Public setters go through SetProperty,
        ''' which in CSLA consults CanWriteProperty, while data access and rules use LoadProperty to
        ''' set values without that check.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Protected Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Job"))
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference"))
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes"))
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Location"))
        ''' <summary>
        ''' CanWriteProperty refuses this property by name, so the public setter is blocked and the
        ''' value can only be set with LoadProperty.
        ''' </summary>
        Protected Shared ReadOnly _JobEstimateStatusProperty As PropertyInfo(Of JobEstimateStatus) = RegisterProperty(Of JobEstimateStatus)(New PropertyInfo(Of JobEstimateStatus)("JobEstimateStatus"))

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Browsable(False)>
        Public Overloads Property Job As Integer Implements IJobTransaction.Job
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_JobProperty, value)
            End Set
        End Property
        Public ReadOnly Property JobCustomerId As Integer Implements IJobTransaction.JobCustomerId
            Get
                ' Falls back to 0 when the cache returns Nothing; ITransactionDocument.AccountId
                ' reports this same value.
                If JobDetails IsNot Nothing Then
                    Return JobDetails.CustomerDetails.Id
                End If
                Return 0
            End Get
        End Property


        <Browsable(False)> Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobTransaction.JobDetails
            Get
                ' Looked up in the shared cache by the current Job id on every access;
                ' ClearJobDetails flushes the cache so later reads load fresh details.
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Job)
            End Get
        End Property

        Public ReadOnly Property Project As Integer Implements IJobTransaction.Project
            Get
                ' Unlike JobCustomerId, this does not check JobDetails for Nothing.
                Return JobDetails.ProjectId
            End Get
        End Property

        <Browsable(False)>
        Public Overloads Property Reference As String Implements IJobTransaction.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        <Browsable(False)>
        Public Overloads Property TransactionDate As DateTime Implements IJobTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property


        <Browsable(False)>
        Public Overloads Property Notes As String Implements IJobTransaction.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property


        <Browsable(False)>
        Public ReadOnly Property TotalCost As Decimal Implements IJobTransaction.TotalCost
            Get
                ' Recomputed on each read over every line, including lines with no account; an
                ' empty list gives 0.
                Return Lines.Sum(Function(obj) DirectCast(obj, IJobTransactionLine).Cost)
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property TotalBaseCost As Decimal Implements IJobTransaction.TotalBaseCost
            Get
                Return Lines.Sum(Function(obj) DirectCast(obj, IJobTransactionLine).BaseCost)
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property TotalCharge As Decimal Implements IJobTransaction.TotalCharge
            Get
                Return Lines.Sum(Function(obj) DirectCast(obj, IJobTransactionLine).Charge)
            End Get
        End Property

        Public MustOverride ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType) Implements IJobTransaction.AllowedSourceTransactionTypes

        ''' <summary>
        ''' The job's actual costs as a percentage of its estimated costs (0 without a valid job).
        ''' </summary>
        <Browsable(False)>
        Public Overridable ReadOnly Property ActualCostVsEstimatedCostPercentage As Decimal Implements IJobTransaction.ActualCostVsEstimatedCostPercentage
            Get
                If Not JobDetails.IsValid Then Return 0D
                ' Returns 0 at once when the job details are not valid. Otherwise, for example,
                ' actual costs of 1,500 against estimated costs of 1,200 give 1.25, times 100 is
                ' 125.00; midpoints round away from zero, so 33.335 becomes 33.34.
                Return Decimal.Round(JobDetails.TotalActualCosts.SafeDivide(JobDetails.TotalEstimatedCosts, 0D) * 100, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The lines' charge as a percentage of their base cost.
        ''' </summary>
        <Browsable(False)>
        Public Overridable ReadOnly Property EstimatedChargeToEstimatedCostPercentage As Decimal Implements IJobTransaction.EstimatedChargeToEstimatedCostPercentage
            Get
                ' Works from this document's lines and not from the job's totals. For example, a
                ' charge of 1,150 on a base cost of 1,000 gives 115.00.
                Return Decimal.Round(TotalCharge.SafeDivide(TotalBaseCost, 0D) * 100, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Protected MustOverride Sub OnCreate()
        Protected MustOverride Sub OnFetch(ByVal id As Integer)
        Protected MustOverride Sub OnInsertUpdate(ByVal isPosted As Boolean)
        Protected MustOverride Sub OnDelete(ByVal id As Integer)

        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                ' With AllowWriteAfterProcess set, no date is handed to the base class for
                ' checking; otherwise only the transaction date is checked.
                If AllowWriteAfterProcess Then
                    Return New List(Of Date)
                Else
                    Return New List(Of Date) From {TransactionDate}
                End If
            End Get
        End Property

        Protected ReadOnly Property CanAddSourceDocument As Boolean Implements IJobTransaction.CanAddSourceDocument
            Get
                ' False when no source types are declared or the list is empty, and also once any
                ' line already carries a source document.
                If AllowedSourceTransactionTypes Is Nothing Then Return False
                Return AllowedSourceTransactionTypes.Count > 0 AndAlso Not HasSourceDocument
            End Get
        End Property

        Private ReadOnly Property HasSourceDocument As Boolean Implements IJobTransaction.HasSourceDocument
            Get
                ' A line counts as sourced only when its SourceDocumentId is positive.
                Return Lines.Any(Function(obj) DirectCast(obj, IJobTransactionLine).SourceDocumentId > 0)
            End Get
        End Property


        Public Overloads Property JobEstimateStatus As JobEstimateStatus Implements IJobTransaction.JobEstimateStatus
            Get
                Return GetProperty(_JobEstimateStatusProperty)
            End Get
            Set(ByVal value As JobEstimateStatus)
                SetProperty(_JobEstimateStatusProperty, value)
            End Set
        End Property

        <Browsable(False)>
        Public Property Location As Integer Implements IJobTransaction.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Public Overrides Sub ClearNewLines()
            ' List-change events are suspended during the removals and restored to their earlier
            ' setting in Finally, followed by a single change notification for Lines.
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                ' Removes lines whose Account is 0. ToList copies the matches first, because
                ' removing items from Lines while enumerating the lazy query would invalidate the
                ' enumeration.
                Lines.Where(Function(obj) obj.Account = 0).ToList.ForEach(Sub(obj) Lines.Remove(obj))
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        Protected Overrides Sub DoProcess()
            ' Every line is forced dirty before OnInsertUpdate(True) runs, so lines unchanged
            ' since the fetch are also reported as needing a save when the transaction is
            ' processed.
            Lines.ToList.ForEach(Sub(obj)
                                     If obj.IsDirty = False Then obj.MarkAsDirty()
                                 End Sub)
            OnInsertUpdate(True)
        End Sub

        Public Overrides ReadOnly Property IsValid As Boolean
            Get

                'Global checks
                If BrokenRulesCollection.GetFirstBrokenRule(_JobProperty.Name) IsNot Nothing Then Return False
                ' Only lines with an account are checked. A labour (LB) line needs a positive rate
                ' and a positive labour type; for example, account 42 with rate 0 makes the
                ' transaction invalid before the base check runs.
                If Lines.Any(Function(obj) obj.Account > 0 AndAlso
                                           (obj.AccountType = JobLineType.LB AndAlso (obj.LabourRate <= 0 OrElse obj.LabourType <= 0))) Then Return False
                Return MyBase.IsValid
            End Get
        End Property

        Private Function IsJobValid() As Boolean Implements IJobTransaction.IsJobValid
            ' Looks only at rules broken on Job, not at lines or at other properties.
            Return BrokenRulesCollection.GetFirstBrokenRule(_JobProperty.Name) Is Nothing
        End Function

#Region " Source Document Methods "

        Private Sub AddSourceDocument(ByVal source As IJobTransaction)
            ' Header fields are copied only from the first source document; Job is copied only
            ' while it is writable, since CanWriteProperty locks Job once lines exist.
            If Not HasSourceDocument Then
                If CanWriteProperty("Job") Then Job = source.Job
                Reference = source.Reference
                Notes = source.Notes
            End If
            Lines.RaiseListChangedEvents = False
            Try
                For Each line As IJobTransactionLine In source.Lines
                    ' Each source line is appended as a new line of the same account type and then
                    ' filled from the source line by PopulateLineData.
                    DirectCast(Lines, IJobTransactionLineList).AddNew(line.AccountType, False).PopulateLineData(source, Me.GetType, line)
                Next
            Finally
                ' Rechecks the rules in the OnFetch state even if a line fails to copy, so
                ' JobValueUpdated can load the customer's sales location for a newly copied Job.
                CheckRules(Validation.ValidationRuleState.OnFetch)
                Lines.RaiseListChangedEvents = True
            End Try
        End Sub

        Public Sub AddSourceDocument(ByVal SourceId As Integer, ByVal SourceTransactionType As TransactionType) Implements IJobTransaction.AddSourceDocument
            ' A document already linked is skipped silently. For example, adding estimate 17 a
            ' second time finds lines with SourceDocumentId 17 and the type name "JobEstimate", so
            ' nothing changes. The enum name is compared as text with SourceDocumentType.
            If (From p As IJobTransactionLine In Lines Where p.SourceDocumentId = SourceId AndAlso p.SourceDocumentType = System.Enum.GetName(GetType(TransactionType), SourceTransactionType)).Distinct.Count = 0 Then
                ' An unlisted type raises an ArgumentException that names both types in friendly
                ' form.
                If AllowedSourceTransactionTypes.Contains(SourceTransactionType) = False Then Throw New ArgumentException(String.Format("Invalid transaction type passed, cannot accept {0} in a {1}", System.Enum.GetName(GetType(TransactionType), SourceTransactionType).ToFriendlyName, Me.GetType.Name.ToFriendlyName))
                Select Case SourceTransactionType
                    ' Only job estimates are read and copied here; any other allowed type returns
                    ' without changing anything.
                    Case TransactionType.JobEstimate
                        AddSourceDocument(DirectCast(JobEstimate.ReadObject(SourceId), IJobTransaction))
                    Case Else
                        Return
                End Select
            End If
        End Sub

        Public Sub AddSourceDocument(ByVal documents As List(Of Core.Transaction.TransactionFinderInfo)) Implements IJobTransaction.AddSourceDocument
            ' Documents are added in list order. An exception on one stops the loop, and the
            ' documents added before it stay on the transaction.
            For Each info As Core.Transaction.TransactionFinderInfo In documents
                AddSourceDocument(info.Id, info.TransactionType)
            Next
        End Sub

        Private Sub AddTemplateDocument(ByVal templateId As Integer) Implements IJobTransaction.AddTemplateDocument
            ' The template is read before the job check. A template with job 0 can be applied to
            ' any transaction, while a template tied to another job raises ArgumentException.
            Dim est As JobEstimateTemplate = JobEstimateTemplate.GetObject(templateId)
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            If est.Job <> 0 AndAlso Job <> est.Job Then Throw New ArgumentException("Template job must be the same as the transaction")
            ' Extended properties, reference and notes are taken from the template only while the
            ' transaction has no lines, and a blank template reference or note never overwrites
            ' the current value.
            If Lines.Count = 0 Then
                Dim ext = TryCast(Me, Core.ExtendedProperties.IExtendedProperty)
                If Not ext Is Nothing Then
                    ext.ExtendedProperties.CopyExtendedProperties(est)
                End If
                If Not String.IsNullOrWhiteSpace(est.Reference) Then Reference = est.Reference
                If Not String.IsNullOrWhiteSpace(est.Notes) Then Notes = est.Notes
            End If
            Try
                Lines.RaiseListChangedEvents = False
                For Each line As JobEstimateTemplateLine In est.Lines
                    DirectCast(Lines, IJobTransactionLineList).AddNew(line.AccountType, False).TemplatePopulateLineData(line, est)
                Next
            Finally
                ' Rules are rechecked in the OnFetch state, and events are restored to the setting
                ' saved before the changes.
                CheckRules(Validation.ValidationRuleState.OnFetch)
                Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub
#End Region

        Public Sub ClearJobDetails() Implements IJobTransaction.ClearJobDetails
            ' Flushes the shared cache, so the next JobDetails read reloads the details for the
            ' current Job.
            DetailInfoCache.GetCache.Flush()
        End Sub

        Public Sub UpdateAllEmptyLocations() Implements IJobTransaction.UpdateAllEmptyLocations
            ' Does nothing unless a header location is set. It only fills IC lines whose location
            ' is still 0.
            If Location > 0 Then
                For Each l As IJobTransactionLine In Lines.Where(Function(o) o.AccountType = JobLineType.IC AndAlso
                                                                         DirectCast(o, IJobTransactionLine).Location = 0)
                    Dim obj As Inventory.Transaction.IProductDetail = TryCast(l, Inventory.Transaction.IProductDetail)
                    If obj IsNot Nothing Then
                        ' A line takes the header location only if its product has a location
                        ' record with that id that allows jobs. For example, with header location
                        ' 3 and product location 3 marked AllowJobs False, the line stays at 0.
                        Dim info As Inventory.ProductLocationDetailInfo = obj.ProductDetails.ProductLocations.FirstOrDefault(Function(o) o.Id = Location)
                        If info IsNot Nothing AndAlso info.AllowJobs Then
                            l.Location = Location
                        End If
                    End If
                Next

            End If
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' A processed, saved transaction is entirely read-only unless AllowWriteAfterProcess
            ' is set.
            If Not IsNew AndAlso IsProcessed AndAlso Not AllowWriteAfterProcess Then Return False
            ' After processing, the date is locked for every type except job estimates, and
            ' estimates are locked only once Accepted or Rejected.
            If IsProcessed AndAlso propertyName.Equals(_TransactionDateProperty.Name) Then
                If TransactionType <> Enumerations.TransactionType.JobEstimate OrElse
                    (TransactionType = Enumerations.TransactionType.JobEstimate AndAlso (JobEstimateStatus = Enumerations.JobEstimateStatus.Accepted OrElse JobEstimateStatus = Enumerations.JobEstimateStatus.Rejected)) Then Return False
            End If
            ' Job is locked once any line exists, so its lines cannot end up under a different
            ' job; ClearNewLines can remove blank lines and make Job writable again.
            If propertyName.Equals(_JobProperty.Name) AndAlso Lines.Count > 0 Then Return False
            ' Project comes from the job details and the estimate status is never writable through
            ' a setter; other properties fall through to the base rules.
            If propertyName.Equals("Project") Then Return False
            If propertyName.Equals(_JobEstimateStatusProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' JobValueUpdated is registered at priority 0 and ValidJob at priority 1, and CSLA
            ' runs lower priority values first; the serial number check on Lines runs at 50.
            ValidationRules.AddRule(Of T)(AddressOf JobValueUpdated, _JobProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf ValidJob, _JobProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidLocation, _LocationProperty)
            ValidationRules.AddRule(Of T)(AddressOf DuplicateSerialNumbersExist, "Lines", 50)
        End Sub

        Private Overloads Shared Function DuplicateSerialNumbersExist(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Runs only when rules are checked in the OnFetch or OnUpdate state; in any other
            ' state it passes.
            If target.RuleState = Validation.ValidationRuleState.OnFetch OrElse target.RuleState = Validation.ValidationRuleState.OnUpdate Then
                Dim description As New System.Text.StringBuilder
                Dim serialLines As New Dictionary(Of Integer, Integer)
                For Each line As IJobTransactionLine In target.Lines
                    Dim trackingLine As Core.Transaction.ITrackingTransactionLine = TryCast(line, Core.Transaction.ITrackingTransactionLine)
                    ' Lines that are not tracking lines, or that have no tracking, are skipped.
                    If trackingLine?.Tracking IsNot Nothing Then
                        For Each sn As Core.Transaction.Tracking.SerialNumberTransactionInfo In trackingLine.Tracking?.SerialNumbers
                            Try
                                serialLines.Add(If(sn.SourceId > 0, sn.SourceId, sn.Id), line.LineNo)
                            Catch ex As System.Exception
                                description.AppendLine(String.Format("Line {0} has a duplicate serial number of {1} on line {2}", line.LineNo, sn.SerialNumber, serialLines.Item(If(sn.SourceId > 0, sn.SourceId, sn.Id))))
                            End Try
                        Next
                    End If
                Next
                ' All duplicates are collected into one description before the rule breaks.
                If description.ToString.Length > 0 Then
                    e.Description = description.ToString
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Not registered in this class. It reads the named property late-bound with CallByName and
        ''' tests the value with RequiredAttribute; the description is set even when the value
        ''' passes.
        ''' </summary>
        Protected Overloads Shared Function IsRequired(ByVal target As IJobTransaction, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim attr As New Validation.RequiredAttribute
            e.Description = attr.ErrorMessage
            Return attr.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        Private Overloads Shared Function JobValueUpdated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Acts only during OnFetch-state checks and never breaks. It fires only when Job is
            ' dirty, which is the case after AddSourceDocument, AddTemplateDocument or CloneAsNew
            ' rechecks the rules.
            If target.RuleState <> Validation.ValidationRuleState.OnFetch Then Return True
            If target.FieldManager.IsFieldDirty(_JobProperty) Then
                If target.JobDetails.CustomerDetails.IsValid Then
                    ' LoadProperty sets the location without any write-permission check, and only
                    ' when the customer details are valid.
                    target.LoadProperty(_LocationProperty, target.JobDetails.CustomerDetails.SalesLocation)
                End If
            End If
            Return True
        End Function

        Private Overloads Shared Function ValidJob(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Breaks with a separate message for invalid details and for an inactive job; IsValid
            ' and IsJobValid both look for this broken rule.
            If Not target.JobDetails.IsValid Then
                e.Description = "The job is invalid"
                Return False
            End If
            If Not target.JobDetails.Active Then
                e.Description = "The job is inactive"
                Return False
            End If
            Return True
        End Function

#Region "Data Access"
        ''' <summary>
        ''' Protected so instances are built through the data-portal methods below or by derived
        ''' classes.
        ''' </summary>
        Protected Sub New()
        End Sub


        Public Shared Overloads Function FetchAndClone(ByVal sourceObject As Core.Transaction.ITransaction, ByVal transactionId As Integer, ByVal jobId As Integer) As JobTransaction(Of T, L, C)
            ' Job is set with LoadProperty, so it is replaced even when lines exist; the clone is
            ' returned, not the fetched instance.
            Dim tran As T = GetObject(sourceObject, transactionId)
            tran.LoadProperty(_JobProperty, jobId)
            Return ObjectCloner.CloneAsNew(tran)
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' The id and the default system date are set before OnCreate, so derived creation code
            ' can rely on them.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            OnCreate()
            MyBase.DataPortal_Create()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of T, Integer))
            ' A plain id is wrapped in the view criteria so both fetch paths share one body.
            DataPortal_Fetch(New Core.Transaction.CalvefenTransactionBase(Of T, L, C).ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Core.Transaction.CalvefenTransactionBase(Of T, L, C).ReadObjectViewCriteria)
            OnFetch(criteria.Value)
            ' In read-object mode the rule checks are skipped; otherwise both object and Lines
            ' rules run in the OnFetch state, including the serial-number check.
            If Not criteria.ReadObjectMode Then
                CheckRules(Validation.ValidationRuleState.OnFetch)
                CheckRules(Validation.ValidationRuleState.OnFetch, _LinesProperty)
            End If
        End Sub

        ''' <summary>
        ''' Insert and update both pass False to OnInsertUpdate, while DoProcess passes True; the
        ''' TransactionScope makes the derived writes commit or roll back together.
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
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Csla.SingleCriteria(Of T, Integer))
            OnDelete(criteria.Value)
        End Sub

#End Region

        ''' <summary>
        ''' These explicit mappings expose the document to callers of ITransactionDocument: the
        ''' account is the job's customer, both type members report this transaction's own type, and
        ''' the reference is TransactionNumber rather than Reference.
        ''' </summary>
        Private ReadOnly Property iTransactionDocument_AccountId As System.Int32 Implements Core.Transaction.ITransactionDocument.AccountId
            Get
                Return JobCustomerId
            End Get
        End Property

        Private ReadOnly Property iTransactionDocument_SourceTransactionType As Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property iTransactionDocument_TransactionId As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property iTransactionDocument_TransactionReference As String Implements Core.Transaction.ITransactionDocument.TransactionReference
            Get
                Return TransactionNumber
            End Get
        End Property

        Private ReadOnly Property iTransactionDocument_TransactionType As Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Protected Overridable Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            ' Turns the loaded copy into a new transaction with a fresh id. Numbering restarts
            ' from the auto-number default text, or empty when numbering is manual; reference and
            ' date are reset, while job, notes and location are kept. The rules are rechecked in
            ' the OnFetch state at the end.
            MarkNew()
            LoadProperty(Of Integer)(_IdProperty, GetNextId)
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If
            LoadProperty(_ReferenceProperty, String.Empty)
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Routes IJobTransaction.TransactionNumber to the base TransactionNumber, so both names
        ''' read and write the same value.
        ''' </summary>
        Private Property JobTransactionNumber As String Implements IJobTransaction.TransactionNumber
            Get
                Return TransactionNumber
            End Get
            Set(value As String)
                TransactionNumber = value
            End Set
        End Property

        Private ReadOnly Property TransactionLines As IJobTransactionLineList Implements IJobTransaction.TransactionLines
            Get
                ' Returns Nothing when the line list type does not implement
                ' IJobTransactionLineList, whereas the fill methods above cast directly and would
                ' throw.
                Return TryCast(Lines, IJobTransactionLineList)
            End Get
        End Property

    End Class

End Namespace
