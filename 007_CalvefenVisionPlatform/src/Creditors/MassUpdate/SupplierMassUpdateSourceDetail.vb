' Loads the suppliers that match a set of filters for a bulk change and checks each one against
' the change about to be made. SupplierSourceDetailList.GetList runs a stored procedure with the
' filter strings as table parameters. For each returned row it builds a SupplierSourceDetail
' through GetObject, passing along the name of the column being changed and the new value. Each
' row keeps those two values, loads its columns, marks itself included and then runs its
' validation rules, which may clear Include and attach an error or a warning. Every row value is
' read-only except Include, so the caller can only choose which suppliers take part in the update.
Imports Csla
Imports Csla.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.MassUpdate

''' <summary>
''' One supplier row offered to a bulk change: a read-only snapshot of the supplier's settings plus
''' an Include flag, judged by rules that depend on which column is being changed and to what value.
''' Properties marked with MassUpdateParameter carry a control type name, and for enumerations also
''' the enumeration type.
''' </summary>
<Serializable()>
Public Class SupplierSourceDetail
    Inherits CalvefenGeneralBusinessBase(Of SupplierSourceDetail)
    Implements ISourceDetail

#Region " Properties "

    ''' <summary>
    ''' Each property is a CSLA managed property: the shared PropertyInfo is the key that
    ''' GetProperty, LoadProperty and SetProperty use, and the lambda ties the key to the property's
    ''' name.
    ''' </summary>
    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)

    ''' <summary>
    ''' Loaded from the GroupId column. A bulk change to "GroupId" is judged by
    ''' CheckTransactionsAndCurrency.
    ''' </summary>
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SupplierGroupLookUpEdit")>
    Public ReadOnly Property Group() As Integer
        Get
            Return GetProperty(_GroupProperty)
        End Get
    End Property

    ''' <summary>
    ''' Read only by CheckTransactionsAndCurrency, which compares it with the bulk target value
    ''' converted to an Integer.
    ''' </summary>
    Private Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CurrencyId)
    Public ReadOnly Property CurrencyId() As Integer
        Get
            Return GetProperty(_CurrencyIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    ''' <summary>
    ''' Loaded from the Code column.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements ISourceDetail.Code
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    ''' <summary>
    ''' Loaded from the Name column, not a column called Description.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements ISourceDetail.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Loaded from SupplierId. The rules use it as the supplier key in the back-to-back query and
    ''' in the transactions check.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ISourceDetail.Id
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    ''' <summary>
    ''' The only writable property. Child_Fetch sets it to True, and rules may clear it. Setting it
    ''' through this setter goes through SetProperty, so the rules attached to _IncludeProperty run
    ''' again.
    ''' </summary>
    Public Property Include() As Boolean Implements ISourceDetail.Include
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)
    Public ReadOnly Property ReferenceNumberRequired() As Boolean
        Get
            Return GetProperty(_ReferenceNumberRequiredProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)

    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit")>
    Public ReadOnly Property SortCode() As Integer
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of AccountingMethod) = RegisterProperty(Of AccountingMethod)(Function(c) c.AccountingMethod)

    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(AccountingMethod))>
    Public ReadOnly Property AccountingMethod() As AccountingMethod
        Get
            Return GetProperty(_AccountingMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TradingTerms)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit")>
    Public ReadOnly Property TradingTerms() As Integer
        Get
            Return GetProperty(_TradingTermsProperty)
        End Get
    End Property

    Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of SupplierTaxStatus) = RegisterProperty(Of SupplierTaxStatus)(Function(c) c.TaxStatus)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(SupplierTaxStatus))>
    Public ReadOnly Property TaxStatus() As SupplierTaxStatus
        Get
            Return GetProperty(_TaxStatusProperty)
        End Get
    End Property

    Private Shared ReadOnly _CreditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)
    Public ReadOnly Property CreditLimit() As Decimal
        Get
            Return GetProperty(_CreditLimitProperty)
        End Get
    End Property

    Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
    Public ReadOnly Property PromptPaymentDiscount() As Decimal
        Get
            Return GetProperty(_PromptPaymentDiscountProperty)
        End Get
    End Property

    Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
    Public ReadOnly Property PromptPaymentText() As String
        Get
            Return GetProperty(_PromptPaymentTextProperty)
        End Get
    End Property

    ''' <summary>
    ''' Rules watch this property only through the full CheckRules call at the end of Child_Fetch,
    ''' because the property has no setter.
    ''' </summary>
    Private Shared ReadOnly _WithholdingMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(c) c.WithholdingMethod)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(WithholdingAmountWithheldMethod))>
    Public ReadOnly Property WithholdingMethod As WithholdingAmountWithheldMethod
        Get
            Return GetProperty(_WithholdingMethodProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingRate)
    Public ReadOnly Property WithholdingRate As Decimal
        Get
            Return GetProperty(_WithholdingRateProperty)
        End Get
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)
    Public ReadOnly Property VoluntaryAmountWithheldUsed As Boolean
        Get
            Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
        End Get
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)
    Public ReadOnly Property VoluntaryAmountWithheldRate As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldRateProperty)
        End Get
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)
    Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)
    Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
    Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
    Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AnalysisCodeLookUpEdit")>
    Public ReadOnly Property AnalysisCode() As Integer
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayments)
    Public ReadOnly Property BlockInvoicePayments As Boolean
        Get
            Return GetProperty(_BlockInvoicePaymentsProperty)
        End Get
    End Property

#End Region


#Region " Business Logic "

    ''' <summary>
    ''' Held per instance. Child_Fetch stores the values passed to GetObject, and the rules read
    ''' them on every later run of this row.
    ''' </summary>
    Private _propertyToChange As String
    ''' <summary>
    ''' Typed as Object because its meaning depends on the column being changed: the rules read it
    ''' as a Boolean for "IsActive" and as an Int32 for "GroupId".
    ''' </summary>
    Private _targetValueToChangeTo As Object

    ''' <summary>
    ''' Two rules watch Include and one watches WithholdingMethod. All three read _propertyToChange,
    ''' so they only give sensible results after Child_Fetch has stored it.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of SupplierSourceDetail)(AddressOf CheckTransactionsAndCurrency, _IncludeProperty)
        ValidationRules.AddRule(Of SupplierSourceDetail)(AddressOf CheckValidWithholdingTaxMethod, _WithholdingMethodProperty)
        ValidationRules.AddRule(Of SupplierSourceDetail)(AddressOf SupplierBackToBackOrderingCheck, _IncludeProperty)

    End Sub

    ''' <summary>
    ''' Blocks deactivating a supplier that any active product, plain or structured, names as its
    ''' back-to-back supplier with a non-zero ordering method. _propertyToChange must not be Nothing
    ''' here, because Equals is called on it directly.
    ''' </summary>
    Private Shared Function SupplierBackToBackOrderingCheck(target As SupplierSourceDetail, e As RuleArgs) As Boolean
        ' Acts only when the change is exactly "IsActive", the row is still included and the
        ' target converts to False. Convert.ToBoolean turns Nothing into False, so a Nothing
        ' target counts as deactivating.
        If target._propertyToChange.Equals("IsActive") AndAlso target.Include AndAlso Convert.ToBoolean(target._targetValueToChangeTo) = False Then
            ' RecordExists reports whether the query returns any row. The two halves of the UNION
            ' check ProductSupplier/Product and StructuredProductSupplier/StructuredProduct, and
            ' both placeholders take the same Id. For example, supplier 42 linked as back-to-back
            ' supplier to an active product with method 2 yields a row, so the rule fails.
            Dim results As Boolean = ScalarCommand.RecordExists(String.Format("SELECT  NULL FROM [cr].[Supplier] S
										LEFT OUTER JOIN [ic].[ProductSupplier] PS On PS.SupplierId = S.SupplierId
										LEFT OUTER JOIN [ic].[Product] P On P.ProductId = PS.ProductId
										WHERE S.SupplierId = {0} And PS.IsBackToBackSupplier = 1 And P.BackToBackOrderingMethodId <> 0 And P.IsActive = 1
										UNION
										Select NULL FROM [cr].[Supplier] S
										LEFT OUTER JOIN [ic].[StructuredProductSupplier] PS On PS.SupplierId = S.SupplierId
										LEFT OUTER JOIN [ic].[StructuredProduct] P On P.StructuredProductId = PS.StructuredProductId
										WHERE S.SupplierId = {1} And PS.IsBackToBackSupplier = 1 And P.BackToBackOrderingMethodId <> 0 And P.IsActive = 1", target.Id, target.Id))
            ' On a match the row gets an error and is dropped. Clearing Include through the setter
            ' runs the Include rules again, and with Include now False this rule returns True on
            ' that run.
            If results Then
                e.Description = "Cannot set supplier to inactive as it is used for Back to back ordering."
                e.Severity = RuleSeverity.Error
                target.Include = False
                Return False
            Else
                Return True
            End If
        End If

        ' A change to any other column, or a row already excluded, passes this rule.
        Return True
    End Function

    ''' <summary>
    ''' Stops moving a supplier to a group in another currency once the supplier has transactions,
    ''' and only warns when it has none.
    ''' </summary>
    Private Shared Function CheckTransactionsAndCurrency(target As SupplierSourceDetail, e As RuleArgs) As Boolean

        ' The rule does nothing unless rules run in the property-changed state and the bulk change is to
        ' "GroupId", matched exactly.
        If target.RuleState = Validation.ValidationRuleState.PropertyHasChanged AndAlso target._propertyToChange.Equals("GroupId") Then
            ' The target value is converted with Convert.ToInt32, so Nothing becomes 0. For
            ' example, a target of 5 against CurrencyId 3 differs and goes on to the transactions
            ' check, while a target of 3 passes at once.
            If Convert.ToInt32(target._targetValueToChangeTo) <> target.CurrencyId Then
                ' With transactions, the row gets an error and is dropped. LoadProperty clears
                ' Include without raising a property change, so the Include rules are not run
                ' again from inside this rule.
                If HasTransactionsRule.TransactionsExist(GetType(Supplier), target.Id) Then
                    e.Description = "Cannot change to selected group as it uses a different currency and transactions exist for this supplier."
                    target.LoadProperty(_IncludeProperty, False)
                    e.Severity = RuleSeverity.Error
                    Return False
                Else
                    ' Without transactions, an included row gets a warning only and stays
                    ' included. An excluded row passes silently.
                    If target.Include Then
                        e.Description = "Supplier group uses a different currency to the current group for this supplier."
                        e.Severity = RuleSeverity.Warning
                        Return False
                    End If
                End If
            End If
        End If
        ' Reached when the gate is not met or the values match.
        Return True
    End Function

    ''' <summary>
    ''' Refuses a bulk change of "WithholdingRate" for a supplier whose withholding method is None,
    ''' because the rate has no effect without a method. The row then gets an error and Include is
    ''' cleared through the setter.
    ''' </summary>
    Private Shared Function CheckValidWithholdingTaxMethod(target As SupplierSourceDetail, e As RuleArgs) As Boolean
        If target._propertyToChange.Equals("WithholdingRate") AndAlso target.WithholdingMethod = WithholdingAmountWithheldMethod.None Then
            e.Description = "Cannot update Withholding Tax Rate as Withholding Tax Method is not set."
            e.Severity = RuleSeverity.Error
            target.Include = False
            Return False
        End If
        ' Every other change, or any method other than None, passes.
        Return True
    End Function

#End Region

#Region " Data Access & Factory Methods "

    ''' <summary>
    ''' Private, so rows are created only through GetObject and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Creates a ready to use instance of <see cref="SupplierSourceDetail"/> from the data in the supplied Data Reader. 
    ''' </summary> 
    ''' <param name="propertyToChange">The property that is to be changed, used in validation</param>
    ''' <param name="targetValueToChangeTo">Value that is being bulk changed</param>
    ''' <returns>A ready to use instance of <see cref="SupplierSourceDetail"/></returns>
    Friend Shared Function GetObject(propertyToChange As String, edr As ExtendedSafeDataReader, targetValueToChangeTo As Object) As SupplierSourceDetail
        ' The arguments are passed in Child_Fetch's parameter order (reader, column name, target
        ' value), which differs from GetObject's own order. The data portal picks Child_Fetch by
        ' these arguments, so the two must stay in step.
        Return DataPortal.FetchChild(Of SupplierSourceDetail)(edr, propertyToChange, targetValueToChangeTo)
    End Function

    ''' <summary>
    ''' Populates a new instance of <see cref="SupplierSourceDetail"/> from the supplied Data Reader.
    ''' </summary> 
    ''' <param name="edr">An open Data Reader.</param>

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, propertyToChange As String, targetValueToChangeTo As Object)
        ' Both values are stored before the rules run at the end of the fetch, because the rules
        ' read them.
        _propertyToChange = propertyToChange
        _targetValueToChangeTo = targetValueToChangeTo
        With edr
            ' Column names must match what the stored procedure in
            ' SupplierSourceDetailList.Child_Fetch returns. The reader is read at its current row,
            ' so the caller must already have advanced it with Read.
            LoadProperty(_GroupProperty, .GetInteger("GroupId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_DescriptionProperty, .GetString("Name"))
            LoadProperty(_IdProperty, .GetInteger("SupplierId"))
            ' Every fetched row starts included. LoadProperty sets it without running rules, so
            ' the rules only judge the row at the CheckRules call below.
            LoadProperty(_IncludeProperty, True)
            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
            ' The stored Integer id is converted into the enumeration type. The same is done for
            ' TaxStatus and WithholdingMethod.
            LoadPropertyConvert(Of AccountingMethod, Integer)(_AccountingMethodProperty, .GetInteger("AccountingMethodId"))
            LoadProperty(_TradingTermsProperty, .GetInteger("TradingTermId"))
            LoadProperty(_CreditLimitProperty, .GetDecimal("CreditLimit"))
            LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
            LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
            LoadPropertyConvert(Of SupplierTaxStatus, Integer)(_TaxStatusProperty, .GetInteger("TaxStatusId"))
            LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
            LoadPropertyConvert(Of WithholdingAmountWithheldMethod, Integer)(_WithholdingMethodProperty, .GetInteger("WithholdingMethodId"))
            LoadProperty(_WithholdingRateProperty, .GetDecimal("WithholdingRate"))
            LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
            LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
            LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
            LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
            LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
            LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))
            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
            LoadProperty(_CurrencyIdProperty, .GetInteger("CurrencyId"))
            LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))
        End With

        ' Runs every rule on the fully loaded row. This can clear Include or record errors and
        ' warnings before the row reaches the list. CheckTransactionsAndCurrency acts here only if
        ' RuleState reports PropertyHasChanged at this point.
        ValidationRules.CheckRules()
    End Sub


#End Region

End Class

''' <summary>
''' The set of candidate suppliers for one bulk change. Each child is built and validated as it is
''' read from the database.
''' </summary>
<Serializable()>
Public Class SupplierSourceDetailList
    Inherits BusinessListBase(Of SupplierSourceDetailList, SupplierSourceDetail)

#Region " Shared Methods "

    ''' <summary>
    ''' Creates and populates a new list of <see cref="SupplierSourceDetail"/>
    ''' </summary>
    ''' <returns>A ready to use instance of <see cref="SupplierSourceDetailList"/></returns>
    Public Shared Function GetList(propertyToChange As String, groups As String, sortCodes As String, accountingMethods As String, tradingTerms As String, withholdingMethod As String, AnalysisCodesFilter As String, taxStatus As String, targetValueToChangeTo As Object) As SupplierSourceDetailList
        ' Forwards every argument in the same order as Child_Fetch's parameters, which the data
        ' portal needs to find that method. The filter passed as AnalysisCodesFilter arrives there
        ' as analysisCodeId.
        Return DataPortal.FetchChild(Of SupplierSourceDetailList)(propertyToChange, groups, sortCodes, accountingMethods, tradingTerms, withholdingMethod, AnalysisCodesFilter, taxStatus, targetValueToChangeTo)
    End Function

#End Region

#Region " Data Access / Factory Methods "

    ''' <summary>
    ''' Populates a new list of <see cref="SupplierSourceDetail"/> from the database.
    ''' </summary>
    Private Sub Child_Fetch(propertyToChange As String, groups As String, sortCodes As String, accountingMethods As String, tradingTerms As String, withholdingMethod As String, analysisCodeId As String, taxStatus As String, targetValueToChangeTo As Object)
        ' Turns off list-changed events while rows are added, so bound views are not told about
        ' each row one by one. They are turned back on after the reader is done.
        RaiseListChangedEvents = False

        ' Opens a company connection of the Platform type. The Using blocks close the reader,
        ' command and connection in reverse order.
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cr].[SupplierMassUpdateWizard]"
                ' Each filter string goes to the procedure as a table-valued parameter through the
                ' AddTableParameter extension.
                cmd.Parameters.AddTableParameter("@GroupId", groups)
                cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                cmd.Parameters.AddTableParameter("@AccountingMethodId", accountingMethods)
                cmd.Parameters.AddTableParameter("@TradingTermId", tradingTerms)
                cmd.Parameters.AddTableParameter("@WithholdingMethodId", withholdingMethod)
                cmd.Parameters.AddTableParameter("@AnalysisCodeId", analysisCodeId)
                cmd.Parameters.AddTableParameter("@TaxStatusId", taxStatus)
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    ' One child per returned row, in the order the procedure returns them. Each
                    ' child runs its own rules inside GetObject, so the list holds rows that are
                    ' already judged.
                    While edr.Read()
                        Me.Add(SupplierSourceDetail.GetObject(propertyToChange, edr, targetValueToChangeTo))
                    End While
                End Using
            End Using
        End Using


        ' Turns events back on. No reset notification is raised here, so bound views learn of the
        ' rows only when they next read the list.
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
