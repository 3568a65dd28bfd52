Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Validation

Namespace Common.Transaction

  <Serializable()>
  Public Class TransactionLineCorrection
    Inherits CalvefenBusinessBase(Of TransactionLineCorrection)
    Implements IExtendedProperty
    Implements IJobDetail

#Region "Constructor"

    ''' <summary>
    ''' The constructor is private, so outside code gets instances through GetObject, where the CSLA
    ''' child data portal builds the object and runs Child_Fetch.
    ''' </summary>
    Private Sub New()
      ' require use of factory method 
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region "Properties"

#Region "Properties - BO"

    ''' <summary>
    ''' Holds the TransactionLineId column. It is passed to the update procedure and is the key used
    ''' to load the line's extended properties.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.Id, "Id")
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return ReadProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Loaded only for cashbook lines in Child_Fetch; for every other transaction type it keeps its
    ''' default of 0. The cashbook analysis-code checks test it for a value above 0.
    ''' </summary>
    Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.AccountId, "Account")
    Public ReadOnly Property AccountId() As Integer
      Get
        Return ReadProperty(_AccountIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.LineNo, "Line No")
    Public ReadOnly Property LineNo() As Integer
      Get
        Return ReadProperty(_LineNoProperty)
      End Get
    End Property

    ''' <summary>
    ''' Set from the type argument of Child_Fetch rather than from the reader, and used by most
    ''' branches of CanWriteProperty, IsVisibleProperty and the validation rules.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(y) y.TransactionType, "Transaction Type")
    Public ReadOnly Property TransactionType() As TransactionType
      Get
        Return ReadProperty(_TransactionTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Editable except on stock transfers and bank reconciliations. After a change it is checked by
    ''' DescriptionRequired and by DescriptionStringLength, whose limit depends on the transaction
    ''' type.
    ''' </summary>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(y) y.Description, "Description")
    Public Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The StringLength attribute below caps Reference at 25 characters. Whether it can be written
    ''' depends on the transaction type and, for job cost and service action lines, on
    ''' AllowReferenceModification.
    ''' </summary>
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(y) y.Reference, "Reference")
    <StringLength(25)>
    Public Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' User edits go through SetProperty, so authorization and rules apply. SetAnalysisCode writes
    ''' the same field without them.
    ''' </summary>
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.AnalysisCode)
    Public Property AnalysisCode() As Integer
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded from the same column as AnalysisCode at fetch and never changed by this class, so it
    ''' keeps the posted value while AnalysisCode is edited. The values on sibling lines decide
    ''' whether per-line analysis codes are editable or required.
    ''' </summary>
    Private Shared ReadOnly _OriginalAnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.OriginalAnalysisCode)
    Friend ReadOnly Property OriginalAnalysisCode() As Integer
      Get
        Return GetProperty(_OriginalAnalysisCodeProperty)
      End Get
    End Property
    ''' <summary>
    ''' User edits go through SetProperty. SetSalesRepresentative writes the same field without
    ''' authorization or rule checks.
    ''' </summary>
    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.SalesRepresentative, "Sales Representative")
    Public Property SalesRepresentative() As Integer
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SalesRepresentativeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded from the same column as SalesRepresentative and left untouched afterwards, so it
    ''' keeps the posted value. The rules inspect it across all sibling lines.
    ''' </summary>
    Private Shared ReadOnly _OriginalSalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.OriginalSalesRepresentative)
    Friend ReadOnly Property OriginalSalesRepresentative() As Integer
      Get
        Return GetProperty(_OriginalSalesRepresentativeProperty)
      End Get
    End Property

    ''' <summary>
    ''' A change here triggers CostCategoryChanged, which reloads CostCategoryDetails and
    ''' recalculates Charge before the cost-category checks run.
    ''' </summary>
    Private Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.CostCategory, "Cost Category")
    Public Property CostCategory() As Integer
      Get
        Return GetProperty(_CostCategoryProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCategoryProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.CostCentre, "Cost Centre")
    Public Property CostCentre() As Integer
      Get
        Return GetProperty(_CostCentreProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCentreProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.Stage, "Stage")
    Public Property Stage() As Integer
      Get
        Return GetProperty(_StageProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_StageProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Read-only posted base amount. CostCategoryChanged feeds it into the charge recalculation,
    ''' sign-flipped for purchase credits and returns.
    ''' </summary>
    Private Shared ReadOnly _BaseAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(y) y.BaseAmount)
    Public ReadOnly Property BaseAmount() As Decimal
      Get
        Return GetProperty(_BaseAmountProperty)
      End Get
    End Property

    Private Shared ReadOnly _ForeignAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(y) y.ForeignAmount)
    Public ReadOnly Property ForeignAmount() As Decimal
      Get
        Return ReadProperty(_ForeignAmountProperty)
      End Get
    End Property

    ''' <summary>
    ''' Its sign must agree with Quantity, as ValidChargeAmount checks. CostCategoryChanged
    ''' overwrites it when the category changes.
    ''' </summary>
    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Charge)
    Public Property Charge() As Decimal
      Get
        Return GetProperty(_ChargeProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ChargeProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Notes)
    Public Property Notes() As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_NotesProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded at the end of Child_Fetch, keyed by type name and line Id. Saved as a child in
    ''' Child_Update after the line itself is written.
    ''' </summary>
    Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(y) y.ExtendedProperties, "Extended Properties")
    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
      Get
        Return GetProperty(_ExtendedPropertiesProperty)
      End Get
    End Property

    Private Shared ReadOnly _ParentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(y) y.ParentID)
    Private ReadOnly Property ParentID() As Integer Implements IExtendedProperty.ParentID
      Get
        Return ReadProperty(_ParentIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Private and read-only. It sets the expected sign of Charge and is the divisor for the
    ''' per-unit charge passed to the recalculation.
    ''' </summary>
    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(y) y.Quantity, "Quantity")
    Private ReadOnly Property Quantity() As Decimal
      Get
        Return ReadProperty(_QuantityProperty)
      End Get
    End Property

    ''' <summary>
    ''' Left as Nothing when the JobId column is DBNull, and JobDetails depends on it.
    ''' </summary>
    Private Shared ReadOnly _JobIDProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(y) y.JobId, "JobId")
    Private ReadOnly Property JobId() As Integer?
      Get
        Return ReadProperty(_JobIDProperty)
      End Get
    End Property

    ''' <summary>
    ''' Looks up the cache on every read instead of storing the object. A Nothing result is how the
    ''' rest of the class tells that a line is not posted to a job.
    ''' </summary>
    Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobDetail.JobDetails
      Get
        If Me.JobId.HasValue Then
          Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Me.JobId.Value)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' Loaded only when the reader has a ServiceRequestId column; otherwise it stays Nothing.
    ''' </summary>
    Private Shared ReadOnly _ServiceRequestIDProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(y) y.ServiceRequestID, "ServiceRequestId")
    Private ReadOnly Property ServiceRequestID() As Integer?
      Get
        Return ReadProperty(_ServiceRequestIDProperty)
      End Get
    End Property

    ''' <summary>
    ''' Looked up from the cache on each read. A non-Nothing result makes Child_Update send the
    ''' service request id and its update flag.
    ''' </summary>
    Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo
      Get
        If Me.ServiceRequestID.HasValue Then
          Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Me.ServiceRequestID.Value)
        Else
          Return Nothing
        End If
      End Get
    End Property

    Private Shared ReadOnly _LabourRateIDProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(y) y.LabourRateID, "Labour Rate")
    Private ReadOnly Property LabourRateID() As Integer?
      Get
        Return ReadProperty(_LabourRateIDProperty)
      End Get
    End Property

    ''' <summary>
    ''' A Nothing result means no labour rate, which CanWriteProperty treats as leaving the charge
    ''' editable. Otherwise the rate's ChargeVariable flag decides.
    ''' </summary>
    Private ReadOnly Property LabourRateDetails() As LabourRateDetailInfo
      Get
        If Me.LabourRateID.HasValue Then
          Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(Me.LabourRateID.Value)
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' Loaded at fetch only for job lines and reloaded by CostCategoryChanged. It is the category
    ''' passed to CalculateChargeAmount, and its name is the one IsVisibleProperty matches for
    ''' cashbook lines.
    ''' </summary>
    Protected Shared ReadOnly _CostCategoryDetailsProperty As PropertyInfo(Of CostCategoryDetailInfo) = RegisterProperty(Of CostCategoryDetailInfo)(Function(y) y.CostCategoryDetails)
    Private ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
      Get
        Return GetProperty(_CostCategoryDetailsProperty)
      End Get
    End Property


    ''' <summary>
    ''' Set only when the line has a job and JobLineTypeId is not DBNull; otherwise Nothing. It
    ''' drives AllowedBaseCostCategories.
    ''' </summary>
    Protected Shared ReadOnly _JobAccountLineTypeProperty As PropertyInfo(Of JobLineType?) = RegisterProperty(Of JobLineType?)(Function(y) y.JobAccountLineType)
    Private ReadOnly Property JobAccountLineType() As JobLineType?
      Get
        Return GetProperty(_JobAccountLineTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Read from the reader only when JobId is present, so lines without a job keep False.
    ''' </summary>
    Protected Shared ReadOnly _AllowJobModificationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(y) y.AllowJobModification)
    Private ReadOnly Property AllowJobModification() As Boolean
      Get
        Return GetProperty(_AllowJobModificationProperty)
      End Get
    End Property

    ''' <summary>
    ''' Read only when the reader has the column; otherwise False.
    ''' </summary>
    Protected Shared ReadOnly _AllowServiceModificationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(y) y.AllowServiceModification)
    Private ReadOnly Property AllowServiceModification() As Boolean
      Get
        Return GetProperty(_AllowServiceModificationProperty)
      End Get
    End Property

    ''' <summary>
    ''' Read only when the reader has the column; otherwise False. It gates Reference editing on job
    ''' cost and service action lines.
    ''' </summary>
    Protected Shared ReadOnly _AllowReferenceModificationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(y) y.AllowReferenceModification)
    Private ReadOnly Property AllowReferenceModification() As Boolean
      Get
        Return GetProperty(_AllowReferenceModificationProperty)
      End Get
    End Property

    Protected Shared ReadOnly _LineTypeProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(y) y.LineType)
    Private ReadOnly Property LineType() As Integer?
      Get
        Return ReadProperty(_LineTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Maps the job line type to the base cost categories ValidCostCategory accepts. For example,
    ''' an LB line accepts only Labour, and an IC line only Materials. Any other type accepts
    ''' Equipment, Purchases and Subcontractor, and a Nothing type gives an empty list, so every
    ''' category is rejected.
    ''' </summary>
    Public ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of Enumerations.BaseCostCategory)
      Get
        If Me.JobAccountLineType Is Nothing Then
          Return New List(Of BaseCostCategory)
        Else
          Select Case Me.JobAccountLineType
            Case JobLineType.LB
              Return New List(Of BaseCostCategory)({Enumerations.BaseCostCategory.Labour})
            Case JobLineType.IC
              Return New List(Of BaseCostCategory)({Enumerations.BaseCostCategory.Materials})
            Case Else
              Return New List(Of BaseCostCategory)({Enumerations.BaseCostCategory.Equipment, Enumerations.BaseCostCategory.Purchases, Enumerations.BaseCostCategory.Subcontractor})
          End Select
        End If
      End Get
    End Property

    ''' <summary>
    ''' Reaches the header correction through the parent list. It is Nothing for a line that is not
    ''' attached to a list.
    ''' </summary>
    Private ReadOnly Property RootParent() As TransactionCorrection
      Get
        ' A detached line has no parent list to ask.
        If Me.Parent Is Nothing Then Return Nothing
        Return CType(Me.Parent, TransactionLineCorrectionList).RootParent
      End Get
    End Property

#End Region

#Region "Properties - Internal"

    ''' <summary>
    ''' LoadProperty skips authorization and rules, so MarkDirty is needed for the new value to
    ''' count as a change and reach Child_Update.
    ''' </summary>
    Friend Sub SetAnalysisCode(ByVal value As Integer)
      LoadProperty(_AnalysisCodeProperty, value)
      MarkDirty()
    End Sub

    ''' <summary>
    ''' Same pattern as SetAnalysisCode: the value is loaded without rules and the line is marked
    ''' dirty so it gets saved.
    ''' </summary>
    Friend Sub SetSalesRepresentative(ByVal value As Integer)
      LoadProperty(_SalesRepresentativeProperty, value)
      MarkDirty()
    End Sub

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Decides whether a property should be shown. It applies a few display-only cases first and
    ''' otherwise falls back to CanWriteProperty, so anything writable is also visible.
    ''' </summary>
    Public Function IsVisibleProperty(ByVal propertyName As String) As Boolean
      ' On bank reconciliation lines, Description and Reference are always shown, even though
      ' CanWriteProperty refuses Description for them.
      If Me.TransactionType = TransactionType.BankReconciliation Then
        'Cant' change any of bank rec line properties after adjustment is determined
        If propertyName.Equals(_DescriptionProperty.Name) _
          OrElse propertyName.Equals(_ReferenceProperty.Name) Then
          Return True
        End If
      End If

      ' Charge is shown whenever either modification flag is set, even if CanWriteProperty would
      ' refuse the edit for a missing job or a fixed labour rate.
      If propertyName.Equals(_ChargeProperty.Name) Then
        Return Me.AllowJobModification OrElse Me.AllowServiceModification

      ElseIf propertyName.Equals(_ReferenceProperty.Name) Then
        ' Reference is shown when any line of the same correction already carries a non-blank
        ' reference.
        Return (Me.RootParent.Lines.Any(Function(o) Not String.IsNullOrWhiteSpace(o.Reference)))

      ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse _
             propertyName.Equals(_StageProperty.Name) Then
        ' Cost centre and stage are shown for any job line, whether or not they can be edited.
        Return Not Me.JobDetails Is Nothing

      ElseIf Me.TransactionType = TransactionType.Cashbook AndAlso propertyName.Equals(_AnalysisCodeProperty.Name) Then
        ' When cashbook analysis is not entered per line, the column is shown only if some sibling
        ' was posted with a non-zero analysis code.
        If Defaults.CB.AnalysisCodeLevel <> TransactionLevelMethod.ByLine Then
          Return Me.RootParent.Lines.Any(Function(o) o.OriginalAnalysisCode <> 0)
        Else
          Return True
        End If

      ElseIf Me.TransactionType = TransactionType.Cashbook AndAlso propertyName.Equals(_CostCategoryDetailsProperty.Name) Then
        ' Cashbook cost-category details are shown when any sibling allows job modification.
        Return Me.RootParent.Lines.Any(Function(o) o.AllowJobModification)
      End If

      Return CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Decides editability property by property, combining the line's job, service and labour-rate
    ''' state, the transaction type, company defaults and the header. Unlisted properties go to the
    ''' base implementation.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' IIf evaluates both arguments, so CanEdit is always read, but its value matters only for
      ' stock transfers; all other types pass True. Job pre-invoices and costed invoices never
      ' allow cost category edits.
      If propertyName.Equals(_CostCategoryProperty.Name) Then
        Return Me.AllowJobModification AndAlso Not Me.JobDetails Is Nothing AndAlso _
               Not Me.TransactionType = TransactionType.JobPreInvoice AndAlso Not Me.TransactionType = TransactionType.JobCostedInvoice AndAlso _
               CBool(IIf(Me.TransactionType = TransactionType.StockTransfer, CalvefenTransactionBase(Of JobCost, JobCostLineList, JobCostLine).CanEdit, True))

      ElseIf propertyName.Equals(_ChargeProperty.Name) Then
        ' With neither modification flag set, the charge is fixed.
        If Not Me.AllowJobModification AndAlso Not Me.AllowServiceModification Then

          Return False
        Else
          ' When both flags are set, the job conditions decide and the service branch is not
          ' consulted. Either way, a labour rate that is not ChargeVariable locks the charge.
          If Me.AllowJobModification Then
            Return Me.AllowJobModification AndAlso Not Me.JobDetails Is Nothing AndAlso _
                   Not Me.TransactionType = TransactionType.JobPreInvoice AndAlso Not Me.TransactionType = TransactionType.JobCostedInvoice AndAlso _
                   (Me.LabourRateDetails Is Nothing OrElse Me.LabourRateDetails.ChargeVariable) AndAlso _
                   CBool(IIf(Me.TransactionType = TransactionType.StockTransfer, CalvefenTransactionBase(Of JobCost, JobCostLineList, JobCostLine).CanEdit, True))
          Else
            Return Me.AllowServiceModification AndAlso Not Me.ServiceRequestDetails Is Nothing AndAlso _
                   (Me.LabourRateDetails Is Nothing OrElse Me.LabourRateDetails.ChargeVariable)
          End If

        End If

      ElseIf propertyName.Equals(_CostCentreProperty.Name) Then
        ' For example, a job posted by cost centre refuses the edit even if it has cost centres,
        ' and a job with no cost centres refuses it under any posting method.
        Return Me.AllowJobModification AndAlso Not Me.JobDetails Is Nothing AndAlso _
               Me.JobDetails.PostingMethod <> JobPostByMethod.CostCentre AndAlso Me.JobDetails.CostCentres.Any AndAlso _
               CBool(IIf(Me.TransactionType = TransactionType.StockTransfer, CalvefenTransactionBase(Of JobCost, JobCostLineList, JobCostLine).CanEdit, True))

      ElseIf propertyName.Equals(_StageProperty.Name) Then
        ' Same shape as the cost centre check, using the job's stages and the Stage posting
        ' method.
        Return Me.AllowJobModification AndAlso Not Me.JobDetails Is Nothing AndAlso _
               Me.JobDetails.PostingMethod <> JobPostByMethod.Stage AndAlso Me.JobDetails.Stages.Any AndAlso _
               CBool(IIf(Me.TransactionType = TransactionType.StockTransfer, CalvefenTransactionBase(Of JobCost, JobCostLineList, JobCostLine).CanEdit, True))

      ElseIf propertyName.Equals(_SalesRepresentativeProperty.Name) Then
        ' When the header shows this property, the line refuses it, so the value is edited in one
        ' place only.
        If Me.RootParent.IsVisibleProperty(propertyName) Then
          'By header, column is not visible, so cannot edit, its pointless to even display the column
          Return False

        ElseIf Me.TransactionType = TransactionType.SalesInvoice OrElse Me.TransactionType = TransactionType.SalesCredit OrElse _
               Me.TransactionType = TransactionType.SalesOrder OrElse Me.TransactionType = TransactionType.SalesDelivery OrElse Me.TransactionType = TransactionType.SalesReturn Then
          ' The header representative must be 0. When company defaults do not say ByLine, at least
          ' one sibling must have been posted with a representative.
          Return Me.RootParent.SalesRepresentative = 0 AndAlso _
                  If(Defaults.DR.SalesRepLevel <> TransactionLevelMethod.ByLine, _
                      (From o In Me.RootParent.Lines Where o.OriginalSalesRepresentative <> 0).Any, _
                      True)

        ElseIf Me.TransactionType = TransactionType.JobCostedInvoice OrElse Me.TransactionType = TransactionType.JobCredit OrElse Me.TransactionType = TransactionType.JobPreInvoice Then
          Return Me.RootParent.SalesRepresentative = 0 AndAlso _
                  If(Defaults.JC.SalesRepLevel <> TransactionLevelMethod.ByLine, _
                      (From o In Me.RootParent.Lines Where o.OriginalSalesRepresentative <> 0).Any, _
                      True)

        ElseIf Me.TransactionType = TransactionType.CustomerJournal Then
          ' Customer journals skip the header representative test and use only the journal level
          ' default and the siblings' original values.
          Return If(Defaults.DR.JournalSalesRepLevel <> TransactionLevelMethod.ByLine, _
                      (From o In Me.RootParent.Lines Where o.OriginalSalesRepresentative <> 0).Any, _
                      True)

        Else
          Return False
        End If


      ElseIf propertyName.Equals(_AnalysisCodeProperty.Name) Then
        ' Same header-first check as the sales representative branch.
        If Me.RootParent.IsVisibleProperty(propertyName) Then
          'By header, column is not visible, so cannot edit, its pointless to even display the column
          Return False

        ElseIf Me.TransactionType = TransactionType.SalesInvoice OrElse Me.TransactionType = TransactionType.SalesCredit OrElse _
          Me.TransactionType = TransactionType.SalesOrder OrElse Me.TransactionType = TransactionType.SalesDelivery OrElse Me.TransactionType = TransactionType.SalesReturn Then
          ' For example, with a level other than ByLine, lines posted with codes 0 and 7 and a
          ' header code of 0 give True; if every original code is 0, or the header code is 12, the
          ' result is False. With ByLine the result is always True.
          Return If(Defaults.DR.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any AndAlso _
                      (Me.RootParent Is Nothing OrElse Me.RootParent.AnalysisCode = 0), _
                      True)

        ElseIf Me.TransactionType = TransactionType.JobCostedInvoice OrElse Me.TransactionType = TransactionType.JobCredit OrElse Me.TransactionType = TransactionType.JobPreInvoice Then
          Return If(Defaults.JC.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any AndAlso _
                      (Me.RootParent Is Nothing OrElse Me.RootParent.AnalysisCode = 0), _
                      True)

        ElseIf Me.TransactionType = TransactionType.PurchaseInvoice OrElse Me.TransactionType = TransactionType.PurchaseCredit OrElse _
          Me.TransactionType = TransactionType.PurchaseOrder OrElse Me.TransactionType = TransactionType.PurchaseDelivery OrElse Me.TransactionType = TransactionType.PurchaseReturn Then
          Return If(Defaults.CR.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any AndAlso _
                      (Me.RootParent Is Nothing OrElse Me.RootParent.AnalysisCode = 0), _
                      True)

        ElseIf Me.TransactionType = TransactionType.FixedAssetJournal Then
          Return If(Defaults.FA.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any AndAlso _
                      (Me.RootParent Is Nothing OrElse Me.RootParent.AnalysisCode = 0), _
                      True)

        ElseIf Me.TransactionType = TransactionType.DepreciationRun Then
          Return If(Defaults.FA.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any AndAlso _
                      (Me.RootParent Is Nothing OrElse Me.RootParent.AnalysisCode = 0), _
                      True)

        ElseIf Me.TransactionType = TransactionType.CustomerJournal Then
          ' The journal branches below do not test the header analysis code, only the level
          ' default and the siblings' original codes.
          Return If(Defaults.DR.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any, _
                      True)

        ElseIf Me.TransactionType = TransactionType.SupplierJournal Then
          Return If(Defaults.CR.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any, _
                     True)

        ElseIf Me.TransactionType = TransactionType.Journal Then
          Return If(Defaults.GL.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any, _
                     True)

        ElseIf Me.TransactionType = TransactionType.JobJournal Then
          ' Job journal lines never allow analysis code edits here.
          Return False

        ElseIf Me.TransactionType = TransactionType.Cashbook Then
          ' A cashbook line with AccountId 0 or less is refused outright. With an account, the
          ' per-line test matches the other journal branches.
          Return If(Me.AccountId > 0, If(Defaults.CB.AnalysisCodeLevel <> TransactionLevelMethod.ByLine, _
                     (From o In Me.RootParent.Lines Where o.OriginalAnalysisCode <> 0).Any, _
                     True), False)
        Else
          Return False
        End If

      ElseIf propertyName.Equals(_DescriptionProperty.Name) Then
        ' Stock transfers and bank reconciliations keep their posted description.
        Return Me.TransactionType <> TransactionType.StockTransfer AndAlso Me.TransactionType <> TransactionType.BankReconciliation

      ElseIf propertyName.Equals(_ReferenceProperty.Name) Then
        ' Reference is editable on the listed journal, timesheet, job journal, cashbook and
        ' service journal types. Job cost and service action lines also need
        ' AllowReferenceModification.
        Return Me.TransactionType = TransactionType.Journal _
                OrElse Me.TransactionType = TransactionType.CustomerJournal _
                OrElse Me.TransactionType = TransactionType.SupplierJournal _
                OrElse (Me.TransactionType = TransactionType.JobCost AndAlso Me.AllowReferenceModification) _
                OrElse (Me.TransactionType = TransactionType.Timesheet) OrElse (Me.TransactionType = TransactionType.JobJournal) OrElse (Me.TransactionType = TransactionType.Cashbook) OrElse (Me.TransactionType = TransactionType.FixedAssetJournal) _
                OrElse (Me.TransactionType = TransactionType.ServiceAction AndAlso Me.AllowReferenceModification) OrElse (Me.TransactionType = TransactionType.ServiceJournal)

      ElseIf propertyName.Equals(_NotesProperty.Name) Then
        ' Notes are editable on every type except cashbook.
        Return Me.TransactionType <> TransactionType.Cashbook

      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If

    End Function


#End Region

#Region "Business rules"

    ''' <summary>
    ''' Required rules use the default severity, while validity, change and description checks are
    ''' registered as warnings or information. The two required rules are added first for their
    ''' properties.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidSalesRepresentative, _SalesRepresentativeProperty, RuleSeverity.Warning)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidAnalysisCode, _AnalysisCodeProperty, RuleSeverity.Warning)

      ' CostCategoryChanged always returns True and is registered for its side effects: it reloads
      ' details and recalculates Charge.
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf CostCategoryChanged, _CostCategoryProperty, RuleSeverity.Warning)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidChargeAmount, _ChargeProperty, RuleSeverity.Warning)

      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidCostCategory, _CostCategoryProperty, RuleSeverity.Warning)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidCostCentre, _CostCentreProperty, RuleSeverity.Warning)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf ValidStage, _StageProperty, RuleSeverity.Warning)

      ' A missing description is reported only as information.
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf DescriptionRequired, _DescriptionProperty, RuleSeverity.Information)
      ValidationRules.AddRule(Of TransactionLineCorrection)(AddressOf DescriptionStringLength, _DescriptionProperty, RuleSeverity.Warning)

    End Sub

    ''' <summary>
    ''' The charge must share the sign of the quantity, with zero treated as positive. For example,
    ''' quantity -2 with charge -10 passes, quantity -2 with charge 0 fails, and quantity 3 with
    ''' charge 0 passes.
    ''' </summary>
    Private Shared Function ValidChargeAmount(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      ' The message is set before the test so that it names the sign the quantity requires.
      e.Description = $"Charge value is not valid it should be {(If(target.Quantity < 0, "negative", "positive"))}"
      Return (target.Quantity < 0 AndAlso Not target.Charge >= 0) _
              OrElse (target.Quantity >= 0 AndAlso Not target.Charge < 0)
    End Function

    ''' <summary>
    ''' Runs only on a real change. It refreshes the category details, then recalculates Charge if
    ''' the category field is dirty.
    ''' </summary>
    Private Shared Function CostCategoryChanged(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
      ' Reloaded before the dirty check, so the details follow the current category even when the
      ' charge is not recalculated.
      target.LoadProperty(_CostCategoryDetailsProperty, CostCategoryDetailInfo.GetObject(target.CostCategory))

      If target.FieldManager.IsFieldDirty(_CostCategoryProperty) Then
        Dim itm As IProductDetail = TryCast(target, IProductDetail)
        Dim pd As ProductDetailInfo = Nothing

        If Not itm Is Nothing Then pd = itm.ProductDetails
        ' BypassPropertyChecks lets Charge be assigned without the authorization and rule checks
        ' SetProperty would run, which is why the charge rules are re-run explicitly below.
        Using target.BypassPropertyChecks
          'Recalculate charge amount with new cost category
          Dim multiplier = If(target.TransactionType = TransactionType.PurchaseCredit OrElse target.TransactionType = TransactionType.PurchaseReturn, -1, 1)

          ' The charge is recomputed from the new category, the job, the labour rate, the company
          ' currency, and the header transaction date (or the system date when it is unset). The
          ' current charge per unit of quantity and the base amount are passed with the purchase
          ' credit/return sign applied.
          target.Charge = JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails, target.JobDetails, target.LabourRateDetails, _
                                                            UserDefaultManager.GetManager.CM.Currency, target.RootParent.TransactionDate.GetValueOrDefault(UserDefaultManager.GetManager.CM.SystemDate), 1, multiplier * target.Charge.SafeDivide(target.Quantity), _
                                                          multiplier * target.BaseAmount, pd, 1)

          ' Cashbook charges are kept non-negative whatever sign the calculation returns.
          If target.TransactionType = TransactionType.Cashbook Then
            target.Charge = Math.Abs(target.Charge)
          End If

          ' Re-validates the new charge, since the assignment above ran with checks bypassed.
          target.CheckRules(_ChargeProperty)
        End Using
      End If

      Return True
    End Function

    ''' <summary>
    ''' Passes unless the property just changed, then delegates to the customer, supplier,
    ''' fixed-asset or account analysis-code check according to the transaction type.
    ''' </summary>
    Private Shared Function ValidAnalysisCode(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

      If target.TransactionType = TransactionType.SalesInvoice OrElse target.TransactionType = TransactionType.SalesCredit OrElse _
         target.TransactionType = TransactionType.SalesDelivery OrElse target.TransactionType = TransactionType.SalesOrder OrElse target.TransactionType = TransactionType.SalesReturn OrElse _
         target.TransactionType = TransactionType.CustomerJournal OrElse _
         target.TransactionType = TransactionType.JobPreInvoice OrElse target.TransactionType = TransactionType.JobCostedInvoice OrElse target.TransactionType = TransactionType.JobCredit Then

        Return CommonRules.ValidCustomerAnalysisCode(target, e)

      ElseIf target.TransactionType = TransactionType.PurchaseInvoice OrElse target.TransactionType = TransactionType.PurchaseCredit OrElse _
    target.TransactionType = TransactionType.PurchaseDelivery OrElse target.TransactionType = TransactionType.PurchaseOrder OrElse target.TransactionType = TransactionType.PurchaseReturn OrElse _
         target.TransactionType = TransactionType.SupplierJournal Then

        Return CommonRules.ValidSupplierAnalysisCode(target, e)

      ElseIf target.TransactionType = TransactionType.FixedAssetJournal OrElse target.TransactionType = TransactionType.DepreciationRun Then

        Return CommonRules.ValidFixedAssetAnalysisCode(target, e)

      ElseIf target.TransactionType = TransactionType.Journal OrElse (target.TransactionType = TransactionType.Cashbook AndAlso target.AccountId > 0 AndAlso target.AnalysisCode <> target.OriginalAnalysisCode) Then

        Return CommonRules.ValidAccountAnalysisCode(target, e)

      Else
        Return True
      End If

    End Function

    ''' <summary>
    ''' Only sales invoices and credits are checked; every other type passes.
    ''' </summary>
    Private Shared Function ValidSalesRepresentative(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

      If target.TransactionType = TransactionType.SalesInvoice OrElse target.TransactionType = TransactionType.SalesCredit Then
        Return CommonRules.ValidSalesRepresentative(target, e)
      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' Applies only to job lines after a change. A zero cost centre fails when the job has any
    ''' unblocked cost centre or posts by cost centre; a non-zero one must belong to the job and not
    ''' be blocked.
    ''' </summary>
    Private Shared Function ValidCostCentre(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.JobDetails Is Nothing OrElse target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

      ' For example, a job whose only cost centres are blocked and that posts by another method
      ' accepts 0.
      If target.CostCentre = 0 AndAlso (target.JobDetails.CostCentres.Where(Function(obj) obj.Blocked = False).Count > 0 OrElse target.JobDetails.PostingMethod = JobPostByMethod.CostCentre) Then
        e.Description = "A cost centre is required"
        Return False
      End If

      If target.CostCentre <> 0 Then
        ' Looks the id up among the job's own cost centres, so an id from another job is reported
        ' as unusable.
        Dim cc = target.JobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre)
        If cc Is Nothing Then
          e.Description = "This cost centre cannot be used with this job"
          Return False
        End If

        If cc.Blocked Then
          e.Description = "This cost centre is blocked"
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Mirrors ValidCostCentre for stages: zero is refused when unblocked stages exist or the job
    ''' posts by stage, and a chosen stage must belong to the job and not be blocked.
    ''' </summary>
    Private Shared Function ValidStage(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.JobDetails Is Nothing OrElse target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

      If target.Stage = 0 AndAlso (target.JobDetails.Stages.Where(Function(obj) obj.Blocked = False).Count > 0 OrElse target.JobDetails.PostingMethod = JobPostByMethod.Stage) Then
        e.Description = "A stage is required"
        Return False
      End If

      If target.Stage <> 0 Then
        Dim st = target.JobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage)
        If st Is Nothing Then
          e.Description = "This stage cannot be used with this job"
          Return False
        End If

        If st.Blocked Then
          e.Description = "This stage is blocked"
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Applies only to job lines after a change. The shared cost-category check runs first, then
    ''' the category's base category must be in AllowedBaseCostCategories.
    ''' </summary>
    Private Shared Function ValidCostCategory(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.JobDetails Is Nothing OrElse target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

      If Not CommonRules.ValidCostCategory(target, e) Then Return False
      Dim catInfo = CostCategoryDetailInfo.GetObject(target.CostCategory)

      ' For example, a Materials category on an LB line gives "The Materials base category is not
      ' allowed on this line".
      e.Description = $"The {System.Enum.GetName(GetType(BaseCostCategory), catInfo.BaseCategory)} base category is not allowed on this line"

      Return target.AllowedBaseCostCategories.Contains(catInfo.BaseCategory)
    End Function

    ''' <summary>
    ''' Checked only after a change, when the field is dirty and writable. The limit is 50
    ''' characters for depreciation runs and 100 otherwise, so a 60-character description fails only
    ''' on a depreciation run.
    ''' </summary>
    Private Shared Function DescriptionStringLength(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged AndAlso target.FieldManager.IsFieldDirty(_DescriptionProperty) AndAlso
        target.CanWriteProperty(e.PropertyName) Then

        Dim max As Integer

        Select Case target.TransactionType
          Case TransactionType.DepreciationRun
            max = 50
          Case Else
            max = 100
        End Select

        ' The attribute is created at run time because the limit depends on the transaction type.
        Dim rule As New StringLengthAttribute(max)
        e.Description = String.Format("The field Description must be a string with a maximum length of {0}.", max)

        Return rule.IsValid(target.Description)

      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' Runs only after a change to a dirty description. A blank or whitespace value fails except on
    ''' stock transfers.
    ''' </summary>
    Private Shared Function DescriptionRequired(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged OrElse Not target.FieldManager.IsFieldDirty(_DescriptionProperty) Then
        Return True

      ElseIf String.IsNullOrWhiteSpace(target.Description) AndAlso Not target.TransactionType = TransactionType.StockTransfer Then
        e.Description = "A Description is required"
        Return False

      Else
        Return True

      End If
    End Function

    ''' <summary>
    ''' Applies only when the code just changed, the field is dirty, and some sibling has an account
    ''' but was posted without an analysis code.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged AndAlso target.FieldManager.IsFieldDirty(_AnalysisCodeProperty) AndAlso _
        (From o In target.RootParent.Lines Where o.OriginalAnalysisCode = 0 AndAlso o.AccountId > 0).Any Then

        e.Description = "An analysis code is required"

        If target.TransactionType = TransactionType.SalesInvoice OrElse target.TransactionType = TransactionType.SalesCredit OrElse _
           target.TransactionType = TransactionType.SalesDelivery OrElse target.TransactionType = TransactionType.SalesReturn Then

          ' Each branch fails only when the relevant level is ByLine, forcing is on, and the code
          ' is 0. For example, ByLine with ForceAnalysisCode and code 0 fails, while the same
          ' settings with code 5 pass.
          Return target.Defaults.DR.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                  Not target.Defaults.DR.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.JobCostedInvoice OrElse target.TransactionType = TransactionType.JobCredit OrElse _
            target.TransactionType = TransactionType.JobPreInvoice Then

          Return target.Defaults.JC.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.JC.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.PurchaseInvoice OrElse target.TransactionType = TransactionType.PurchaseCredit OrElse _
           target.TransactionType = TransactionType.PurchaseDelivery OrElse target.TransactionType = TransactionType.PurchaseReturn Then

          Return target.Defaults.CR.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.CR.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.DepreciationRun Then
          Return target.Defaults.FA.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.FA.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.Journal Then
          Return target.Defaults.GL.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.GL.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.FixedAssetJournal Then
          Return target.Defaults.FA.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.FA.ForceJournalAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.CustomerJournal Then
          Return target.Defaults.DR.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.DR.ForceJournalAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.SupplierJournal Then
          Return target.Defaults.CR.JournalAnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.CR.ForceJournalAnalysisCode OrElse target.AnalysisCode <> 0

        ElseIf target.TransactionType = TransactionType.JobJournal Then
          Return True

        ElseIf target.TransactionType = TransactionType.Cashbook Then
          ' Cashbook lines without an account always pass.
          Return target.AccountId <= 0 OrElse target.Defaults.CB.AnalysisCodeLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.CB.ForceAnalysisCode OrElse target.AnalysisCode <> 0

        Else
          Return True
        End If
      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' Applies only after a dirty change, when the header's original representative is 0 or less
    ''' and some sibling was posted without one. Each branch then fails only for ByLine, forced
    ''' entry and a representative of 0.
    ''' </summary>
    Private Shared Function SalesRepresentativeRequired(ByVal target As TransactionLineCorrection, ByVal e As RuleArgs) As Boolean
      If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged AndAlso target.FieldManager.IsFieldDirty(_SalesRepresentativeProperty) AndAlso _
        target.RootParent.OriginalSalesRepresentative <= 0 AndAlso _
        (From o In target.RootParent.Lines Where o.OriginalSalesRepresentative = 0).Any Then

        e.Description = "A sales representative is required"

        If target.TransactionType = TransactionType.SalesInvoice OrElse target.TransactionType = TransactionType.SalesCredit OrElse _
           target.TransactionType = TransactionType.SalesDelivery OrElse target.TransactionType = TransactionType.SalesReturn Then

          Return target.Defaults.DR.SalesRepLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.DR.ForceSalesRep OrElse target.SalesRepresentative <> 0

        ElseIf target.TransactionType = TransactionType.JobCostedInvoice OrElse target.TransactionType = TransactionType.JobCredit OrElse _
           target.TransactionType = TransactionType.JobPreInvoice Then

          Return target.Defaults.JC.SalesRepLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.JC.ForceSalesRep OrElse target.SalesRepresentative <> 0

        ElseIf target.TransactionType = TransactionType.CustomerJournal Then
          Return target.Defaults.DR.JournalSalesRepLevel <> TransactionLevelMethod.ByLine OrElse _
                 Not target.Defaults.DR.ForceJournalSalesRep OrElse target.SalesRepresentative <> 0

        Else
          Return True
        End If
      Else
        Return True
      End If
    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The CSLA child data portal creates the instance and calls Child_Fetch with these same three
    ''' arguments.
    ''' </summary>
    Friend Shared Function GetObject(ByVal type As TransactionType, ByVal TransactionTypeFullName As String, ByVal edr As ExtendedSafeDataReader) As TransactionLineCorrection
      Return DataPortal.FetchChild(Of TransactionLineCorrection)(type, TransactionTypeFullName, edr)
    End Function

    ''' <summary>
    ''' Reads one row of the current reader position into fields with LoadProperty, so no rules,
    ''' authorization or dirty tracking are triggered during loading.
    ''' </summary>
    Private Sub Child_Fetch(ByVal type As TransactionType, ByVal TransactionTypeFullName As String, ByVal edr As ExtendedSafeDataReader)
      LoadProperty(_TransactionTypeProperty, type)
      LoadProperty(_IdProperty, edr.GetInteger("TransactionLineId"))
      LoadProperty(_LineNoProperty, edr.GetInteger("LineNo"))
      LoadProperty(_ParentIdProperty, edr.GetInteger("TransactionId"))
      LoadProperty(_DescriptionProperty, edr.GetString("Description"))
      LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

      LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
      LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))

      ' AccountId is read only for cashbook rows.
      If type = TransactionType.Cashbook Then
        LoadProperty(_AccountIdProperty, edr.GetInteger("AccountId"))
      End If

      ' The original values are read from the same columns as the editable ones, giving a baseline
      ' that later edits do not change.
      LoadProperty(_OriginalAnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
      LoadProperty(_OriginalSalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))


      LoadProperty(_CostCategoryProperty, edr.GetInteger("CostCategoryId"))
      LoadProperty(_CostCentreProperty, edr.GetInteger("CostCentreId"))
      LoadProperty(_StageProperty, edr.GetInteger("StageId"))

      LoadProperty(_BaseAmountProperty, edr.GetDecimal("BaseAmount"))
      LoadProperty(_ForeignAmountProperty, edr.GetDecimal("ForeignAmount"))
      LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
      LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
      LoadProperty(_NotesProperty, edr.GetString("Notes"))
      LoadProperty(_LineTypeProperty, edr.GetNullableInteger("LineType"))

      ' The job-related values are loaded only when the row has a job. Otherwise the job details,
      ' cost-category details and job flags keep their defaults.
      If Not edr.IsDBNull("JobId") Then
        LoadProperty(_JobIDProperty, edr.GetInteger("JobId"))
        LoadProperty(_CostCategoryDetailsProperty, CostCategoryDetailInfo.GetObject(Me.CostCategory))
        LoadProperty(_AllowJobModificationProperty, edr.GetBoolean("AllowJobModification"))
        ' A job row with no line type leaves JobAccountLineType as Nothing, so ValidCostCategory
        ' rejects every category on it.
        If Not edr.IsDBNull("JobLineTypeId") Then
          LoadProperty(_JobAccountLineTypeProperty, edr.GetEnum(Of JobLineType)("JobLineTypeId"))
        End If
      End If

      ' The optional columns are guarded with HasField, so readers without them leave the related
      ' properties at their defaults.
      If edr.HasField("LabourRateId") Then
        LoadProperty(_LabourRateIDProperty, edr.GetNullableInteger("LabourRateId"))
      End If

      If edr.HasField("ServiceRequestId") Then
        LoadProperty(_ServiceRequestIDProperty, edr.GetInteger("ServiceRequestId"))
      End If
      If edr.HasField("AllowServiceModification") Then
        LoadProperty(_AllowServiceModificationProperty, edr.GetBoolean("AllowServiceModification"))
      End If
      If edr.HasField("AllowReferenceModification") Then
        LoadProperty(_AllowReferenceModificationProperty, edr.GetBoolean("AllowReferenceModification"))
      End If

      ' Extended properties are keyed by the full type name with "Line" appended and by the line
      ' Id, so Id must already be loaded at this point.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList($"{TransactionTypeFullName}Line", Me.Id))
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Sends the editable fields to the update procedure on the platform connection, then saves the
    ''' extended properties and, for most types, archives custom fields.
    ''' </summary>
    Private Sub Child_Update()
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[cm].[updateTransactionLineCorrection]"

            .Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(TransactionType))
            .Parameters.AddWithValue("@TransactionId", ParentID)
            .Parameters.AddWithValue("@TransactionLineId", Me.Id)

            .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
            .Parameters.AddWithValue("@SalesRepresenativeId", Me.SalesRepresentative)
            .Parameters.AddWithValue("@CostCentreId", Me.CostCentre)
            .Parameters.AddWithValue("@StageId", Me.Stage)
            .Parameters.AddWithValue("@CostCategoryId", Me.CostCategory)

            .Parameters.AddWithValue("@Charge", Me.Charge)
            .Parameters.AddWithValue("@Description", Me.Description)
            .Parameters.AddWithValue("@Reference", Me.Reference)
            .Parameters.AddWithValue("@Notes", Me.Notes)

            ' Records the current principal's user name as the modifier.
            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

            ' The job id and post flag are sent only when the job resolves in the cache; otherwise
            ' the parameters are omitted.
            If Not Me.JobDetails Is Nothing Then
              .Parameters.AddWithValue("@JobId", CInt(Me.JobId))
              .Parameters.AddWithValue("@UpdatePostJC", Me.AllowJobModification)
            End If
            ' The service request parameters follow the same rule as the job parameters.
            If Not Me.ServiceRequestDetails Is Nothing Then
              .Parameters.AddWithValue("@ServiceRequestId", CInt(Me.ServiceRequestID))
              .Parameters.AddWithValue("@UpdatePostSC", Me.AllowServiceModification)
            End If

            .ExecuteNonQuery()
          End With

          ' Extended properties are saved after the line row, with this line passed as their
          ' parent.
          DataPortal.UpdateChild(Me.ExtendedProperties, Me)

          ' Job cost and timesheet lines skip archiving. The key here uses the enum name plus
          ' "Line", not the full type name used at fetch.
          If TransactionType <> TransactionType.JobCost AndAlso TransactionType <> TransactionType.Timesheet Then
            ExtendedPropertyList.ArchiveCustomFields(Me, String.Concat(System.Enum.GetName(GetType(TransactionType), TransactionType), "Line"))
          End If
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
