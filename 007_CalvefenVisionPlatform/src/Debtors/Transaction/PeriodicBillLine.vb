' Defines an abstract sales line for periodic bills and the child list that holds and saves those
' lines inside an ISalesTransaction parent. The list builds GL, IR or IC subclasses, applies
' header defaults as lines are added, and swaps a line for a new object of the right subclass when
' its AccountType changes. Loading runs through the list's Child_Fetch, which reads each row's
' type and hands the reader to a subclass that fills fields through OnFetch. Saving goes through
' OnInsertUpdate and OnDeleteSelf, which call merge and delete stored procedures one line at a
' time. Lines that have been invoiced, delivered, credited or returned lock their account and are
' reported when deleted.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Currency
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Tax.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Debtors.Transaction

    ''' <summary>
    ''' Base class for every periodic bill line; the list creates the GL, IR and IC subclasses and
    ''' never this type itself.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class PeriodicBillLine
        Inherits SalesLine(Of PeriodicBillLine)

#Region " Properties "

        ''' <summary>
        ''' Quantity reads and writes QuantityOrder, so setting Quantity fires the rules registered
        ''' against _QuantityOrderProperty in AddBusinessRules.
        ''' </summary>
        Public Overrides Property Quantity() As Decimal
            Get
                Return QuantityOrder
            End Get
            Set(ByVal value As Decimal)
                QuantityOrder = value
            End Set
        End Property

        ''' <summary>
        ''' The getter always reports the transaction date, while the setter still stores the value
        ''' through the base property; the fetched next due date is kept but never returned here.
        ''' </summary>
        Public Overrides Property DeliveryDate() As Date
            Get
                Return TransactionDate
            End Get
            Set(ByVal value As Date)
                MyBase.DeliveryDate = value
            End Set
        End Property

#End Region

#Region " Validation "

        ''' <summary>
        ''' Decides which fields a caller may edit; PeriodicBillLineList.Add checks it before
        ''' copying BaseUnitCost.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' The delivered, invoiced, credited, returned and back-order quantities are never
            ' editable on a periodic bill line, whatever its state.
            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse _
               propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse _
               propertyName.Equals(_QuantityCreditProperty.Name) OrElse _
               propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
               propertyName.Equals(_QuantityBackOrderProperty.Name) Then
                Return False
            End If

            ' Account and AccountType lock once any of the invoiced, delivered, credited or
            ' returned quantities is above zero, so a line already in use cannot be moved to
            ' another account. Back-order quantity is not part of this test.
            If (propertyName.Equals(_AccountProperty.Name) OrElse propertyName.Equals(_AccountTypeProperty.Name)) AndAlso _
                (QuantityInvoiced > 0 OrElse QuantityDelivered > 0 OrElse QuantityCredited > 0 OrElse QuantityReturned > 0) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Adds quantity, tax and reference-code rules on top of those from the base sales line.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority -1 makes QuantityChanged run before the default-priority tax and quantity
            ' rules on the same property, so they see the values it has updated.
            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf QuantityChanged, _QuantityOrderProperty, -1)
            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf CalculateTax, _QuantityOrderProperty)
            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty)

            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf Validation.CommonRules.ValidProject, _ProjectProperty)
            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf Validation.CommonRules.ValidCustomerAnalysisCode, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of PeriodicBillLine)(AddressOf Validation.CommonRules.ValidSalesRepresentative, _SalesRepresentativeProperty)
        End Sub

#End Region

#Region " Csla "

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' A new line gets the next id and a quantity of 1 before the base class creates the rest
        ''' of its state.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityOrderProperty, 1)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The caller passes the line type it read from SalesLineTypeId, so this method only
        ''' chooses which columns to read for the account.
        ''' </summary>
        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PeriodicBillLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                ' GL lines read the account column; IR and IC lines read the product plus
                ' inventory details. Any other type loads no account here.
                Select Case AccountType
                    Case SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case SalesLineType.IR, SalesLineType.IC
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost"))
                End Select
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("Charge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ChargeIncl"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                ' The discount percentage is rounded to two places, away from zero, so 12.345
                ' loads as 12.35.
                LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("NextDueOn"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' Stored unit charges are checked against the stored charge. With 2 currency
                ' decimals, unit 3.333 and quantity 3, 9.999 rounds to 10.00; that equals a charge
                ' of 10.00, so 3.333 is kept. A stored unit of 3.33 gives 9.99, which does not
                ' match, so the unit is rebuilt from the charge with SafeDivide. A zero quantity
                ' keeps the stored unit.
                LoadProperty(_UnitChargeExclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitChargeExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeExclusive, UnitChargeExclusive, ChargeExclusive.SafeDivide(Quantity)))
                LoadProperty(_UnitChargeInclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitChargeInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeInclusive, UnitChargeInclusive, ChargeInclusive.SafeDivide(Quantity)))

            End With
        End Sub

        Protected Sub OnInsertUpdate(ByVal parent As PeriodicBill)

            ' A line with no account selected writes no row and keeps its current id.
            If Me.Account = 0 Then Exit Sub

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergePeriodicBillLine]"

                    With cmd
                        ' The id goes in and comes back out, so the procedure can return the key
                        ' it creates for a new row.
                        Dim idParam As SqlClient.SqlParameter = .Parameters.AddWithValue("@PeriodicBillLineId", Me.Id)
                        idParam.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@PeriodicBillId", parent.Id)
                        ' The account number goes to a different column depending on the line
                        ' type; IC and IR both use the product column.
                        Select Case AccountType
                            Case SalesLineType.GL
                                .Parameters.AddWithValue("@AccountId", Me.Account)
                            Case SalesLineType.IC
                                .Parameters.AddWithValue("@ProductId", Me.Account)
                            Case SalesLineType.JC
                                .Parameters.AddWithValue("@JobId", Me.Account)
                            Case SalesLineType.IR
                                .Parameters.AddWithValue("@ProductId", Me.Account)
                        End Select

                        .Parameters.AddWithValue("@SalesLineTypeId", Convert.ToInt32(Me.AccountType))
                        .Parameters.AddWithValue("@LineNo", Me.LineNo)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .Parameters.AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)
                        .Parameters.AddWithValue("@ProjectId", Me.Project)
                        .Parameters.AddWithValue("@LocationId", Me.Location)
                        .Parameters.AddWithValue("@PricingMethodId", Me.PricingMethod)
                        .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@Quantity", Me.QuantityOrder)
                        ' When the line does not implement IProductDetail, the null-conditional
                        ' call yields Nothing, the If treats it as false, and @UnitCost is left
                        ' out.
                        If TryCast(Me, IProductDetail)?.ProductDetails.AllowUnitCostEdit Then
                            .Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost)
                        End If
                        .Parameters.AddWithValue("@UnitCharge", Me.UnitChargeExclusive)
                        .Parameters.AddWithValue("@UnitChargeIncl", Me.UnitChargeInclusive)
                        .Parameters.AddWithValue("@Charge", Me.ChargeExclusive)
                        .Parameters.AddWithValue("@ChargeIncl", Me.ChargeInclusive)
                        .Parameters.AddWithValue("@DiscountPercentage", Me.DiscountPercentage)
                        .Parameters.AddWithValue("@Discount", Me.Discount)
                        .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                        .Parameters.AddWithValue("@Tax", Me.Tax)
                        .Parameters.AddWithValue("@Total", Me.Total)
                        .Parameters.AddWithValue("@Notes", Me.Notes)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' Only new lines take the returned id; existing lines keep the id they
                        ' were loaded with.
                        If MyBase.IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))

                    End With
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Deletes the stored row for this line by its id alone; the parent argument is not used.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As PeriodicBill)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deletePeriodicBillLine]"

                    With cmd
                        .Parameters.AddWithValue("@PeriodicBillLineId", Me.Id)
                        .ExecuteNonQuery()

                    End With
                End Using
            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Child list of periodic bill lines under an ISalesTransaction parent, which supplies header
    ''' defaults and price settings through RootParent.
    ''' </summary>
    <Serializable()> _
    Public Class PeriodicBillLineList
        Inherits CalvefenBusinessListBase(Of PeriodicBillLineList, PeriodicBillLine)
        Implements ISalesTransactionLineList

#Region " Enforce Dirty Business List "

        ''' <summary>
        ''' Lines after the removed index shift up one place, so each is marked dirty and will be
        ''' written again on save.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            For i As Integer = index To Count - 1
                If Not Me.Item(i).IsDirty Then
                    Me.Item(i).MarkAsDirty()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same re-marking on insert, but only while list events are raised. Fetches and bulk
        ''' copies turn events off, so their inserts mark nothing.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PeriodicBillLine)
            MyBase.InsertItem(index, item)
            If RaiseListChangedEvents Then
                For i As Integer = index To Count - 1
                    If Not Me.Item(i).IsDirty Then Me.Item(i).MarkAsDirty()
                Next
            End If
        End Sub

#End Region

#Region " Add "

        ''' <summary>
        ''' Values not matched by a case, including JC, fall back to an IC line. Header values are
        ''' set on the new line before it enters the list.
        ''' </summary>
        Public Function AddNew(ByVal type As SalesLineType, Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine Implements ISalesTransactionLineList.AddNew
            Dim line As PeriodicBillLine

            Select Case type
                Case SalesLineType.IR
                    line = IRPeriodicBillLine.NewObject()
                Case SalesLineType.IC
                    line = ICPeriodicBillLine.NewObject()
                Case SalesLineType.GL
                    line = GLPeriodicBillLine.NewObject()
                Case Else
                    line = ICPeriodicBillLine.NewObject()
            End Select

            ' Set Header Values
            RootParent.UpdateNewLineValues(line)
            MyBase.Add(line)

            ' With list events off, OnListChanged is still called by hand so that the header
            ' defaults in OnListChanged reach the new line; only the outward event is held back
            ' there.
            If RaiseListChangedEvents = False Then
                OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If

            ' Callers can skip the line refresh rules, for example when they will set the values
            ' themselves.
            If runLineValidationRules Then
                line.RunLineValidationRefreshRules()
            End If

            Return line
        End Function

        ''' <summary>
        ''' A grid's new row starts as GL when the list is empty and otherwise copies the type of
        ''' the last line.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                AddNewCore = AddNew(SalesLineType.GL)
            Else
                AddNewCore = AddNew(Me.Last.AccountType)
            End If
        End Function

        ''' <summary>
        ''' Applies defaults to added lines and rebuilds a line whose AccountType changed; the base
        ''' event is raised only while events are on, but this handling runs either way.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            If RaiseListChangedEvents Then MyBase.OnListChanged(e)
            If e.ListChangedType = ListChangedType.ItemAdded Then
                ' ByHeader copies the header's code to every added line. ByLine uses the
                ' customer's default only while the line has no account yet.
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso Me(e.NewIndex).Account = 0 Then
                    Me(e.NewIndex).AnalysisCode = RootParent.OrderCustomerDetails.AnalysisCode
                End If
                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative
                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine AndAlso Me(e.NewIndex).Account = 0 Then
                    Me(e.NewIndex).SalesRepresentative = RootParent.OrderCustomerDetails.SalesRepresentative
                End If
                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = RootParent.Project
                End If
            End If
            ' A line whose AccountType changes is replaced by a new object of the matching
            ' subclass, built from the old line and put at the same index.
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso
    e.PropertyDescriptor IsNot Nothing AndAlso
    e.PropertyDescriptor.Name = "AccountType" Then
                ' Events are turned off during the swap so that removing and inserting do not
                ' re-enter this handler, and the saved setting is restored in Finally even if the
                ' rebuild throws.
                Dim raiseEvents = RaiseListChangedEvents
                Try
                    RaiseListChangedEvents = False
                    Dim [old] As ISalesTransactionLine = Me(e.NewIndex)
                    Select Case Me(e.NewIndex).AccountType
                        Case SalesLineType.GL
                            ' Under CSLA, removing a line that was already saved moves it to
                            ' DeletedList, so the old row is deleted on save while the new object
                            ' is inserted.
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, GLPeriodicBillLine.NewObject([old]))
                        Case SalesLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, ICPeriodicBillLine.NewObject([old]))
                            Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                            DirectCast(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                        Case SalesLineType.IR
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, IRPeriodicBillLine.NewObject([old]))
                            Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                    End Select
                    Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                    Me(e.NewIndex).RunLineValidationRefreshRules()
                Finally
                    RaiseListChangedEvents = raiseEvents
                End Try
            End If
        End Sub

#End Region

#Region " Save "

#Region " Save "

        ''' <summary>
        ''' True when a deleted line that was already saved has any nonzero invoiced, delivered,
        ''' returned or credited quantity. Negative quantities count here, unlike the above-zero
        ''' test in CanWriteProperty.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each item As PeriodicBillLine In DeletedList
                If Not item.IsNew AndAlso (item.QuantityInvoiced <> 0 OrElse _
                                           item.QuantityDelivered <> 0 OrElse _
                                           item.QuantityReturned <> 0 OrElse _
                                           item.QuantityCredited <> 0) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same test as ContainsDeleted, made public and written as a single LINQ Any over
        ''' DeletedList.
        ''' </summary>
        Public Function IsAnyDeletedLineUsed() As Boolean

            Return DeletedList.Any(Function(obj) Not obj.IsNew AndAlso (obj.QuantityInvoiced <> 0 OrElse obj.QuantityDelivered <> 0 OrElse obj.QuantityCredited <> 0 OrElse obj.QuantityReturned <> 0))

        End Function

#End Region

#End Region

#Region " Add Existing "

        ''' <summary>
        ''' Copies every line of another sales transaction with list events off, restoring the
        ''' caller's setting in Finally.
        ''' </summary>
        Public Sub Add(ByVal source As ISalesTransaction)
            Dim RaiseLineEvents = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                For Each line As ISalesTransactionLine In source.Lines
                    Add(line)
                Next
            Finally
                RaiseListChangedEvents = RaiseLineEvents
            End Try
        End Sub

        Private Sub Add(ByVal line As ISalesTransactionLine)
            ' The line is created with the source line's type and the header defaults before the
            ' source values are copied in.
            Dim newline = DirectCast(AddNew(line.AccountType), PeriodicBillLine)

            ' AccountType and Account are set before the other values, so fields that depend on
            ' the account are set against the right line.
            newline.AccountType = line.AccountType
            newline.Account = line.Account
            newline.AnalysisCode = line.AnalysisCode
            newline.DeliveryDate = line.DeliveryDate
            newline.Description = line.Description
            newline.Quantity = line.Quantity
            newline.Project = line.Project
            newline.Notes = line.Notes

            ' Only the unit charge for the header's price entry mode is copied across; the other
            ' side is left to the new line.
            If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
                newline.UnitChargeExclusive = line.UnitChargeExclusive
            Else
                newline.UnitChargeInclusive = line.UnitChargeInclusive
            End If

            'Inventory related members
            If newline.CanWriteProperty("BaseUnitCost") Then
                newline.BaseUnitCost = line.BaseUnitCost
            End If
            newline.TaxCode = line.TaxCode

            newline.SalesRepresentative = line.SalesRepresentative
            newline.DiscountPercentage = line.DiscountPercentage
        End Sub

#End Region

#Region " Csla "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates an empty child list through the CSLA data portal; RootParent works only after
        ''' the list is attached to its parent.
        ''' </summary>
        Friend Shared Function NewList() As PeriodicBillLineList
            Return DataPortal.CreateChild(Of PeriodicBillLineList)()
        End Function

        ''' <summary>
        ''' Loads the list from a reader positioned before its first line row; currencyDetails is
        ''' passed to each line to check its unit charges.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As PeriodicBillLineList
            Return DataPortal.FetchChild(Of PeriodicBillLineList)(edr, currencyDetails)
        End Function

        ''' <summary>
        ''' Reads rows until the reader is exhausted, building each line from its SalesLineTypeId.
        ''' Rows whose type matches no case are skipped.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)
            RaiseListChangedEvents = False
            With edr
                Do While .Read
                    Select Case .GetEnum(Of SalesLineType)("SalesLineTypeId")
                        Case SalesLineType.GL
                            MyBase.Add(GLPeriodicBillLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IR
                            MyBase.Add(IRPeriodicBillLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IC
                            MyBase.Add(ICPeriodicBillLine.GetObject(edr, currencyDetails))
                    End Select
                Loop
            End With

            ' Events are turned back on unconditionally, not restored to their earlier value.
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' The list's parent as an ISalesTransaction; DirectCast throws if the parent is any other
        ''' type. AddNew, OnListChanged and Add rely on it for defaults, discount and price mode.
        ''' </summary>
        Public ReadOnly Property RootParent As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                Return DirectCast(Me.Parent, ISalesTransaction)
            End Get
        End Property


#End Region

    End Class

End Namespace
