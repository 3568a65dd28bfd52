Imports Csla
Imports Csla.Data
Imports Csla.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Transaction

    ''' <summary>
    ''' Base for the service quote line types (LB, IC, GL). Like the service action line, without
    ''' source, reference, timing or meter reading members.
    ''' </summary>
    <Serializable()> Public MustInherit Class ServiceQuoteLine
        Inherits CalvefenBusinessBase(Of ServiceQuoteLine)
        Implements IServiceQuoteLine
        Implements IExtendedProperty

#Region "Fields"

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.Id)
        Protected Shared ReadOnly _LineTypeProperty As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(o As ServiceQuoteLine) o.LineType)
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.Account)
        Protected Shared ReadOnly _AssemblyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.Assembly)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceQuoteLine) o.Notes)
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.Charge)
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.Cost)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceQuoteLine) o.Description)
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.Location)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.UnitOfMeasure)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.Project)
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.Quantity)
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.Tax)
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.TaxCode)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceQuoteLine) o.TransactionNumber)
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.UnitCharge)
        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.UnitCost)
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.ExchangeRate)
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o As ServiceQuoteLine) o.ExchangeRateIsFixed)
        Protected Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.SystemExchangeRate)
        Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceQuoteLine) o.BaseTax)
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.LabourRate)
        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceQuoteLine) o.LabourType)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(o As ServiceQuoteLine) o.ExtendedProperties)

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property Id() As Integer Implements IServiceQuoteLine.Id, IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property LineType() As ServiceLineType Implements IServiceQuoteLine.LineType
            Get
                Return GetProperty(_LineTypeProperty)
            End Get
            Set(value As ServiceLineType)
                SetProperty(_LineTypeProperty, value)
            End Set
        End Property

        Public Property Account() As Integer Implements IServiceQuoteLine.Account
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        Public Property Assembly() As Integer Implements IServiceQuoteLine.Assembly
            Get
                Return GetProperty(_AssemblyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AssemblyProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineNo() As Integer Implements IServiceQuoteLine.LineNo
            Get
                If Parent Is Nothing Then Return Integer.MaxValue
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Public Property Charge() As Decimal Implements IServiceQuoteLine.Charge
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property Cost() As Decimal Implements IServiceQuoteLine.Cost
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_CostProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property Description() As String Implements IServiceQuoteLine.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property Location() As Integer Implements IServiceQuoteLine.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Public Property UnitOfMeasure() As Integer Implements IServiceQuoteLine.UnitOfMeasure
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Public Property Project() As Integer Implements IServiceQuoteLine.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property Quantity() As Decimal Implements IServiceQuoteLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property BaseQuantity() As Decimal Implements IServiceQuoteLine.BaseQuantity
            Get
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' No unit conversion here; the stock line type overrides the factor.
        ''' </summary>
        Public Overridable ReadOnly Property UnitOfMeasureFactor() As Decimal Implements IServiceQuoteLine.UnitOfMeasureFactor
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property Tax() As Decimal Implements IServiceQuoteLine.Tax
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Public Property TaxCode() As Integer Implements IServiceQuoteLine.TaxCode
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Public Property TransactionNumber() As String Implements IServiceQuoteLine.TransactionNumber
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

        Public Property UnitCharge() As Decimal Implements IServiceQuoteLine.UnitCharge
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property UnitCost() As Decimal Implements IServiceQuoteLine.UnitCost
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property Currency() As Integer Implements IServiceQuoteLine.Currency
            Get
                Return BaseCurrencyDetails.Id
            End Get
        End Property

        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        Public Property ExchangeRate() As Decimal Implements IServiceQuoteLine.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        Public Property ExchangeRateIsFixed() As Boolean Implements IServiceQuoteLine.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value, NoAccessBehavior.SuppressException)
            End Set
        End Property

        Public ReadOnly Property SystemExchangeRate() As Decimal Implements IServiceQuoteLine.SystemExchangeRate
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
        End Property

        Friend ReadOnly Property BaseTax() As Decimal Implements IServiceQuoteLine.BaseTax
            Get
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        Friend ReadOnly Property BaseUnitCost() As Decimal Implements IServiceQuoteLine.BaseUnitCost
            Get
                Return Decimal.Round(Me.UnitCost.SafeDivide(Me.ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property BaseCost() As Decimal Implements IServiceQuoteLine.BaseCost
            Get
                Return Decimal.Round(Me.Cost.SafeDivide(Me.ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Nothing while the line is not held by a ServiceQuoteLineList.
        ''' </summary>
        Protected ReadOnly Property RootParent() As ServiceQuote
            Get
                Return TryCast(Parent, ServiceQuoteLineList)?.RootParent
            End Get
        End Property

        Protected ReadOnly Property ParentProcessed() As Boolean Implements IServiceQuoteLine.ParentProcessed
            Get
                Return (RootParent?.IsProcessed).GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property UseForeignExchange() As Boolean Implements IServiceQuoteLine.UseForeignExchange
            Get
                ' Quote lines are held in base currency.
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property AllowEditCost() As Boolean Implements IServiceQuoteLine.AllowEditCost
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A quote line is used once a service action line names it as its source.
        ''' </summary>
        Public ReadOnly Property LineUsed() As Boolean
            Get
                If IsNew Then Return False
                Return ScalarCommand.RecordExists("SELECT NULL FROM [sv].[ServiceActionLine] WHERE SourceLineId = @Id AND SourceDocumentType = @Type",
                                                  New Dictionary(Of String, Object) From {{"@Id", Id}, {"@Type", TransactionType.ServiceQuote.ToString("g")}})
            End Get
        End Property

        Public Property LabourRate() As Integer Implements IServiceQuoteLine.LabourRate
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property

        Public ReadOnly Property LabourRateDetails() As LabourRateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(Me.LabourRate)
            End Get
        End Property

        Public Property LabourType() As Integer Implements IServiceQuoteLine.LabourType
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property

        Public ReadOnly Property LabourTypeDetails() As LabourTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourTypeDetailInfo)(Me.LabourType)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, IServiceQuoteLine.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region "Methods"

        Private Sub IServiceQuoteLine_TemplatePopulateLineData(line As ServiceActionTemplateLine, dfProject As TransactionLevelMethod) Implements IServiceQuoteLine.TemplatePopulateLineData

            Account = line.Account
            Description = line.Description
            Notes = line.Notes

            If Me.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByLine AndAlso line.Project <> 0 Then
                Project = line.Project
            End If

            If CanWriteProperty(NameOf(Location)) Then Location = line.Location
            If CanWriteProperty(NameOf(UnitOfMeasure)) Then UnitOfMeasure = line.UnitOfMeasure
            If CanWriteProperty(NameOf(Quantity)) Then Quantity = line.Quantity

            If CanWriteProperty(NameOf(LabourType)) AndAlso line.CanWriteProperty(NameOf(LabourType)) Then LabourType = line.LabourType
            If CanWriteProperty(NameOf(LabourRate)) AndAlso line.CanWriteProperty(NameOf(LabourRate)) Then LabourRate = line.LabourRate

            If CanWriteProperty(NameOf(Cost)) AndAlso line.CanWriteProperty(NameOf(Cost)) Then Cost = line.Cost
            If CanWriteProperty(NameOf(Charge)) AndAlso line.CanWriteProperty(NameOf(Charge)) Then Charge = line.Charge
            If CanWriteProperty(NameOf(UnitCost)) AndAlso line.CanWriteProperty(NameOf(UnitCost)) Then UnitCost = line.UnitCost
            If CanWriteProperty(NameOf(UnitCharge)) AndAlso line.CanWriteProperty(NameOf(UnitCharge)) Then UnitCharge = line.UnitCharge

            If CanWriteProperty(NameOf(TaxCode)) AndAlso line.CanWriteProperty(NameOf(TaxCode)) Then TaxCode = line.TaxCode
            If CanWriteProperty(NameOf(Project)) AndAlso line.CanWriteProperty(NameOf(Project)) Then Project = line.Project
        End Sub

        ''' <summary>
        ''' Base quantity of the same product at the location on the quote's earlier lines.
        ''' </summary>
        Protected Function GetStockUsedForLocation(ByVal locationId As Integer) As Decimal
            If Parent Is Nothing Then Return 0D
            Return DirectCast(Parent, ServiceQuoteLineList).Where(Function(obj) obj.LineNo < Me.LineNo AndAlso obj.LineType = ServiceLineType.IC AndAlso obj.Location = locationId AndAlso obj.Account = Me.Account).Sum(Function(obj) obj.BaseQuantity)
        End Function

        Protected Friend Overridable Sub RunLineValidationRefreshRules()
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        Private Sub IServiceQuoteLine_ValidateNewLine() Implements IServiceQuoteLine.ValidateNewLine
            Me.RunLineValidationRefreshRules()
        End Sub

#End Region

#Region "Biz Rules"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName
                Case _AssemblyProperty.Name, _UnitOfMeasureProperty.Name, _LocationProperty.Name,
                     _TaxProperty.Name, _TransactionNumberProperty.Name,
                     _LabourRateProperty.Name, _LabourTypeProperty.Name
                    Return False

                Case _TaxCodeProperty.Name
                    Return RootParent Is Nothing OrElse RootParent.AllowWrite

                Case _CostProperty.Name, _UnitCostProperty.Name
                    Return (RootParent Is Nothing OrElse RootParent.AllowWrite) AndAlso AllowEditCost

                Case Else
                    If RootParent IsNot Nothing AndAlso Not RootParent.AllowWrite Then Return False
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
            ' Cost rules (6) run before the charge rules (7).
            ValidationRules.AddRule(AddressOf ChargeUpdated, _UnitChargeProperty, 7)
            ValidationRules.AddRule(AddressOf ChargeUpdated, _ChargeProperty, 7)
            ValidationRules.AddRule(AddressOf ChargeUpdated, _QuantityProperty, 7)
            ValidationRules.AddRule(AddressOf CostUpdated, _UnitCostProperty, 6)
            ValidationRules.AddRule(AddressOf CostUpdated, _CostProperty, 6)
            ValidationRules.AddRule(AddressOf CostUpdated, _QuantityProperty, 6)
        End Sub

        Protected Shared Function ValueRequired(ByVal target As ServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim RuleCheck As New Platform.Validation.RequiredAttribute
            e.Description = RuleCheck.ErrorMessage
            Return RuleCheck.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        Protected Shared Function ChargeUpdated(ByVal target As ServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState Then Return True
            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitChargeProperty.Name) OrElse e.PropertyName.Equals(_QuantityProperty.Name) Then
                    target.Charge = target.UnitCharge * target.Quantity
                ElseIf e.PropertyName.Equals(_ChargeProperty.Name) Then
                    target.UnitCharge = target.Charge.SafeDivide(target.Quantity, target.UnitCharge)
                End If
            End Using
            Return True
        End Function

        Protected Shared Function CostUpdated(ByVal target As ServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState Then Return True
            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitCostProperty.Name) OrElse e.PropertyName.Equals(_QuantityProperty.Name) Then
                    target.Cost = target.UnitCost * target.Quantity
                ElseIf e.PropertyName.Equals(_CostProperty.Name) Then
                    target.UnitCost = target.Cost.SafeDivide(target.Quantity, target.UnitCost)
                End If
            End Using
            Return True
        End Function

        Private Shared Function ProjectRequired(ByVal target As ServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByLine AndAlso target.Project = 0 Then
                e.Description = "A project is required"
                Return False
            Else
                Return CommonRules.ValidProject(target, e)
            End If
        End Function

#End Region

#Region "Transaction Interface"

        Private Sub ITransactionLine_DoProcess() Implements ITransactionLine.DoProcess
        End Sub

        Friend Sub MarkAsDirty()
            MarkDirty(True)
        End Sub

        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkAsDirty()
        End Sub

        Private Function ITransactionLine_Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim newLine As ServiceQuoteLine = MyBase.Clone
            newLine.LoadProperty(_IdProperty, GetNextId())
            newLine.MarkNew()
            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

#End Region

#Region "Data Access"

        Protected Sub New()
            DisableIEditableObject = True
        End Sub

        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            OnFetch(edr, IsPosted)
        End Sub

        Protected Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityProperty, Decimal.One)
            LoadProperty(_ExchangeRateProperty, Decimal.One)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ServiceQuoteLine).Name, 0))
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' A line made from another (the previous line, or the line whose type was swapped) takes
        ''' a copy of its extended properties only, as the service action line does.
        ''' </summary>
        Protected Sub Child_Create(ByVal source As ServiceQuoteLine)
            Child_Create()
            If source?.ExtendedProperties IsNot Nothing Then
                LoadProperty(_ExtendedPropertiesProperty, source.ExtendedProperties.Clone)
            End If
        End Sub

        ''' <summary>
        ''' Account holds the staff member (LB), the product (IC) or the ledger account (GL).
        ''' </summary>
        Protected Overridable Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            LoadProperty(_IdProperty, edr.GetInteger("ServiceQuoteLineId"))
            LoadProperty(_LineTypeProperty, edr.GetEnum(Of ServiceLineType)("ServiceLineTypeId"))

            Select Case LineType
                Case ServiceLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                Case ServiceLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_AssemblyProperty, edr.GetInteger("AssemblyId"))
                Case ServiceLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
            End Select

            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("ForeignUnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("ForeignCost"))
            LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))
            LoadProperty(_BaseTaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_ExchangeRateIsFixedProperty, edr.GetBoolean("ExchangeRateIsFixed"))
            LoadProperty(_ExchangeRateProperty, edr.GetDecimal("ExchangeRate"))
            LoadProperty(_SystemExchangeRateProperty, edr.GetDecimal("SystemExchangeRate"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ServiceQuoteLine).Name, Id))
        End Sub

        Protected Sub OnInsertUpdate(ByVal parent As ServiceQuote, ByVal IsPosted As Boolean)

            ' A line with no Account is not saved.
            If Account = 0 Then Exit Sub

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceQuoteLine]"

                    Dim IdParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ServiceQuoteLineId", Id)
                    IdParameter.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@ServiceQuoteId", parent.Id)
                    cmd.Parameters.AddWithValue("@ServiceLineTypeId", LineType)

                    Select Case LineType
                        Case ServiceLineType.GL
                            cmd.Parameters.AddWithValue("@AccountId", Account)
                        Case ServiceLineType.LB
                            cmd.Parameters.AddWithValue("@StaffId", Account)
                            cmd.Parameters.AddWithValue("@LabourRateId", LabourRate)
                            cmd.Parameters.AddWithValue("@LabourTypeId", LabourType)
                        Case ServiceLineType.IC
                            cmd.Parameters.AddWithValue("@ProductId", Account)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            cmd.Parameters.AddWithValue("@AssemblyId", Assembly)
                    End Select

                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@TransactionNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@UnitCharge", UnitCharge)
                    cmd.Parameters.AddWithValue("@TaxCodeId", TaxCode)
                    cmd.Parameters.AddWithValue("@CurrencyId", Currency)

                    Select Case parent.Defaults.SV.ProjectLevel
                        Case TransactionLevelMethod.ByHeader
                            cmd.Parameters.AddWithValue("@ProjectId", parent.Project)
                        Case TransactionLevelMethod.ByLine
                            cmd.Parameters.AddWithValue("@ProjectId", Project)
                        Case TransactionLevelMethod.None
                            cmd.Parameters.AddWithValue("@ProjectId", DBNull.Value)
                    End Select

                    cmd.Parameters.AddWithValue("@Charge", Charge)
                    cmd.Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost)
                    cmd.Parameters.AddWithValue("@Cost", Me.BaseCost)
                    cmd.Parameters.AddWithValue("@Tax", Me.BaseTax)
                    cmd.Parameters.AddWithValue("@ForeignUnitCost", UnitCost)
                    cmd.Parameters.AddWithValue("@ForeignCost", Cost)
                    cmd.Parameters.AddWithValue("@ForeignTax", Tax)
                    cmd.Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    cmd.ExecuteNonQuery()

                    If Me.IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(IdParameter.Value))
                    End If

                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using

        End Sub

        Protected Sub OnDeleteSelf(ByVal parent As ServiceQuote)
            If parent.IsProcessed AndAlso Not parent.AllowWrite Then Exit Sub
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceQuoteLine]"
                    cmd.Parameters.AddWithValue("@ServiceQuoteLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
