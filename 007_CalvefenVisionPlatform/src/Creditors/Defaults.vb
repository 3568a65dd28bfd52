' Holds the creditor module's default settings as one editable CSLA object that always has Id 1.
' DataPortal_Fetch reads a single row from the expanded defaults view, parsing each text value
' into a typed property, and loads the auto-number settings for each purchase document type.
' DataPortal_Update writes changed values back one key at a time through a merge stored procedure
' inside a transaction scope, then saves child objects and logs the edit. CanWriteProperty locks
' dependent fields while their controlling level or method is None, and the validation rules clear
' the matching force flags. Several rules also check the debtor defaults' back-to-back ordering
' settings. GetSetting reads one raw value by key without loading the whole object.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Creditors
    ''' <summary>
    ''' Serializable so the object can cross the CSLA data portal; ILockableObject lets the
    ''' platform's locking code identify it through the Id and Description members at the end of the
    ''' class.
    ''' </summary>
    <Serializable()> _
    Public Class Defaults
        Inherits CalvefenGeneralBusinessBase(Of Defaults)
        Implements ILockableObject


#Region " Business Methods "
#Region "Properties"
        ''' <summary>
        ''' There is only one defaults record, so the identity is fixed at 1; DataPortal_Update also
        ''' passes this value to the application log.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Each property follows the same pattern: a shared PropertyInfo registered once per type,
        ''' read with GetProperty and written with SetProperty, so CSLA's authorization, dirty
        ''' tracking and rule checks all key off that field.
        ''' </summary>
        Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxableTaxCode)
        <Required()>
        Public Property TaxableTaxCode() As Integer
            Get
                Return GetProperty(_TaxableTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxableTaxCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NonTaxableTaxCode)
        <Required()>
        Public Property NonTaxableTaxCode() As Integer
            Get
                Return GetProperty(_NonTaxableTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_NonTaxableTaxCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ImportTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ImportTaxCode)
        <Required()>
        Public Property ImportTaxCode() As Integer
            Get
                Return GetProperty(_ImportTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ImportTaxCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' When this level is None, CanWriteProperty makes ForceProject read-only and
        ''' ValidateProjectLevel resets it to False.
        ''' </summary>
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Public Property ProjectLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_ProjectLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while ProjectLevel is not None, and always written on save even when it
        ''' has not changed.
        ''' </summary>
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Public Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Controls ForceAnalysisCode in the same way as ProjectLevel controls ForceProject, and is
        ''' checked against the debtor back-to-back analysis code by ValidateAnalysisLevel.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
        Public Property AnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_AnalysisCodeLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
        Public Property ForceAnalysisCode() As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceAnalysisCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' ValidateJournalProjectLevel rejects ByHeader for this level; None locks and clears
        ''' ForceJournalProject.
        ''' </summary>
        Private Shared ReadOnly _JournalProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalProjectLevel)
        Public Property JournalProjectLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_JournalProjectLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_JournalProjectLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ForceJournalProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalProject)
        Public Property ForceJournalProject() As Boolean
            Get
                Return GetProperty(_ForceJournalProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceJournalProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ByHeader is rejected by ValidateJournalAnalysisLevel; None locks and clears
        ''' ForceJournalAnalysisCode.
        ''' </summary>
        Private Shared ReadOnly _JournalAnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalAnalysisCodeLevel)
        Public Property JournalAnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_JournalAnalysisCodeLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_JournalAnalysisCodeLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ForceJournalAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalAnalysisCode)
        Public Property ForceJournalAnalysisCode() As Boolean
            Get
                Return GetProperty(_ForceJournalAnalysisCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceJournalAnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The auto-number properties hold objects loaded in DataPortal_Fetch from each document's
        ''' table and number column; they are not written by SaveDefault, only through
        ''' FieldManager.UpdateChildren.
        ''' </summary>
        Private Shared ReadOnly _PurchaseTemplateNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.PurchaseTemplateNumber)
        Public Property PurchaseTemplateNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_PurchaseTemplateNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_PurchaseTemplateNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RequisitionNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.RequisitionNumber)
        Public Property RequisitionNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_RequisitionNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_RequisitionNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.OrderNumber)
        Public Property OrderNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_OrderNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_OrderNumberProperty, value)
                ' Runs the order-number rule directly after each assignment. It passes Nothing as
                ' the RuleArgs, which is why that rule checks e before setting a description. The
                ' Boolean result is ignored here.
                ValidateOrderNumber(Me, Nothing)
            End Set
        End Property

        Private Shared ReadOnly _DeliveryNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.DeliveryNumber)
        Public Property DeliveryNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_DeliveryNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_DeliveryNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReturnNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.ReturnNumber)
        Public Property ReturnNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_ReturnNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_ReturnNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _InvoiceNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.InvoiceNumber)
        Public Property InvoiceNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_InvoiceNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_InvoiceNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CreditNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.CreditNumber)
        Public Property CreditNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_CreditNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_CreditNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JournalNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.JournalNumber)
        Public Property JournalNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_JournalNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_JournalNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierOffsetAllocationNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.SupplierOffsetAllocationNumber)
        Public Property SupplierOffsetAllocationNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_SupplierOffsetAllocationNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_SupplierOffsetAllocationNumberProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Stored as "True" or "False" text and parsed back with Boolean.TryParse on fetch.
        ''' </summary>
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
        Public Property ShowAutoPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowAutoPostingScreenProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TradingTerm)
        Public Property TradingTerm() As Integer
            Get
                Return GetProperty(_TradingTermProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TradingTermProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
        <PositiveRange(100)>
        Public Property PromptPaymentDiscount() As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PromptPaymentDiscountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
        <StringLength(50)>
        Public Property PromptPaymentText() As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PromptPaymentTextProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' When the method is None, CanWriteProperty makes the rate and both thresholds read-only.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)
        Public Property WithholdingAmountWithheldMethod() As WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
            Set(ByVal value As WithholdingAmountWithheldMethod)
                SetProperty(_WithholdingAmountWithheldMethodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)
        <PositiveRange(100)>
        Public Property WithholdingAmountWithheldRate() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldRateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Changing this value re-runs the maximum threshold's rules through the dependent-property
        ''' link set up in AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
        <PositiveRange()>
        Public Property WithholdingAmountWithheldMinimumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A value of 0 means no maximum; ThresholdInRange only compares it with the minimum when
        ''' it is non-zero.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
        <PositiveRange()>
        Public Property WithholdingAmountWithheldMaximumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Turning this on from off is blocked by CheckOutstandingRequisitions while any purchase
        ''' requisition is still outstanding.
        ''' </summary>
        Private Shared ReadOnly _AutoCreateOrderFromRequisitionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutoCreateOrderFromRequisition)
        Public Property AutoCreateOrderFromRequisition() As Boolean
            Get
                Return GetProperty(_AutoCreateOrderFromRequisitionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AutoCreateOrderFromRequisitionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EnterOrderDetailsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnterOrderDetails)
        Public Property EnterOrderDetails() As Boolean
            Get
                Return GetProperty(_EnterOrderDetailsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EnterOrderDetailsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AutoAllocateOnSuggestOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutoAllocateOnSuggestOrder)
        Public Property AutoAllocateOnSuggestOrder() As Boolean
            Get
                Return GetProperty(_AutoAllocateOnSuggestOrderProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AutoAllocateOnSuggestOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded from the supplier table's Code column; like the other auto numbers it is not
        ''' written by DataPortal_Update's SaveDefault calls.
        ''' </summary>
        Private Shared ReadOnly _SupplierNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.SupplierNumber)
        Public Property SupplierNumber() As Common.TransactionAutoNumber
            Get
                Return GetProperty(_SupplierNumberProperty)
            End Get
            Set(ByVal value As Common.TransactionAutoNumber)
                SetProperty(_SupplierNumberProperty, value)
            End Set
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Reads a single OptionValue straight from the key/value defaults table without building
        ''' the object or checking CanEdit and CanAccess. The key is passed as a parameter. Only the
        ''' fixed column and table names are formatted into the SQL. ScalarCommand converts the
        ''' result to T.
        ''' </summary>
        Public Shared Function GetSetting(Of T)(Key As String) As T
            Return ScalarCommand.Execute(Of T)(String.Format("SELECT {0} FROM {1} WHERE {2} = @OptionKey",
                                                  "OptionValue",
                                                  "[cr].[Defaults]",
                                                  "OptionKey"),
                                  New Dictionary(Of String, Object) From
                                      {
                                          {"@OptionKey", Key}
                                      })
        End Function

        ''' <summary>
        ''' String shortcut for callers that want the raw stored text, such as "True" or "False" for
        ''' the flags that SaveDefault writes.
        ''' </summary>
        Public Shared Function GetSetting(Key As String) As String
            Return GetSetting(Of String)(Key)
        End Function
#End Region

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Read-only rules driven by other properties. A force flag cannot be written while its
        ''' matching level is None. The withholding rate and both thresholds cannot be written while
        ''' the withholding method is None. Every other case falls through to the base class's
        ''' authorization.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' The force-flag branches are checked first. A force flag never reaches the
            ' withholding check, and a withholding field never matches a force-flag name.
            If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = TransactionLevelMethod.None Then
                Return False
            ElseIf propertyName = _ForceAnalysisCodeProperty.Name AndAlso AnalysisCodeLevel = TransactionLevelMethod.None Then
                Return False
            ElseIf propertyName = _ForceJournalProjectProperty.Name AndAlso JournalProjectLevel = TransactionLevelMethod.None Then
                Return False
            ElseIf propertyName = _ForceJournalAnalysisCodeProperty.Name AndAlso JournalAnalysisCodeLevel = TransactionLevelMethod.None Then
                Return False
            Else
                ' Only the three withholding value properties are affected; the method property
                ' itself stays writable so the user can switch withholding back on.
                If WithholdingAmountWithheldMethod = Enumerations.WithholdingAmountWithheldMethod.None Then
                    If propertyName.Equals(_WithholdingAmountWithheldRateProperty.Name) OrElse
                        propertyName.Equals(_WithholdingAmountWithheldMinimumThresholdProperty.Name) OrElse
                        propertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) Then
                        Return False
                    End If
                End If
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
        ''' <summary>
        ''' Registers the rules against specific properties, so each rule runs when its property
        ''' changes and when the whole object is validated.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The licensing rule is attached to both project level properties, alongside their own
            ' level rules below.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _JournalProjectLevelProperty)
            ' Attached only to the maximum; the dependent-property link below makes a change to
            ' the minimum trigger it as well.
            ValidationRules.AddRule(Of Defaults)(AddressOf ThresholdInRange, _WithholdingAmountWithheldMaximumThresholdProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateAnalysisLevel, _AnalysisCodeLevelProperty)

            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateJournalProjectLevel, _JournalProjectLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateJournalAnalysisLevel, _JournalAnalysisCodeLevelProperty)
            ' Also called directly from the OrderNumber setter with a Nothing RuleArgs.
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateOrderNumber, _OrderNumberProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf CheckOutstandingRequisitions, _AutoCreateOrderFromRequisitionProperty)
            ' Editing the minimum threshold re-checks the maximum, so a minimum raised above an
            ' existing non-zero maximum is flagged on the maximum field.
            ValidationRules.AddDependentProperty(_WithholdingAmountWithheldMinimumThresholdProperty, _WithholdingAmountWithheldMaximumThresholdProperty)

        End Sub
        ''' <summary>
        ''' Compares the saved value with the edited one. GetObject fetches a fresh copy from the
        ''' database, so only the off-to-on change is checked. That fetch is subject to GetObject's
        ''' permission check and can throw.
        ''' </summary>
        Private Shared Function CheckOutstandingRequisitions(target As Defaults, e As RuleArgs) As Boolean
            If Not GetObject.AutoCreateOrderFromRequisition AndAlso
                target.AutoCreateOrderFromRequisition Then
                ' Fails if any requisition row has a StatusId of 1, 2 or 3. If there are none, or
                ' the flag was already on, the change is accepted.
                If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} IN (1,2,3)",
                                                                "[cr].[PurchaseRequisition]", "StatusId")) Then
                    e.Description = "Cannot turn automatic orders on with outstanding purchase requisitions"
                    Return False
                End If
            End If
            Return True
        End Function
        Private Shared Function ValidateOrderNumber(target As Defaults, e As RuleArgs) As Boolean
            If Not Debtors.DefaultInfo.GetObject.BackToBackOrdering Then Return True
            If Not target.OrderNumber.Active Then
                ' The guard is needed because the OrderNumber setter invokes this rule with
                ' Nothing for e.
                If e IsNot Nothing Then e.Description = "Back to Back Ordering requires Purchase Orders to set to autogenerated."
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Rejects ByHeader outright. The check returns before the None handling, which is safe
        ''' because ByHeader and None are different values.
        ''' </summary>
        Private Shared Function ValidateJournalProjectLevel(target As Defaults, e As RuleArgs) As Boolean
            If target.JournalProjectLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                e.Description = "Supplier journal cannot have project level by header"
                Return False
            End If

            If target.JournalProjectLevel = TransactionLevelMethod.None Then
                ' BypassPropertyChecks is needed because CanWriteProperty denies writes to the
                ' force flag while the level is None, so a normal assignment would be refused.
                Using target.BypassPropertyChecks
                    target.ForceJournalProject = False
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same shape as the journal project rule: ByHeader fails, None clears and bypasses the
        ''' write lock on ForceJournalAnalysisCode.
        ''' </summary>
        Private Shared Function ValidateJournalAnalysisLevel(target As Defaults, e As RuleArgs) As Boolean
            If target.JournalAnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                e.Description = "Supplier journal cannot have analysis code level by header"
                Return False
            End If

            If target.JournalAnalysisCodeLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceJournalAnalysisCode = False
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' Clears ForceProject when the level is None, then checks the back-to-back project from
        ''' the debtor defaults. If that mode is on, a non-None level needs a project id that is not
        ''' 0 and whose project detail is active. For example, ProjectLevel ByHeader with project id
        ''' 0 fails, while ProjectLevel None always passes this check.
        ''' </summary>
        Private Shared Function ValidateProjectLevel(target As Defaults, e As RuleArgs) As Boolean
            If target.ProjectLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceProject = False
                End Using
            End If
            ' Reads back-to-back settings through DefaultManager rather than Debtors.DefaultInfo,
            ' which ValidateOrderNumber uses.
            If Not Common.DefaultManager.GetManager.DR.BackToBackOrdering Then Return True
            Dim projectId = Common.DefaultManager.GetManager.DR.BackToBackOrderingProject
            ' OrElse short-circuits, so a project id of 0 fails without looking up a project
            ' detail for id 0.
            If target.ProjectLevel <> TransactionLevelMethod.None AndAlso
                (projectId = 0 OrElse Not GeneralLedger.ProjectDetailInfo.GetObject(projectId).Active) Then
                e.Description = "Back to Back Ordering in debtor defaults requires a valid active project."
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Mirrors ValidateProjectLevel for analysis codes. ForceAnalysisCode is cleared on None.
        ''' Under back-to-back ordering, a non-None level needs an analysis code id that is not 0
        ''' and whose detail is active for suppliers.
        ''' </summary>
        Private Shared Function ValidateAnalysisLevel(target As Defaults, e As RuleArgs) As Boolean
            If target.AnalysisCodeLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceAnalysisCode = False
                End Using
            End If
            If Not Common.DefaultManager.GetManager.DR.BackToBackOrdering Then Return True
            Dim AnalysisCodeID As Integer = Common.DefaultManager.GetManager.DR.BackToBackOrderingAnalysisCode
            ' Short-circuits on 0 so no analysis code detail is fetched for an unset id.
            If target.AnalysisCodeLevel <> TransactionLevelMethod.None AndAlso
                (AnalysisCodeID = 0 OrElse Not Common.AnalysisCodeDetailInfo.GetObject(AnalysisCodeID).SupplierActive) Then
                e.Description = "Back to Back Ordering in debtor defaults requires an analysis code that is active for suppliers."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fails only when the maximum is non-zero and below the minimum. For example, minimum 500
        ''' and maximum 200 fails; maximum 0 with any minimum passes; maximum 500 with minimum 500
        ''' passes because equality is allowed.
        ''' </summary>
        Private Shared Function ThresholdInRange(target As Defaults, e As RuleArgs) As Boolean
            ' The property-name check keeps the rule tied to the maximum field, even when it runs
            ' because the minimum changed.
            If e.PropertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) AndAlso
                        target.WithholdingAmountWithheldMaximumThreshold <> 0 AndAlso
                        target.WithholdingAmountWithheldMaximumThreshold < target.WithholdingAmountWithheldMinimumThreshold Then
                e.Description = "Withholding amount withheld maximum threshhold cannot be less than its minimum threshhold"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' The only way to obtain the object, since create and delete both throw. Access is allowed
        ''' if the user has either the edit or the access permission; the exception text says "Edit"
        ''' in both cases.
        ''' </summary>
        Public Shared Function GetObject() As Defaults
            If Not CanEdit AndAlso Not CanAccess Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))

            End If

            ' A criteria-less fetch, matching the single row that DataPortal_Fetch reads.
            Return DataPortal.Fetch(Of Defaults)()

        End Function


        ''' <summary>
        ''' The defaults row is expected to exist already; this object is only ever fetched and
        ''' updated.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            Throw New NotImplementedException("Cannot create this object")
        End Sub

        ''' <summary>
        ''' Reads the first row of the expanded view and throws DoesNotExistException if there is
        ''' none. Every value is read as text and parsed. On a failed parse, TryParse leaves 0,
        ''' False or 0D rather than the previous column's value, because it always assigns its
        ''' output. LoadProperty sets values without running rules or marking fields dirty, so a
        ''' fresh fetch saves nothing unless the user edits.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmm = cm.Connection.CreateCommand
                    cmm.CommandType = CommandType.Text
                    cmm.CommandText = String.Format("SELECT * FROM {0}",
                                                    "[cr].[DefaultsExpanded]")
                    Using dr = New ExtendedSafeDataReader(cmm.ExecuteReader)
                        ' Only the first row is used; any further rows in the view are ignored.
                        If dr.Read = False Then Throw New DoesNotExistException(Me.GetType())
                        ' tempInt, tempBool and tempDec are reused for each column; this works
                        ' only because each TryParse overwrites the variable even when it fails.
                        Dim tempInt As Integer
                        Integer.TryParse(dr.GetString("TaxableTaxCodeId"), tempInt)
                        LoadProperty(_TaxableTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("NonTaxableTaxCodeId"), tempInt)
                        LoadProperty(_NonTaxableTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("ImportTaxCodeId"), tempInt)
                        LoadProperty(_ImportTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("ProjectLevel"), tempInt)
                        ' LoadPropertyConvert turns the parsed integer into the
                        ' TransactionLevelMethod enum value with that number.
                        LoadPropertyConvert(_ProjectLevelProperty, tempInt)
                        Dim tempBool As Boolean
                        ' Boolean.TryParse accepts "True" or "False" in any case. This matches the
                        ' ToString output that SaveDefault writes for Boolean properties. Any
                        ' other text loads as False.
                        Boolean.TryParse(dr.GetString("ForceProject"), tempBool)
                        LoadProperty(_ForceProjectProperty, tempBool)

                        Integer.TryParse(dr.GetString("AnalysisCodeLevel"), tempInt)
                        LoadPropertyConvert(_AnalysisCodeLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceAnalysisCode"), tempBool)
                        LoadProperty(_ForceAnalysisCodeProperty, tempBool)

                        Integer.TryParse(dr.GetString("JournalProjectLevel"), tempInt)
                        LoadPropertyConvert(_JournalProjectLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceJournalProject"), tempBool)
                        LoadProperty(_ForceJournalProjectProperty, tempBool)

                        Integer.TryParse(dr.GetString("JournalAnalysisCodeLevel"), tempInt)
                        LoadPropertyConvert(_JournalAnalysisCodeLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceJournalAnalysisCode"), tempBool)
                        LoadProperty(_ForceJournalAnalysisCodeProperty, tempBool)

                        Boolean.TryParse(dr.GetString("ShowAutoPostingScreen"), tempBool)
                        LoadProperty(_ShowAutoPostingScreenProperty, tempBool)
                        Integer.TryParse(dr.GetString("TradingTerm"), tempInt)
                        LoadProperty(_TradingTermProperty, tempInt)
                        Dim tempDec As Decimal
                        ' Decimal.TryParse uses the current culture, so stored decimal text must
                        ' match the running culture's number format or the value loads as 0.
                        Decimal.TryParse(dr.GetString("PromptPaymentDiscount"), tempDec)
                        LoadProperty(_PromptPaymentDiscountProperty, tempDec)
                        ' The prompt payment text is loaded as it is, with no parsing.
                        LoadProperty(_PromptPaymentTextProperty, dr.GetString("PromptPaymentText"))
                        Integer.TryParse(dr.GetString("WithholdingAmountWithheldMethod"), tempInt)
                        LoadPropertyConvert(_WithholdingAmountWithheldMethodProperty, tempInt)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldRate"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldRateProperty, tempDec)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldMinimumThreshold"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, tempDec)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldMaximumThreshold"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, tempDec)
                        Boolean.TryParse(dr.GetString("AutoCreateOrderFromRequisition"), tempBool)
                        LoadProperty(_AutoCreateOrderFromRequisitionProperty, tempBool)
                        Boolean.TryParse(dr.GetString("EnterOrderDetails"), tempBool)
                        LoadProperty(_EnterOrderDetailsProperty, tempBool)

                        Boolean.TryParse(dr.GetString("AutoAllocateOnSuggestOrder"), tempBool)
                        LoadProperty(_AutoAllocateOnSuggestOrderProperty, tempBool)

                        ' Each auto-number setting is built from a document type name, its table
                        ' and its number column. The supplier offset allocation uses its Id column
                        ' and suppliers use Code.
                        LoadProperty(_PurchaseTemplateNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(PurchaseTemplate).Name, "[cr].[PurchaseTemplate]", "PurchaseTemplateNumber"))
                        LoadProperty(_RequisitionNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseRequisition).Name, "[cr].[PurchaseRequisition]", "PurchaseRequisitionNumber"))
                        LoadProperty(_OrderNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseOrder).Name, "[cr].[PurchaseOrder]", "PurchaseOrderNumber"))
                        LoadProperty(_DeliveryNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseDelivery).Name, "[cr].[PurchaseDelivery]", "PurchaseDeliveryNumber"))
                        LoadProperty(_ReturnNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseReturn).Name, "[cr].[PurchaseReturn]", "PurchaseReturnNumber"))
                        LoadProperty(_InvoiceNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseInvoice).Name, "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber"))
                        LoadProperty(_CreditNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PurchaseCredit).Name, "[cr].[PurchaseCredit]", "PurchaseCreditNumber"))
                        LoadProperty(_JournalNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SupplierJournal).Name, "[cr].[SupplierJournal]", "SupplierJournalNumber"))
                        LoadProperty(_SupplierOffsetAllocationNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SupplierOffsetAllocation).Name, "[cr].[SupplierOffsetAllocation]", "SupplierOffsetAllocationId"))
                        LoadProperty(_SupplierNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Supplier).Name, "[cr].[Supplier]", "Code"))
                    End Using
                End Using
            End Using


        End Sub


        ''' <summary>
        ''' Every changed key and the child updates run in one TransactionScope, so a failure part
        ''' way through rolls back the whole save.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmm = cm.Connection.CreateCommand
                    cmm.CommandType = CommandType.StoredProcedure
                    ' One command object is reused for every key; SaveDefault clears its
                    ' parameters each time.
                    cmm.CommandText = "[cr].[mergeDefault]"

                    ' Most keys are written only when their field is dirty. The four force flags
                    ' pass True to be written on every save, whatever their tracked state.
                    SaveDefault(cmm, "TAXABLE_TAX_CODE", _TaxableTaxCodeProperty)
                    SaveDefault(cmm, "NON_TAXABLE_TAX_CODE", _NonTaxableTaxCodeProperty)
                    SaveDefault(cmm, "IMPORT_TAX_CODE", _ImportTaxCodeProperty)
                    SaveDefault(cmm, "PROJECT_LEVEL", _ProjectLevelProperty)
                    ' Always saved because the level rules can reset this flag behind the
                    ' CanWriteProperty lock.
                    SaveDefault(cmm, "FORCE_PROJECT", _ForceProjectProperty, True)
                    SaveDefault(cmm, "SHOW_AUTO_POSTING_SCREEN", _ShowAutoPostingScreenProperty)
                    SaveDefault(cmm, "TRADING_TERM", _TradingTermProperty)
                    SaveDefault(cmm, "PROMPT_PAYMENT_DISCOUNT", _PromptPaymentDiscountProperty)
                    SaveDefault(cmm, "PROMPT_PAYMENT_TEXT", _PromptPaymentTextProperty)

                    SaveDefault(cmm, "ANALYSIS_LEVEL", _AnalysisCodeLevelProperty)
                    SaveDefault(cmm, "FORCE_ANALYSIS", _ForceAnalysisCodeProperty, True)

                    SaveDefault(cmm, "JOURNAL_PROJECT_LEVEL", _JournalProjectLevelProperty)
                    SaveDefault(cmm, "FORCE_JOURNAL_PROJECT", _ForceJournalProjectProperty, True)
                    SaveDefault(cmm, "JOURNAL_ANALYSIS_LEVEL", _JournalAnalysisCodeLevelProperty)
                    SaveDefault(cmm, "FORCE_JOURNAL_ANALYSIS", _ForceJournalAnalysisCodeProperty, True)
                    SaveDefault(cmm, "WITHHOLDING_METHOD", _WithholdingAmountWithheldMethodProperty)
                    SaveDefault(cmm, "WITHHOLDING_RATE", _WithholdingAmountWithheldRateProperty)
                    SaveDefault(cmm, "WITHHOLDING_MINIMUM", _WithholdingAmountWithheldMinimumThresholdProperty)
                    SaveDefault(cmm, "WITHHOLDING_MAXIMUM", _WithholdingAmountWithheldMaximumThresholdProperty)
                    SaveDefault(cmm, "AUTO_CREATE_ORDER_FROM_REQUISITION", _AutoCreateOrderFromRequisitionProperty)
                    SaveDefault(cmm, "ENTER_ORDER_DETAILS", _EnterOrderDetailsProperty)
                    SaveDefault(cmm, "AUTO_ALLOCATE_ON_SUGGEST_ORDER", _AutoAllocateOnSuggestOrderProperty)

                    ' Persists child objects held by the field manager, such as the auto-number
                    ' settings, inside the same transaction.
                    FieldManager.UpdateChildren()
                    ' Records the edit against the fixed Id of 1.
                    Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs the merge procedure for one key when the property is dirty or ForceSave is set;
        ''' otherwise it does nothing. Or evaluates both operands, so the dirty check runs even when
        ''' ForceSave is True.
        ''' </summary>
        Private Sub SaveDefault(cm As SqlClient.SqlCommand, OptionKey As String, optionValue As Csla.Core.IPropertyInfo, Optional ForceSave As Boolean = False)
            If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
                ' Clearing is required because the same command is reused, and the parameters from
                ' the previous key would otherwise still be attached.
                cm.Parameters.Clear()

                cm.Parameters.AddWithValue("@OptionKey", OptionKey)
                ' Booleans are sent as "True" or "False" text so DataPortal_Fetch's
                ' Boolean.TryParse reads them back. Other values, including enums and decimals,
                ' are passed as their typed values.
                cm.Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), ReadProperty(optionValue).ToString, ReadProperty(optionValue)))
                cm.ExecuteNonQuery()
            End If

        End Sub

        ''' <summary>
        ''' Deleting the single defaults record is not supported.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete()
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

#End Region

#Region " ILockable "

        ''' <summary>
        ''' Fixed at 1, matching the public Id, since only one defaults record exists to lock.
        ''' </summary>
        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Fixed label that the locking code uses to describe this object.
        ''' </summary>
        Private ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return "Creditor Defaults"
            End Get
        End Property

#End Region

    End Class

End Namespace
