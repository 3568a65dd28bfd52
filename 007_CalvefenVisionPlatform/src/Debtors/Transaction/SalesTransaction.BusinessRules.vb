' Registers the validation rules of a generic sales transaction and holds the shared rule methods
' they call. AddBusinessRules ties each rule to a property with a priority: guards at -4 and
' value-update rules at -1 and 0 run ahead of checks at 1, 2, 3, 5, 10 and 50, and dependent
' properties make a change in one property re-run the rules of another. Several rules act only in
' a given RuleState (OnCalculate, OnFetch, OnUpdate), and several pass at once on a processed
' transaction. Each rule returns False with e.Description, and sometimes e.Severity, set to report
' a broken rule, and True otherwise.
Namespace Debtors.Transaction
  Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), L As Csla.BusinessListBase(Of L, C), C As {ISalesTransactionLine, Core.Transaction.ICheckRules})
    Inherits Core.Transaction.CalvefenTransactionBase(Of T, L, C)
    Implements ISalesTransaction,
               Core.ExtendedProperties.IExtendedProperty,
               Core.Transaction.IForeignExchange,
               Core.Transaction.ITransactionDocument,
               Core.ICloneAsNew,
               Common.Transaction.IMaterials

    Protected Overrides Sub AddBusinessRules()
      ' The base class registers its rules first; the rules below are added on top of them for the
      ' same properties.
      MyBase.AddBusinessRules()

      '-4 We need to put it in the list of rules that are checkced even when not dirty
      ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _LocationProperty, -4)
      ' The same -4 guard is placed on analysis code, project and sales representative so that, on
      ' a processed transaction that still allows writing, their later rules are skipped while the
      ' unit value field is clean.
      ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _AnalysisCodeProperty, -4)
      ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _ProjectProperty, -4)
      ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _SalesRepresentativeProperty, -4)

      'priority 0 - default or calculate or display data for rule alteration of other values
      ValidationRules.AddRule(Of T)(AddressOf TransactionDateUpdated, _TransactionDateProperty, 0)
      ValidationRules.AddRule(Of T)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
      ValidationRules.AddRule(Of T)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of T)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
      ValidationRules.AddRule(Of T)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of T)(AddressOf SalesRepresentativeValueUpdated, _SalesRepresentativeProperty, 0)
      ValidationRules.AddRule(Of T)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

      ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
      ValidationRules.AddRule(Of T)(AddressOf NewFromPriceWarning, _DiscountPercentageProperty)
      ValidationRules.AddRule(Of T)(AddressOf Validation.CommonRules.ValidLocation, _LocationProperty)
      ValidationRules.AddRule(Of T)(AddressOf DeliveryDateValid, _DeliveryDateProperty)

      ValidationRules.AddRule(Of T)(AddressOf OrderCustomerValidated, _OrderCustomerProperty, 1)
      ' The -1 update rule runs before the priority 1 validation of the same customer, so the
      ' validation sees the values the update has set.
      ValidationRules.AddRule(Of T)(AddressOf OrderCustomerValueUpdated, _OrderCustomerProperty, -1)
      ValidationRules.AddRule(Of T)(AddressOf DeliveryCustomerValidated, _DeliveryCustomerProperty, 1)
      ValidationRules.AddRule(Of T)(AddressOf DeliveryCustomerValueUpdated, _DeliveryCustomerProperty, -1)
      ValidationRules.AddRule(Of T)(AddressOf InvoiceCustomerValidated, _InvoiceCustomerProperty, 1)
      ValidationRules.AddRule(Of T)(AddressOf ReferenceRequired, _ReferenceProperty)
      ' Changing the order or delivery customer re-runs ReferenceRequired.
      ValidationRules.AddDependentProperty(_OrderCustomerProperty, _ReferenceProperty)
      ValidationRules.AddDependentProperty(_DeliveryCustomerProperty, _ReferenceProperty)
      ValidationRules.AddRule(Of T)(AddressOf ExchangeRateChanged, _ExchangeRateProperty)
      ValidationRules.AddRule(Of T)(AddressOf DeliveryMethodUpdated, _DeliveryMethodProperty)
      'show an error if there are any dead Customer links on the account hierarchy
      ValidationRules.AddRule(Of T)(AddressOf CustomerValidated, _OrderCustomerProperty, 2)
      ValidationRules.AddRule(Of T)(AddressOf CustomerValidated, _DeliveryCustomerProperty, 2)
      ValidationRules.AddRule(Of T)(AddressOf CustomerValidated, _InvoiceCustomerProperty, 2)
      '3 - full validation
      ValidationRules.AddRule(Of T)(AddressOf DeliveryAccountRequired, _DeliveryCustomerProperty, 3)
      ValidationRules.AddRule(Of T)(AddressOf InvoiceAccountRequired, _InvoiceCustomerProperty, 3)

      'priority 0 - default or calculate or display data for rule alteration of other values
      ValidationRules.AddRule(Of T)(AddressOf PriceEntryModeChanged, _PriceEntryModeProperty, 0)
      ' Priority 5 puts the zero-total warning after the other Lines rules; the next two lines
      ' re-run Lines rules when the invoice or delivery customer changes.
      ValidationRules.AddRule(Of T)(AddressOf ZeroValueTotalWarning, _LinesProperty, 5)
      ValidationRules.AddDependentProperty(_LinesProperty, _ProjectProperty)
      ValidationRules.AddDependentProperty(_InvoiceCustomerProperty, _LinesProperty)
      ValidationRules.AddDependentProperty(_DeliveryCustomerProperty, _LinesProperty)

      'Tax number rule:
      ValidationRules.AddRule(Of T)(AddressOf ValidTaxNumber, _TaxNumberProperty)

      'Show error messages from the customer (based on the customer field on the referenced customer) on the other 
      ValidationRules.AddDependentProperty("OrderCustomer", "Customer")
      ValidationRules.AddDependentProperty("DeliveryCustomer", "Customer")
      ValidationRules.AddDependentProperty("InvoiceCustomer", "Customer")
      ValidationRules.AddDependentProperty("Lines", "Customer")
      ValidationRules.AddRule(Of T)(AddressOf DisplayCustomerBrokenRules, "Customer", 10)

      ' Priority 50 makes the serial number scan the last rule for Lines.
      ValidationRules.AddRule(Of T)(AddressOf DuplicateSerialNumbersExist, "Lines", 50)
    End Sub

    ''' <summary>
    ''' Registered at -4, this runs before the other rules on its property; setting StopProcessing
    ''' makes the rule engine skip the later rules for that property. The dirty check is on the unit
    ''' value field, found by name among the registered properties, and First throws if no such
    ''' property is registered. It always returns True, so it never breaks a rule itself.
    ''' </summary>
    Private Shared Function IgnoreRulesWhenNotDirty(target As T, e As Csla.Validation.RuleArgs) As Boolean

      'When a processed transaction is edited, we can only allow limited changes.
      'Therefore ignore all other rule changes when not dirty as they fog up the features that were specifically enabled
      If target.IsProcessed AndAlso target.AllowWriteAfterProcess AndAlso Not target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties.First(Function(p) p.Name = _UnitValueProperty.Name)) Then
        e.StopProcessing = True
      End If

      Return True
    End Function

    Private Shared Function DuplicateSerialNumbersExist(target As T, e As Csla.Validation.RuleArgs) As Boolean
      ' Runs only when fetching or updating, not on every edit.
      If target.RuleState = Validation.ValidationRuleState.OnFetch OrElse target.RuleState = Validation.ValidationRuleState.OnUpdate Then
        Dim SB As Text.StringBuilder = New Text.StringBuilder
        ' Maps each serial number identity to the first line number it was seen on, so later hits
        ' can name that line.
        Dim LineTracking As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

        For Each Line As ISalesTransactionLine In target.Lines
          Dim tracked As Core.Transaction.ITrackingTransactionLine = TryCast(Line, Core.Transaction.ITrackingTransactionLine)
          If tracked?.Tracking IsNot Nothing Then
            For Each Sn In tracked.Tracking?.SerialNumbers
              Try
                LineTracking.Add(If(Sn.SourceId > 0, Sn.SourceId, Sn.Id), Line.LineNo)
              Catch ex As Exception
                SB.AppendLine(String.Format("Line {0} has a duplicate serial number of {1} on line {2}", Line.LineNo, Sn.SerialNumber, LineTracking(If(Sn.SourceId > 0, Sn.SourceId, Sn.Id))))
              End Try
            Next
          End If
        Next

        ' Materials share the same dictionary, so a material serial that clashes with a line
        ' serial is reported as well.
        For Each m In target.Materials
          Dim mLine = TryCast(m, Core.Transaction.ITrackingTransactionLine)

          If mLine.Tracking IsNot Nothing Then
            For Each Sn In mLine.Tracking?.SerialNumbers

              Try
                LineTracking.Add(If(Sn.SourceId > 0, Sn.SourceId, Sn.Id), m.ManufactureTransactionLineNo)
              Catch ex As Exception
                SB.AppendLine(String.Format("Materials for line {0} has a duplicate serial number of {1} on line {2}", m.ManufactureTransactionLineNo, Sn.SerialNumber, LineTracking(If(Sn.SourceId > 0, Sn.SourceId, Sn.Id))))
              End Try

            Next
          End If
        Next

        ' Every clash found is joined into one description, and any clash at all breaks the rule.
        If SB.ToString.Length > 0 Then
          e.Description = SB.ToString
          Return False
        End If
      End If
      Return True
    End Function

    Private Shared Function DisplayCustomerBrokenRules(target As T, e As Csla.Validation.RuleArgs) As Boolean
      ' A processed transaction that can't be written to shows nothing here.
      If target.IsProcessed AndAlso Not target.AllowWriteAfterProcess Then
        Return True
      Else
        ' Sorts by Severity (Error before Warning before Information in the rule engine's enum),
        ' then by Description descending. It keeps only broken rules with no property, a non-blank
        ' description and either no rule or a rule of priority 10, and takes the first.
        Dim brokenRule As Csla.Validation.BrokenRule = target.BrokenRulesCollection _
          .OrderBy(Function(p) p.Severity) _
          .ThenByDescending(Function(p) p.Description) _
          .FirstOrDefault(Function(p) p.Property Is Nothing AndAlso Not String.IsNullOrWhiteSpace(p.Description) AndAlso (p.Rule Is Nothing OrElse p.Rule.Priority = 10))
        If brokenRule IsNot Nothing Then
          ' The chosen message and its severity are copied so that they show against Customer.
          e.Description = brokenRule.Description
          e.Severity = brokenRule.Severity
          Return False
        Else
          Return True
        End If
      End If
    End Function

    Private Shared Function NewFromPriceWarning(target As T, e As Csla.Validation.RuleArgs) As Boolean
      If target Is Nothing Then Return True
      ' Only a warning: it flags copied prices but doesn't make the object invalid.
      If target.PricedViaNewFrom Then
        e.Description = "The prices have been copied from the source document. You may need to refresh prices"
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return False
      Else
        Return True
      End If
    End Function

    Private Shared Function ValidTaxNumber(target As T, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Unprocessed transactions pass the tax number to the country rules.
      Return Validation.CountryRules.ValidTaxFileNumber(target, e)
    End Function

    Private Shared Function ZeroValueTotalWarning(target As T, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' With no lines the sum is 0.
      Dim totalValue = Aggregate obj In target.Lines Into Sum(obj.Total)
      If totalValue <= 0 Then
        'only show if value updated transaction is different to transaction qty is non zero
        If Not (From o In target.Lines Where o.Quantity <> 0).Any Then Return True
        e.Description = String.Format("The total value of this transaction is {0}.", If(totalValue < 0, "negative", "zero"))
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return False
      Else
        Return True
      End If
    End Function

    Private Shared Function ExchangeRateChanged(target As T, e As Csla.Validation.RuleArgs) As Boolean
      ' Line updates run only during calculation and when lines exist.
      If target.Lines Is Nothing OrElse target.RuleState <> Validation.ValidationRuleState.OnCalculate Then Return True
      ' The lines are copied into a list first, so each update runs over a fixed snapshot and not
      ' the live collection.
      Dim Lines = (From Line In target.Lines Select Line).ToList

      Lines.ForEach(Sub(obj)
                      obj.UpdatesForExchangeRateChanged()
                    End Sub)
      Return True
    End Function

    Private Shared Function ProjectRequired(target As T, e As Csla.Validation.RuleArgs) As Boolean

      If target.IsProcessed Then Return True
      ' Zero stands for no project; the requirement applies only when projects are forced at
      ' header level.
      If target.Defaults.DR.ForceProject AndAlso target.Defaults.DR.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then  'wow no prompt for line level.. maybe Context() should be refactored out
        'dont check account lines IE no project ..
        If target.Lines.Count <> 0 Then
          ' A project is needed only if at least one line is not a GL line; a transaction of only
          ' GL lines goes on to ValidProject.
          If (From obj In target.Lines Where obj.AccountType <> Core.Enumerations.SalesLineType.GL).Any() Then
            If target.Project = 0 Then
              e.Description = "A project is required"
              Return False
            Else
              Return Validation.CommonRules.ValidProject(target, e)
            End If
          End If
        End If
        Return Validation.CommonRules.ValidProject(target, e)
      End If


      Return Validation.CommonRules.ValidProject(target, e)
    End Function

    Private Shared Function ProjectValueUpdated(target As T, e As Csla.Validation.RuleArgs) As Boolean
      ' Only calculation runs change the header or lines.
      If target.RuleState <> Validation.ValidationRuleState.OnCalculate Then Return True
      ' List-changed events are turned off while lines are edited, and the Finally block restores
      ' the earlier setting even if an edit throws.
      Dim OldValue = target.Lines.RaiseListChangedEvents
      Try
        target.Lines.RaiseListChangedEvents = False
        ' When projects are not kept at header level, the header project is cleared to 0.
        If target.Defaults.DR.ProjectLevel <> Core.Enumerations.TransactionLevelMethod.ByHeader Then
          If target.Project = 0 Then
          Else
            target.Project = 0
          End If
          Return True
        End If

        If target.Defaults.DR.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then
          'this should be a list of target.LineItems
          For Each lineItem In target.Lines
            If lineItem.Project <> target.Project Then
              lineItem.Project = target.Project
            End If
          Next
          Return True
        End If
      Finally
        target.Lines.RaiseListChangedEvents = OldValue
      End Try
    End Function

    Private Shared Function AnalysisCodeRequired(target As T, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True

      ' When forced at header level, an analysis code of 0 breaks the rule; otherwise, or when
      ' set, the code is checked against the customer's analysis codes.
      If target.Defaults.DR.ForceAnalysisCode AndAlso target.Defaults.DR.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then 'wow no prompt for line level.. maybe Context() should be refactored out
        If target.AnalysisCode = 0 Then
          e.Description = "An analysis code is required"
          Return False
        End If
      End If

      Return Validation.CommonRules.ValidCustomerAnalysisCode(target, e)
    End Function

  End Class
End Namespace
