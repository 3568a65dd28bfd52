Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.AttributeExtensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DetailInfoCache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Inheritence
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Service

    <Serializable>
    Public MustInherit Class ServiceActionTemplateLine
        Inherits Core.CalvefenBusinessBase(Of ServiceActionTemplateLine)
        Implements Core.ICloneAsNew, ITransactionLine

#Region " Business Methods "

#Region " Properties "

        Protected vTaxResult As New TaxEngine.TaxResult

        ''' <summary>
        ''' Id is read-only to callers; it is only set through LoadProperty in Child_Create, OnFetch
        ''' and after an insert in OnInsertUpdate, or through SetProperty in CloneAsNew.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        <Validation.Required()>
        Public Property LineType As ServiceLineType
            Get
                Return GetProperty(_LineTypeProperty)
            End Get
            Set(value As ServiceLineType)
                SetProperty(_LineTypeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _LineTypeProperty As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(c) c.LineType)

        <Validation.Required()>
        Public Overridable Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)

        Public Overridable Property Account2 As Integer
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(value As Integer)
                SetProperty(_Account2Property, value)
            End Set
        End Property
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account2)

        Public ReadOnly Property LineNo As Integer
            Get
                If Parent Is Nothing Then
                    Return Integer.MaxValue
                Else
                    Return DirectCast(Parent, IList).IndexOf(Me) + 1
                End If
            End Get
        End Property

        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(value As Decimal)
                ' Rounded to the base currency's decimals, away from zero. With 2 decimals, 10.005
                ' is stored as 10.01 and -10.005 as -10.01.
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)

        Public Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(value As Decimal)
                ' Unlike Charge, Cost is rounded with CurrencyDetails.Decimals, which derived
                ' classes may override, so the two amounts can carry different precision.
                SetProperty(_CostProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)

        <Validation.Required(), Validation.StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)

        Public Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)

        Public Overridable Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)

        Public Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                ' Quantity keeps four decimal places; 1.23455 is stored as 1.2346.
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        Public ReadOnly Property BaseQuantity As Decimal
            Get
                ' Quantity converted by the unit-of-measure factor and rounded again to four
                ' places. Here the factor is 1, so BaseQuantity equals Quantity; with an override
                ' returning 12 and a Quantity of 2.5, it would be 30.
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The pricing factor based on the <see cref="UnitOfMeasure">selected unit of measure</see>.
        ''' </summary>
        Public Overridable ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The base class applies no conversion; derived classes override this to scale
                ' BaseQuantity.
                Return 1
            End Get
        End Property

        <Validation.PositiveRange()>
        Public ReadOnly Property Tax As Decimal
            Get
                ' Tax has no setter and is never loaded in OnFetch. For GL lines it is written to
                ' the database as @Tax.
                Return GetProperty(_TaxProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)

        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)

        <Validation.PositiveRange()>
        Public Property UnitCharge As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)

        <Validation.PositiveRange()>
        Public Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)

        Public ReadOnly Property Currency As Integer
            Get
                ' Follows CurrencyDetails, so a derived class that overrides CurrencyDetails also
                ' changes this id.
                Return CurrencyDetails.Id
            End Get
        End Property

        Public ReadOnly Property BaseCurrencyDetails As Common.CurrencyDetailInfo
            Get
                ' Read fresh from the user-default manager on every access. Charge rounding
                ' depends on it.
                Return Common.UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        Public Overridable ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        Protected ReadOnly Property RootParent As ServiceActionTemplate
            Get
                ' Reaches the header through the owning ServiceActionTemplateLineList. It is
                ' Nothing when the line's parent is not that list type or the list has no root.
                ' OnInsertUpdate reads it unguarded, so a saved line must be attached.
                Return If(TryCast(Parent, ServiceActionTemplateLineList)?.RootParent, Nothing)
            End Get
        End Property

        Public Property LabourRate As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)

        Public ReadOnly Property LabourRateDetails As JobCosting.LabourRateDetailInfo
            Get
                ' Looked up in the detail cache by the LabourRate id on every read; nothing is
                ' held on the line.
                Return GetCache.GetObject(Of JobCosting.LabourRateDetailInfo)(LabourRate)
            End Get
        End Property

        Public Property LabourType As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)

        Public ReadOnly Property LabourTypeDetails As JobCosting.LabourTypeDetailInfo
            Get
                Return GetCache.GetObject(Of JobCosting.LabourTypeDetailInfo)(LabourType)
            End Get
        End Property

        ''' <summary>
        ''' Builds a display string "Code (text)" from whichever detail source fits LineType. For
        ''' GL, IC and LB it relies on the concrete class implementing the matching detail
        ''' interface; if it does not, TryCast gives Nothing and the result is empty. For example, a
        ''' detail with code 4000 and description Sales gives "4000 (Sales)".
        ''' </summary>
        Public ReadOnly Property AccountCode As String
            Get
                Select Case LineType
                    Case ServiceLineType.GL
                        Dim detail = TryCast(Me, GeneralLedger.Transaction.IAccountDetail)?.AccountDetails
                        Return If(detail Is Nothing, String.Empty, $"{detail.Code} ({detail.Description})")
                    Case ServiceLineType.IC
                        Dim detail = TryCast(Me, Inventory.Transaction.IProductDetail)?.ProductDetails
                        Return If(detail Is Nothing, String.Empty, $"{detail.Code} ({detail.Description})")
                    Case ServiceLineType.LB
                        Dim detail = TryCast(Me, JobCosting.Transaction.IStaffDetail)?.StaffDetails
                        ' Labour lines show the staff member's names instead of a description.
                        Return If(detail Is Nothing, String.Empty, $"{detail.Code} ({detail.FirstName} {detail.LastName})")
                    Case ServiceLineType.PI
                        ' PI lines read the supplier straight from the cache using Account, with
                        ' no interface needed.
                        Dim detail = GetCache.GetObject(Of Creditors.SupplierDetailInfo)(Account)
                        Return If(detail Is Nothing, String.Empty, $"{detail.Code} ({detail.Name})")
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Account2 carries a product only for PI lines, so every other line type yields an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property Account2Code As String
            Get
                Select Case LineType
                    Case ServiceLineType.PI
                        Dim detail = TryCast(Me, Inventory.Transaction.IProductDetail)?.ProductDetails
                        Return If(detail Is Nothing, String.Empty, $"{detail.Code} ({detail.Description})")
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

#End Region

#End Region

#Region " Validation "

        ''' <summary>
        ''' Refuses ordinary writes to the listed derived, tax, labour and pricing properties, as
        ''' well as to a property named "Tracking" that is not declared here. The pricing rules
        ''' write Charge, UnitCharge, Cost and UnitCost inside BypassPropertyChecks, and the loaders
        ''' use LoadProperty. Those are the paths this class itself uses to change these values.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName
                Case _Account2Property.Name : Return False
                Case _UnitOfMeasureProperty.Name, _LocationProperty.Name : Return False
                Case _TaxCodeProperty.Name, _TaxProperty.Name : Return False
                Case _LabourRateProperty.Name, _LabourTypeProperty.Name : Return False
                Case _UnitCostProperty.Name, _CostProperty.Name : Return False
                Case _UnitChargeProperty.Name, _ChargeProperty.Name : Return False
                Case "Tracking" : Return False
                Case Else : Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are registered first. The Project property then gets both
            ' ProjectRequired, which itself falls through to ValidProject, and a direct
            ' ValidProject rule.
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf Validation.CommonRules.ValidProject, _ProjectProperty)

            ' Pricing rules are keyed to each of their inputs and carry priority values 7 for
            ' charge and 6 for cost. A Quantity change therefore triggers both the charge and the
            ' cost recalculation.
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf ChargeUpdated, _UnitChargeProperty, 7)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf ChargeUpdated, _ChargeProperty, 7)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf ChargeUpdated, _QuantityProperty, 7)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf CostUpdated, _UnitCostProperty, 6)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf CostUpdated, _CostProperty, 6)
            ValidationRules.AddRule(Of ServiceActionTemplateLine)(AddressOf CostUpdated, _QuantityProperty, 6)
        End Sub

        ''' <summary>
        ''' Generic required check. It takes its message from RequiredAttribute and reads the named
        ''' property by late binding with CallByName, so it works for any property name a rule is
        ''' attached to. It is not registered in AddBusinessRules here.
        ''' </summary>
        Protected Shared Function ValueRequired(target As ServiceActionTemplateLine, e As RuleArgs) As Boolean
            Dim attr As New Validation.RequiredAttribute
            e.Description = attr.ErrorMessage

            Return attr.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        ''' <summary>
        ''' Keeps Charge and UnitCharge consistent. A change to UnitCharge or Quantity recomputes
        ''' Charge; a change to Charge recomputes UnitCharge. The rule always returns True, so it
        ''' never reports a broken rule.
        ''' </summary>
        Protected Shared Function ChargeUpdated(target As ServiceActionTemplateLine, e As RuleArgs) As Boolean
            ' Recalculation only happens when RuleState is None, so rule runs made under another
            ' state leave loaded amounts as they are.
            If target.RuleState <> Validation.ValidationRuleState.None Then Return True

            ' Inside BypassPropertyChecks the assignments below skip the write checks and do not
            ' re-trigger this rule. Without it, setting Charge would fire the rule again for
            ' Charge, which would reset UnitCharge in a loop.
            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitChargeProperty.Name) OrElse e.PropertyName.Equals(_QuantityProperty.Name) Then
                    ' Example: UnitCharge 2.50 and Quantity 3 give Charge 7.50, then rounded by
                    ' the Charge setter to the base currency's decimals.
                    target.Charge = target.UnitCharge * target.Quantity
                ElseIf e.PropertyName.Equals(_ChargeProperty.Name) Then
                    ' Example: Charge 25.00 and Quantity 4 give UnitCharge 6.25. The current
                    ' UnitCharge is passed as SafeDivide's third argument.
                    target.UnitCharge = target.Charge.SafeDivide(target.Quantity, target.UnitCharge)
                End If
            End Using

            Return True
        End Function

        ''' <summary>
        ''' Same pattern as ChargeUpdated for the cost pair. Cost is derived from UnitCost times
        ''' Quantity, and UnitCost from Cost divided by Quantity. The rounding follows the
        ''' respective setters.
        ''' </summary>
        Protected Shared Function CostUpdated(target As ServiceActionTemplateLine, e As RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.None Then Return True

            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitCostProperty.Name) OrElse e.PropertyName.Equals(_QuantityProperty.Name) Then
                    target.Cost = target.UnitCost * target.Quantity
                ElseIf e.PropertyName.Equals(_CostProperty.Name) Then
                    target.UnitCost = target.Cost.SafeDivide(target.Quantity, target.UnitCost)
                End If
            End Using

            Return True
        End Function

        ''' <summary>
        ''' When the SV defaults force a project per line and none is chosen, the rule reports a
        ''' Warning rather than an Error, so in CSLA the line still counts as valid. In every other
        ''' case the result comes from ValidProject.
        ''' </summary>
        Private Shared Function ProjectRequired(target As ServiceActionTemplateLine, e As RuleArgs) As Boolean

            If target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByLine AndAlso target.Project = 0 Then
                e.Severity = RuleSeverity.Warning
                e.Description = "A project will be required"
                Return False
            Else
                Return Validation.CommonRules.ValidProject(target, e)
            End If

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Hook for derived classes, reached through ITransactionLine.DoProcess. The base
        ''' implementation does nothing.
        ''' </summary>
        Protected Overridable Sub DoProcess()

        End Sub

        Private Sub ITransactionLine_DoProcess() Implements ITransactionLine.DoProcess
            DoProcess()
        End Sub

        Friend Sub MarkAsDirty()
            ' Forces the dirty flag so the line is saved even if no property changed.
            MarkDirty(True)
        End Sub

        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkAsDirty()
        End Sub

        ''' <summary>
        ''' Produces an independent copy that saves as a new row. The clone gets a fresh id from
        ''' GetNextId and is marked new, so OnInsertUpdate treats it as an insert. Its rules are
        ''' then rerun in the OnFetch state.
        ''' </summary>
        Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim line = Clone()
            line.LoadProperty(_IdProperty, GetNextId)
            line.MarkNew()
            line.RunLineValidationRefreshRules()
            Return line
        End Function

        Protected Sub New()
            MyBase.New()

            DisableIEditableObject = True
        End Sub

        Protected Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            OnFetch(edr)
        End Sub

        Protected Sub Child_Create()
            ' New lines get an id from GetNextId and default to a Quantity of 1. LoadProperty sets
            ' these without running the pricing rules, so Charge and Cost stay zero until a price
            ' is entered.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityProperty, 1)
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        Protected Sub Child_Create(source As ServiceActionTemplateLine)
            ' The source argument is not used; this overload behaves exactly like the
            ' parameterless Child_Create.
            Child_Create()
        End Sub

        ''' <summary>
        ''' The same Account property is filled from a different column depending on LineType:
        ''' StaffId for LB, SupplierId for PI, ProductId for IC and AccountId for GL. LineType must
        ''' therefore be loaded before the Select. Only GL lines load stored prices, costs and tax
        ''' code; for the other types these stay at their defaults.
        ''' </summary>
        Protected Sub OnFetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionTemplateLineId"))
            LoadProperty(_LineTypeProperty, edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId"))

            Select Case LineType
                Case ServiceLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                Case ServiceLineType.PI
                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
                Case ServiceLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                Case ServiceLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
                    LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
                    LoadProperty(_UnitCostProperty, edr.GetDecimal("UnitCost"))
                    LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
                    LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            End Select
            ' These columns are common to every line type and are loaded after the type-specific
            ' ones.
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
        End Sub

        Protected Sub OnInsertUpdate(parent As ServiceActionTemplate)
            ' A line with no account is skipped entirely, so nothing is written and a new line
            ' keeps its temporary id.
            If Account = 0 Then Return
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceActionTemplateLine]"

                    ' The id travels InputOutput. For a new line the procedure's returned value
                    ' replaces the temporary id assigned by GetNextId.
                    Dim idParam = cmd.Parameters.AddWithValue("@ServiceActionTemplateLineId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@ServiceActionTemplateId", parent.Id)
                    cmd.Parameters.AddWithValue("@ServiceActionLineTypeId", LineType)
                    ' Account is sent under the parameter name that matches LineType, mirroring
                    ' the columns OnFetch reads back. Pricing and tax amounts are only sent for GL
                    ' lines.
                    Select Case LineType
                        Case ServiceLineType.GL
                            cmd.Parameters.AddWithValue("@AccountId", Account)
                            cmd.Parameters.AddWithValue("@UnitCharge", UnitCharge)
                            cmd.Parameters.AddWithValue("@Charge", Charge)
                            cmd.Parameters.AddWithValue("@UnitCost", UnitCost)
                            cmd.Parameters.AddWithValue("@Cost", Cost)
                            cmd.Parameters.AddWithValue("@Tax", Tax)
                        Case ServiceLineType.LB
                            cmd.Parameters.AddWithValue("@StaffId", Account)
                            cmd.Parameters.AddWithValue("@LabourRateId", LabourRate)
                            cmd.Parameters.AddWithValue("@LabourTypeId", LabourType)
                        Case ServiceLineType.IC
                            cmd.Parameters.AddWithValue("@ProductId", Account)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        Case ServiceLineType.PI
                            cmd.Parameters.AddWithValue("@SupplierId", Account)
                            cmd.Parameters.AddWithValue("@ProductId", Account2)
                    End Select
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@TransactionNumber", String.Empty)
                    cmd.Parameters.AddWithValue("@Reference", String.Empty)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@TaxCodeId", TaxCode)
                    ' The project saved depends on the SV project level: the header's project for
                    ' ByHeader, the line's own project for ByLine, and DBNull for None. Any other
                    ' level adds no @ProjectId parameter.
                    Select Case RootParent.Defaults.SV.ProjectLevel
                        Case TransactionLevelMethod.ByHeader
                            cmd.Parameters.AddWithValue("@ProjectId", RootParent.Project)
                        Case TransactionLevelMethod.ByLine
                            cmd.Parameters.AddWithValue("@ProjectId", Project)
                        Case TransactionLevelMethod.None
                            cmd.Parameters.AddWithValue("@ProjectId", DBNull.Value)
                    End Select
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    cmd.ExecuteNonQuery()

                    ' Only new lines take the returned id; existing lines keep theirs.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes by the line's Id alone; the parent argument is not used.
        ''' </summary>
        Protected Sub OnDeleteSelf(parent As ServiceActionTemplate)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceActionTemplateLine]"

                    cmd.Parameters.AddWithValue("@ServiceActionTemplateLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Overridable hook that runs before insert or update. It is empty in this class.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(isPosted As Boolean)

        End Sub
#End Region

        Friend Sub RunLineValidationRefreshRules()
            ' Reruns the business rules in the OnFetch state; Copy calls this after cloning.
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Marks this instance new and gives it a fresh id, so the next save inserts it rather than
        ''' updating the source row.
        ''' </summary>
        Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            Me.MarkNew()
            SetProperty(_IdProperty, GetNextId)
        End Sub

    End Class

End Namespace
