Imports Csla.Data
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Debtors.Transaction

  <Serializable()>
  Public Class SalesReturn : Inherits SalesTransaction(Of SalesReturn, SalesReturnLineList, SalesReturnLine)


    ''' <summary>
    ''' Sales orders are the only source type, and only when the license includes the sales orders
    ''' module. Without that right the list is empty. A fresh list is built on each read, so callers
    ''' can change it without affecting other reads.
    ''' </summary>
    Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As List(Of TransactionType)
      Get
        Dim retList As New List(Of TransactionType)
        If LicenseRights.ModuleRights.HasSalesOrders Then
          retList.Add(Enumerations.TransactionType.SalesOrder)
        End If
        Return retList
      End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
      Get
        Return Enumerations.TransactionType.SalesReturn
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowsTracking As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Customer details come from the delivery customer, matching the Customer property below,
    ''' which reads and writes DeliveryCustomer.
    ''' </summary>
    Protected Overrides ReadOnly Property CustomerDetails As CustomerDetailInfo
      Get
        Return Me.DeliveryCustomerDetails
      End Get
    End Property

    ''' <summary>
    ''' Setting Customer writes DeliveryCustomer, so the rules attached to the delivery customer
    ''' property, such as DeliveryCustomerUpdated, apply to it.
    ''' </summary>
    Public Overrides Property Customer As Integer
      Get
        Return Me.DeliveryCustomer
      End Get
      Set(value As Integer)
        Me.DeliveryCustomer = value
      End Set
    End Property

    Protected Overrides Sub DoAfterProcess()
      MyBase.DoAfterProcess()
    End Sub

    ''' <summary>
    ''' All product ids are locked through the procedure before the base rule checks run. Products
    ''' come from stock lines, from Account2 on structured product lines, and from the materials.
    ''' </summary>
    Protected Overrides Sub DoCheckRulesWithLocking()
      ' Ids are gathered in a list first, because lines and materials can name the same product
      ' and duplicates must be removed across both sources.
      Dim prodids = New List(Of Integer)
      Using tDt As New DataTable
        tDt.Columns.Add("ProductId", GetType(Int32))

        ' IC lines contribute Account and SP lines contribute Account2; every other line type
        ' yields 0. For example, an IC line on product 5, an SP line with Account2 7 and a
        ' non-product line give 5, 7 and 0.
        For Each pId In (From ln As ISalesTransactionLine In [Lines]
                         Select If(ln.AccountType = SalesLineType.IC, ln.Account,
                                   If(ln.AccountType = SalesLineType.SP, ln.Account2, 0))).ToList.Distinct.ToList
          prodids.Add(pId)
        Next
        'Locking products
        For Each p In (From mat In Materials
                       Select mat.Product).ToList.Distinct.ToList
          prodids.Add(p)
        Next


        ' A second Distinct merges repeats between lines and materials, and the zero placeholders
        ' are dropped, so each product appears in the table once.
        For Each pId In prodids.Distinct.ToList
          If Not pId = 0 Then
            tDt.Rows.Add(pId)
          End If
        Next

        ' The procedure is only called when at least one product exists; the DataTable travels as
        ' the table-valued parameter @Products. If this call throws, the base rule checks below
        ' never run.
        If tDt.Rows.Count > 0 Then
          Dim args = New Dictionary(Of String, Object)
          args.Add("@Products", tDt)
          ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", args, False)
        End If
      End Using
      MyBase.DoCheckRulesWithLocking()
    End Sub


    ''' <summary>
    ''' Lines rules rerun only when the list itself raised the change with events enabled. The bulk
    ''' methods below switch events off and call PropertyHasChanged once, so they avoid one rule
    ''' pass per line.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
      If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is SalesReturnLineList Then
        CheckRules(_LinesProperty)
      End If
    End Sub

    Protected Overrides Function GetShortTransactionName() As String
      Return "Return"
    End Function

#Region " Backorder Processing "

    ''' <summary>
    ''' Sets every line's return quantity to its net delivered quantity. The Finally block restores
    ''' list events even if a setter throws, then sends one Lines change notification.
    ''' </summary>
    Public Sub ReturnAll()
      Try
        Me.Lines.RaiseListChangedEvents = False
        Me.Lines _
          .ToList() _
          .ForEach(Sub(line)
                     line.QuantityReturn = line.QuantityNetDelivered
                   End Sub)

      Finally
        Me.Lines.RaiseListChangedEvents = True
        Me.PropertyHasChanged(_LinesProperty.Name)
      End Try
    End Sub

    ''' <summary>
    ''' Returns the smaller of invoiced and delivered in the direction of the ordered quantity. With
    ''' ordered 10, invoiced 6 and delivered 8, the check 6 &lt;= 8 returns 6. With ordered -10,
    ''' invoiced -6 and delivered -8, both sides are multiplied by -1, so 6 &lt;= 8 returns -6. An
    ''' ordered quantity of zero counts as positive.
    ''' </summary>
    Public Sub ReturnAllInvoiced()
      Try
        Me.Lines.RaiseListChangedEvents = False
        For Each line As ISalesTransactionLine In Lines
          Dim sign As Integer
          If line.QuantityOrdered < 0 Then
            sign = -1
          Else
            sign = 1
          End If

          If line.QuantityNetInvoiced * sign <= line.QuantityNetDelivered * sign Then
            line.QuantityReturn = line.QuantityNetInvoiced

          Else
            line.QuantityReturn = line.QuantityNetDelivered
          End If
        Next

      Finally
        Me.Lines.RaiseListChangedEvents = True
        Me.PropertyHasChanged(_LinesProperty.Name)
      End Try

    End Sub

    ''' <summary>
    ''' Tries to clear each line's back order quantity to zero. The broken rules are read straight
    ''' after that assignment, and only lines that now have an error on QuantityBackOrder get the
    ''' fallback value computed below.
    ''' </summary>
    Public Sub ClearBackOrderQtys()
      Try
        Me.Lines.RaiseListChangedEvents = False
        Me.Lines.ToList.ForEach(Sub(line)
                                  With line
                                    .QuantityBackOrder = 0

                                    If line.BrokenRulesCollection.Any(Function(p) p.Property = "QuantityBackOrder" AndAlso p.Severity = Csla.Validation.RuleSeverity.Error) Then
                                      ' When the return covers the back-ordered amount, this gives
                                      ' QuantityReturn: backordered 5 and return 8 give 5 - (-3) =
                                      ' 8. Otherwise it gives the remainder: backordered 5 and
                                      ' return 2 give 3.
                                      .QuantityBackOrder = .QuantityBackOrdered - If(.QuantityReturn >= .QuantityBackOrdered, -(.QuantityReturn - .QuantityBackOrdered), .QuantityReturn)
                                    End If
                                  End With
                                End Sub)

      Finally
        Me.Lines.RaiseListChangedEvents = True
        Me.PropertyHasChanged(_LinesProperty.Name)
      End Try

    End Sub

#End Region


    ''' <summary>
    ''' Does nothing for Nothing or when no credit line has a nonzero return quantity. Otherwise it
    ''' builds the header first, because AddNewReturnLine remaps ids in the materials that the
    ''' header cloned. It then copies only the lines with a nonzero return and processes the new
    ''' return.
    ''' </summary>
    Public Shared Sub CreateReturn(Transaction As SalesCredit)
      If Not Transaction Is Nothing Then
        If Transaction.Lines.Cast(Of ISalesTransactionLine).Count(Function(obj) obj.QuantityReturn <> 0) > 0 Then
          Dim newReturn = CreateSalesReturnHeader(Transaction)
          Try
            newReturn.Lines.RaiseListChangedEvents = False
            For Each line As ISalesTransactionLine In Transaction.Lines
              If line.QuantityReturn <> 0 Then
                AddNewReturnLine(newReturn, line)
              End If
            Next
          Finally
            newReturn.Lines.RaiseListChangedEvents = True
            newReturn.PropertyHasChanged(_LinesProperty.Name)
          End Try
          newReturn = newReturn.Process
        End If
      End If
    End Sub

    ''' <summary>
    ''' Customers and delivery address are set with LoadProperty, which in CSLA bypasses
    ''' authorization and rule checks. This keeps DeliveryCustomerUpdated from redistributing the
    ''' copied accounts.
    ''' </summary>
    Private Shared Function CreateSalesReturnHeader(Transaction As ISalesTransaction) As SalesReturn
      Dim newReturn = NewObject(Transaction, True, False)

      With newReturn
        'Copy Extended Properties
        .ExtendedProperties.CopyExtendedProperties(Transaction)

        ' Flags the return as generated by code rather than entered by a user.
        .AutoGeneratedTransaction = True

        .LoadProperty(_OrderCustomerProperty, Transaction.OrderCustomer)
        .LoadProperty(_DeliveryCustomerProperty, Transaction.DeliveryCustomer)
        .LoadProperty(_InvoiceCustomerProperty, Transaction.InvoiceCustomer)

        .Reference = Transaction.Reference

        .AnalysisCode = Transaction.AnalysisCode
        .Project = Transaction.Project

        .TransactionDate = Transaction.TransactionDate
        .DiscountPercentage = Transaction.DiscountPercentage
        .Notes = Transaction.Notes

        .PriceEntryMode = Transaction.PriceEntryMode

        .SalesRepresentative = Transaction.SalesRepresentative

        .LoadProperty(_DeliveryAddressIdProperty, Transaction.DeliveryAddressId)
        .LoadProperty(_DeliveryAddressProperty, Transaction.DeliveryAddress)
        .Instructions = Transaction.Instructions

        ' The credit's number is reused only when this return is not numbered automatically.
        If Not .IsAutomatic Then
          .TransactionNumber = Transaction.TransactionNumber
        End If
      End With

      ' The credit's materials are cloned so the two transactions do not share one list, and
      ' CloneAsNew is applied to the copy. The rules are then checked in the OnFetch state, which
      ' DeliveryCustomerUpdated ignores.
      newReturn.LoadProperty(_MaterialsProperty, Transaction.Materials.Clone)
      newReturn.Materials.CloneAsNew()
      newReturn.CheckRules(ValidationRuleState.OnFetch)

      'copy exchange information with bypass to avoid amount recalculation
      If Transaction.CurrencyDetails.IsValid AndAlso Not Transaction.CurrencyDetails.IsBaseCurrency Then
        Using newReturn.BypassPropertyChecks
          newReturn.ExchangeRateIsFixed = Transaction.ExchangeRateIsFixed
          newReturn.ExchangeRate = Transaction.ExchangeRate
        End Using
      End If

      Return newReturn
    End Function

    ''' <summary>
    ''' Creates a line of the same account type and copies the credit line's values into it.
    ''' Properties that a given line type may not allow are guarded by CanWriteProperty and skipped
    ''' when they are not writable.
    ''' </summary>
    Private Shared Function AddNewReturnLine(newReturn As SalesReturn, line As ISalesTransactionLine) As ISalesTransactionLine
      Dim returnLine = newReturn.Lines.AddNew(line.AccountType, True)
      'Copy Extended Properties
      returnLine.ExtendedProperties.CopyExtendedProperties(line)

      With returnLine
        .Account = line.Account
        If .CanWriteProperty("Account2") Then
          .Account2 = line.Account2
        End If

        .AnalysisCode = line.AnalysisCode
        .Description = line.Description
        .Notes = line.Notes
        .Project = line.Project
        .BaseQuantityManufacture = line.BaseQuantityManufacture
        If .CanWriteProperty("Location") Then
          .Location = line.Location
        End If
        If .CanWriteProperty("UnitOfMeasure") Then
          .UnitOfMeasure = line.UnitOfMeasure
        End If
        If .CanWriteProperty("Assembly") Then
          .Assembly = line.Assembly
        End If
        .QuantityReturn = line.QuantityReturn
        .QuantityBackOrder = line.QuantityBackOrder
        .SalesRepresentative = line.SalesRepresentative
        .SourceOrderId = line.SourceOrderId
        .SourceOrderLineId = line.SourceOrderLineId
        .TaxCode = line.TaxCode

        ' Only the unit charge matching the header's price entry mode is copied: exclusive mode
        ' copies the exclusive charge, and any other mode copies the inclusive one.
        Select Case newReturn.PriceEntryMode
          Case Enumerations.TransactionPriceMode.Exclusive
            .UnitChargeExclusive = line.UnitChargeExclusive
          Case Else
            .UnitChargeInclusive = line.UnitChargeInclusive
        End Select
        .DiscountPercentage = line.DiscountPercentage
        .PricingMethod = line.PricingMethod

        If .CanWriteProperty("BaseUnitCost") Then
          .BaseUnitCost = line.BaseUnitCost
        End If

        ' Tracking is cloned only when both lines support tracking, the source's Tracking property
        ' is writable and it is not Nothing, so the two lines never share one tracking object.
        If TypeOf line Is Core.Transaction.ITrackingTransactionLine AndAlso TypeOf returnLine Is Core.Transaction.ITrackingTransactionLine Then
          With CType(line, Core.Transaction.ITrackingTransactionLine)
            If DirectCast(line, Csla.Core.BusinessBase).CanWriteProperty("Tracking") AndAlso .Tracking IsNot Nothing Then
              CType(returnLine, Core.Transaction.ITrackingTransactionLine).Tracking = .Tracking.Clone
            End If
          End With
        End If

      End With
      'move materials
      newReturn.Materials.UpdateLineId(line.Id, returnLine.Id)

      Return returnLine
    End Function

    ''' <summary>
    ''' DeliveryDate is never writable on a return. OnFetch still fills it with the system date
    ''' through LoadProperty, which skips this check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(_DeliveryDateProperty.Name) Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If

    End Function

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()


      ' Automatic numbers are checked for duplicates against the SalesReturn table, keyed by
      ' SalesReturnNumber and SalesReturnId.
      ValidationRules.AddRule(Of SalesReturn, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed,
                                                                                 New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name,
                                                                                                                       "[dr].[SalesReturn]", _
                                                                                                                       "SalesReturnNumber", "SalesReturnId", Nothing))

      ' Registered with priority 1, which in CSLA runs after the priority-0 rules on the same
      ' property.
      ValidationRules.AddRule(Of SalesReturn)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)

      'prevent deletion of lines on processed returns
      ValidationRules.AddRule(Of SalesReturn)(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)


      'Prevent returns without lines
      ValidationRules.AddRule(Of SalesReturn)(AddressOf MustHaveAtLeastOneItem, _LinesProperty)

      ' Priority 0 puts this rule among the first to run when the delivery customer changes.
      ValidationRules.AddRule(Of SalesReturn)(AddressOf DeliveryCustomerUpdated, _DeliveryCustomerProperty, 0)

      'check that transaction can have a duplicate reference
      ValidationRules.AddRule(Of SalesReturn, NoDuplicateReferenceAllowedArgs)(
                             AddressOf WarnOnDuplicateReference,
                             New NoDuplicateReferenceAllowedArgs(_ReferenceProperty, _DeliveryCustomerProperty, _
                                                                 "[dr].[SalesReturn]", _
                                                                 "SalesReturnId", "CustomerId",
                                                                 "Reference", GetType(SalesReturn).Name.ToFriendlyName, Nothing))

      ' Changing the delivery customer reruns the reference rule, because the duplicate reference
      ' check is scoped by CustomerId.
      ValidationRules.AddDependentProperty(_DeliveryCustomerProperty, _ReferenceProperty)

    End Sub

    ''' <summary>
    ''' Fails only when the return is already processed and the line list holds deleted lines.
    ''' Unprocessed returns may drop lines freely.
    ''' </summary>
    Private Shared Function PreventDeleteOfProcessedLines(target As SalesReturn, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed AndAlso target.Lines.ContainsDeleted() Then
        e.Description = "Cannot delete lines after return has been processed"

        Return False
      End If
      Return True
    End Function
    ''' <summary>
    ''' The duplicate check runs only for new, manually numbered returns when the SalesOrder type
    ''' has no auto generator, and it looks up the SalesOrder table. In every other case the rule
    ''' passes, and its description, built with an empty source name, is never shown.
    ''' </summary>
    Private Shared Function PreventDuplicateTransactionNumber(target As SalesReturn, _
                                                              e As Csla.Validation.RuleArgs) As Boolean

      Dim retBln = True
      Dim messageSource = ""

      If target.IsNew AndAlso Not target.IsAutomatic _
              AndAlso Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesOrder)) Then
        retBln = NoDuplicatesAllowed(target,
                                     New NoDuplicatesAllowedArgs(_TransactionNumberProperty,
                                                                 "[dr].[SalesOrder]",
                                                                 "SalesOrderNumber", "SalesOrderId", Nothing))

        messageSource = "Sales Order"

      End If

      e.Description = String.Format("A {0} with this value already exists", messageSource)
      Return retBln

    End Function

    ''' <summary>
    ''' Acts only while a value is being set on an unprocessed return, and always returns True. It
    ''' never breaks; it redistributes the order, delivery and invoice accounts and then rechecks
    ''' the order and invoice customer rules.
    ''' </summary>
    Private Shared Function DeliveryCustomerUpdated(target As SalesReturn, _
                                             e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState = ValidationRuleState.OnSet AndAlso _
          Not target.IsProcessed Then
        Dim delCustomer = target.DeliveryCustomer

        ' The details are captured before any LoadProperty below, so every decision uses the
        ' customer the user originally picked.
        Dim delAddatails = target.DeliveryCustomerDetails

        ' Proceeds when there is no order customer, or when the order customer has no head office
        ' and the chosen delivery customer is not one of its branch accounts.
        If target.OrderCustomer = 0 OrElse (target.OrderCustomerDetails.HeadOffice = 0 AndAlso _
                     Not target.OrderCustomerDetails.BranchAccounts.Any(Function(o) o.Equals(delCustomer))) Then

          If Not (target.OrderCustomerDetails.DeliveryAccountRequired AndAlso target.InvoiceCustomerDetails.DeliveryAccountRequired) Then
            ' Example: delivery customer 42 has head office 7, no branches and no required-account
            ' flags, and both the order customer and the lines are empty. The result is order
            ' customer 42, delivery customer 42 and invoice customer 7.
            If target.DeliveryCustomer <> 0 AndAlso (target.OrderCustomer = 0 OrElse target.OrderCustomer <> target.DeliveryCustomer) Then

              If Not target.Lines.Any Then
                ' The order customer changes only while the return has no lines. An order customer
                ' that requires a delivery account is kept.
                target.LoadProperty(_OrderCustomerProperty, If(target.OrderCustomerDetails.DeliveryAccountRequired, target.OrderCustomer, delCustomer))

              End If

              ' The delivery customer is cleared to 0 when its account requires a separate
              ' delivery account or has branches.
              target.LoadProperty(_DeliveryCustomerProperty, If(delAddatails.DeliveryAccountRequired OrElse delAddatails.BranchAccounts.Any, 0, delCustomer))

              ' The invoice goes to the head office when there is one, otherwise it is cleared if
              ' an invoice account is required, otherwise it goes to the delivery customer.
              target.LoadProperty(_InvoiceCustomerProperty, If(Not delAddatails.HeadOffice = 0, delAddatails.HeadOffice, If(delAddatails.InvoiceAccountRequired, 0, delCustomer)))

            End If
          End If
        End If

        target.CheckRules(_OrderCustomerProperty)
        target.CheckRules(_InvoiceCustomerProperty)
      End If

      Return True

    End Function


#End Region

#Region "Constructor"
    'Prevent new creation
    Private Sub New()
    End Sub

#End Region

#Region " Factory "
    ''' <summary>
    ''' Looks up the id for a return number, then loads the return by that id. It throws
    ''' DoesNotExistException when no row matches. The table and column names are fixed literals,
    ''' and only the number is passed as a parameter.
    ''' </summary>
    Public Overloads Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As SalesReturn
      Dim result As SalesReturn

      Dim param = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", _
                                                                    "SalesReturnId",
                                                                    "[dr].[SalesReturn]",
                                                                    "SalesReturnNumber"), _
                                                             "@TransactionNumber", transactionNumber)

      If param.HasValue Then
        result = SalesReturn.GetObject(sourceObject, param.Value)
      Else
        Throw New DoesNotExistException(GetType(SalesReturn))
      End If

      Return result

    End Function

#End Region


#Region "Create"
    Protected Overrides Sub OnCreate()
      ' A new return starts with an empty line list.
      LoadProperty(_LinesProperty, SalesReturnLineList.NewList)
    End Sub

#End Region

#Region "Fetch"

    ''' <summary>
    ''' The procedure must return header, lines and materials in that order, because each NextResult
    ''' call moves to the next set. A missing header row throws DoesNotExistException.
    ''' </summary>
    Protected Overrides Sub OnFetch(ByVal Id As Integer)
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[dr].[getSalesReturn]"
            .Parameters.AddWithValue("@SalesReturnId", Id)
          End With

          Using ir = New ExtendedSafeDataReader(cmd.ExecuteReader)

            If Not ir.Read Then
              Throw New Core.Exception.DoesNotExistException(GetType(SalesReturn))
            End If

            With ir
              LoadProperty(_IdProperty, .GetInteger("SalesReturnId"))
              LoadProperty(_TransactionNumberProperty, .GetString("SalesReturnNumber"))
              ' IsAutomatic is loaded as True only when automatic numbering is in use; otherwise
              ' it keeps its default.
              If Me.UseAutomaticNumbering Then
                LoadProperty(_IsAutomaticProperty, True)
              End If
              LoadProperty(_OrderCustomerProperty, .GetInteger("OrderCustomerId"))
              LoadProperty(_DeliveryCustomerProperty, .GetInteger("DeliveryCustomerId"))
              LoadProperty(_InvoiceCustomerProperty, .GetInteger("InvoiceCustomerId"))
              LoadProperty(_ReferenceProperty, .GetString("Reference"))
              LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
              LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
              LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
              LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
              LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
              LoadProperty(_LocationProperty, .GetInteger("LocationId"))
              LoadProperty(_NotesProperty, .GetString("Notes"))

              LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
              LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))

              LoadProperty(_DeliveryAddressIdProperty, .GetInteger("DeliveryAddressId"))

              LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))

              ' Delivery date is not read from the stored row; it is filled with the current
              ' system date.
              LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

              ' Posted returns are marked processed, which activates the rule that blocks deleting
              ' lines.
              If .GetBoolean("IsPosted") Then
                Me.MarkProcessed()
              End If
              ' Getting the full address string
              For Each ad In Me.DeliveryAddressList
                If ad.Id = Me.DeliveryAddressId Then
                  LoadProperty(_DeliveryAddressProperty, ad.ToString)
                End If
              Next

              ' The stored TaxInclusive flag selects the price entry mode, and this mode decides
              ' which unit charge a copied line receives.
              If .GetBoolean("TaxInclusive") Then
                LoadProperty(_PriceEntryModeProperty, Enumerations.TransactionPriceMode.Inclusive)
              Else
                LoadProperty(_PriceEntryModeProperty, Enumerations.TransactionPriceMode.Exclusive)
              End If

              ' Audit values go straight to the backing fields rather than through properties.
              _CreatedBy = .GetString("CreatedBy")
              _CreationDateTime = .GetDateTime("CreatedOn")
              _LastModifiedBy = .GetString("LastModifiedBy")
              _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

              .NextResult()

              'get lines
              LoadProperty(_LinesProperty, SalesReturnLineList.GetList(ir, CurrencyDetails))

              .NextResult()

              'load materials list
              LoadProperty(_MaterialsProperty, ManufactureMaterialLineList.GetList(ir, Enumerations.TransactionType.SalesReturn))

            End With

          End Using
        End Using

      End Using

    End Sub


#End Region

#Region "Delete"
    ''' <summary>
    ''' Writes a delete entry to the application log before running the delete procedure, both
    ''' inside the same company connection scope.
    ''' </summary>
    Protected Overrides Sub OnDelete(ByVal Id As Integer)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ApplicationLog.WriteEntry(Id, Me.GetType, Enumerations.ApplicationLogAction.Delete)

        Using cmd = cm.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[dr].[deleteSalesReturn]"

            With .Parameters
              .AddWithValue("@SalesReturnId", Id)
            End With

            .ExecuteNonQuery()

          End With
        End Using

      End Using

    End Sub

#End Region

  End Class

End Namespace
