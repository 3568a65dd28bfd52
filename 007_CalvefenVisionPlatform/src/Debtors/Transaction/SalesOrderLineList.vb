' Holds the lines of a sales order as a CSLA child list under an ISalesTransaction parent,
' creating the right line subclass for each SalesLineType when rows are loaded from a reader and
' when new lines are added. Added lines take header defaults in OnListChanged, and a line whose
' AccountType changes is swapped in place for a new object of the matching subclass. Bulk work
' sets RaiseListChangedEvents to False, so BindingList raises no events, and AddNew then calls
' OnListChanged itself so that defaulting still runs. Parent must be set before lines are added,
' because RootParent is read during every add.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Licensing
Imports System.ComponentModel

Namespace Debtors.Transaction

    ''' <summary>
    ''' Marked serializable so the list can travel through the CSLA data portal with its parent.
    ''' </summary>
    <Serializable()> _
    Public Class SalesOrderLineList
        Inherits CalvefenBusinessListBase(Of SalesOrderLineList, SalesOrderLine)
        Implements ISalesTransactionLineList

#Region " Constructors and Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from NewList and GetList through the data portal.
        ''' </summary>
        Private Sub New()

            MyBase.New()

        End Sub

        Friend Shared Function NewList() As SalesOrderLineList

            ' The data portal creates the list and marks it as a child object.
            Return DataPortal.CreateChild(Of SalesOrderLineList)()

        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SalesOrderLineList

            ' The data portal passes these same two arguments to Child_Fetch, which reads every
            ' remaining row of the reader.
            Return DataPortal.FetchChild(Of SalesOrderLineList)(edr, currencyDetails)

        End Function

        ''' <summary>
        ''' Each row's SalesLineTypeId chooses the subclass that loads it. A row whose type matches
        ''' no case is skipped without error.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)

            ' While this is False, Add raises no ListChanged, so OnListChanged applies no header
            ' defaults and InsertItem marks no loaded line dirty.
            Me.RaiseListChangedEvents = False
            With edr
                While .Read()
                    Select Case .GetEnum(Of SalesLineType)("SalesLineTypeId")
                        Case SalesLineType.GL
                            Me.Add(GLSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IC
                            Me.Add(ICSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IR
                            Me.Add(IRSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.JC
                            Me.Add(JCSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SV
                            Me.Add(SVSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SP
                            Me.Add(SPSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SB
                            Me.Add(SBSalesOrderLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.DP
                            Me.Add(DPSalesOrderLine.GetObject(edr, currencyDetails))
                    End Select
                End While
            End With
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Casts Parent, so this is Nothing before the list is attached, and a parent that is not
        ''' an ISalesTransaction throws.
        ''' </summary>
        Public ReadOnly Property RootParent() As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                Return CType(Me.Parent, ISalesTransaction)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Both checks are made so that a DP line object whose AccountType was just changed is
        ''' still caught when it is removed during a type swap. New lines can always be removed.
        ''' </summary>
        Private Sub PreventDeletionOfProcessedDepositLines(line As SalesOrderLine)
            If (line.AccountType = SalesLineType.DP OrElse TypeOf line Is DPSalesOrderLine) AndAlso Not line.IsNew Then
                If RootParent.IsProcessed Then
                    Throw New HasReferencesException("Deposit lines cannot be deleted once processed")
                End If
            End If
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            ' The guard runs before the base removal, so a refused deletion leaves the list
            ' unchanged.
            Me.PreventDeletionOfProcessedDepositLines(Me(index))

            MyBase.RemoveItem(index)

            For idx As Integer = index To Me.Count - 1
                If Not Me(idx).IsDirty Then
                    Me(idx).MarkAsDirty()
                End If
            Next
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesOrderLine)

            MyBase.InsertItem(index, item)

            ' Dirty marking is skipped while events are suppressed, so fetched or bulk-added lines
            ' keep the state they had.
            If Me.RaiseListChangedEvents Then

                For idx As Integer = index To Me.Count - 1
                    If Not Me(idx).IsDirty Then Me(idx).MarkAsDirty()
                Next

            End If
        End Sub

        ''' <summary>
        ''' Builds a line of the requested subclass. The parent fills its new-line values before
        ''' Add, and OnListChanged then sets the header defaults. Validation runs last so it sees
        ''' the finished values. Passing False leaves validation to the caller.
        ''' </summary>
        Public Overloads Function AddNew(ByVal type As SalesLineType, Optional runLineValidationRules As Boolean = True) As ISalesTransactionLine Implements ISalesTransactionLineList.AddNew

            Dim line As SalesOrderLine = Nothing

            Select Case type
                Case SalesLineType.GL
                    line = GLSalesOrderLine.NewObject()
                Case SalesLineType.IC
                    line = ICSalesOrderLine.NewObject()
                Case SalesLineType.JC
                    line = JCSalesOrderLine.NewObject()
                Case SalesLineType.SV
                    line = SVSalesOrderLine.NewObject()
                Case SalesLineType.SP
                    line = SPSalesOrderLine.NewObject()
                Case SalesLineType.IR
                    line = IRSalesOrderLine.NewObject()
                Case SalesLineType.SB
                    line = SBSalesOrderLine.NewObject()
                Case SalesLineType.DP
                    line = DPSalesOrderLine.NewObject()
            End Select
            Me.RootParent.UpdateNewLineValues(line)
            Me.Add(line)

            ' With events off, BindingList would skip OnListChanged, so it is called directly to
            ' apply the header defaults. The override keeps the event from reaching listeners.
            If Not Me.RaiseListChangedEvents Then
                Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If

            If runLineValidationRules Then
                line.RunLineValidationRefreshRules()
            End If

            Return line

        End Function

        ''' <summary>
        ''' Chooses the type of a line added through data binding. An empty list, or a list ending
        ''' in a deposit line, gets IC when inventory maintenance is licensed and GL otherwise. Any
        ''' other list repeats the last line's type, so a list ending in SV gets another SV.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            If Me.Count = 0 OrElse _
                    Me.Last.AccountType = SalesLineType.DP Then
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return AddNew(SalesLineType.IC)
                Else
                    Return AddNew(SalesLineType.GL)
                End If
            Else
                Return AddNew(Me.Last.AccountType)
            End If

        End Function

        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)

            ' Only forwarding to listeners depends on the flag. The defaulting below runs on every
            ' call, which AddNew relies on.
            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            If e.ListChangedType = ListChangedType.ItemAdded Then

                ' The line at index 0 keeps the delivery date it was created with. Every later
                ' added line takes the header's delivery date.
                If e.NewIndex >= 1 Then

                    Me.Item(e.NewIndex).DeliveryDate = Me.RootParent.DeliveryDate

                End If

                ' We only want to set the analysis code, sales rep if it is defined by header
                ' but it at lower account levels.
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then

                    Me.Item(e.NewIndex).AnalysisCode = RootParent.AnalysisCode

                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then

                    ' Under ByLine, only a line with no account yet takes the order customer's
                    ' analysis code.
                    If Me.Item(e.NewIndex).Account = 0 Then

                        Me.Item(e.NewIndex).AnalysisCode = RootParent.OrderCustomerDetails.AnalysisCode

                    End If

                End If

                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then

                    Me.Item(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative

                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then

                    ' The same rule as for the analysis code: a line that already has an account
                    ' keeps its own sales representative.
                    If Me.Item(e.NewIndex).Account = 0 Then

                        Me.Item(e.NewIndex).SalesRepresentative = RootParent.OrderCustomerDetails.SalesRepresentative

                    End If

                End If

                ' Customers carry no project, so a project is defaulted only by header.
                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me.Item(e.NewIndex).Project = RootParent.Project
                End If

            End If

            ' This handles changes to the account type for the line. If it changes then a new sales order
            ' based on that object will replace the line it was associated with before.
            If e.ListChangedType = ListChangedType.ItemChanged Then
                If Not (e.PropertyDescriptor Is Nothing) Then
                    If e.PropertyDescriptor.Name = "AccountType" Then

                        ' The current flag is saved so that the Finally block restores it even
                        ' when a removal is refused. Turning events off stops RemoveAt and
                        ' InsertItem from raising events and calling back into this handler.
                        Dim raiseEvents As Boolean = Me.RaiseListChangedEvents
                        Try
                            Me.RaiseListChangedEvents = False

                            ' The old line is kept so that the new subclass object can be built
                            ' from its values after it leaves the list.
                            Dim line As ISalesTransactionLine = Me.Item(e.NewIndex)

                            Select Case Me(e.NewIndex).AccountType
                                Case SalesLineType.GL
                                    ' RemoveAt goes through RemoveItem, so the deposit guard
                                    ' applies and the lines after it are marked dirty. InsertItem
                                    ' skips dirty marking because events are off.
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, GLSalesOrderLine.NewObject(line))
                                Case SalesLineType.IC
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, ICSalesOrderLine.NewObject(line))
                                    ' IC and SP lines recalculate their charge after conversion.
                                    ' The other types keep the values copied from the old line.
                                    CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                                Case SalesLineType.JC
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, JCSalesOrderLine.NewObject(line))
                                Case SalesLineType.SV
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, SVSalesOrderLine.NewObject(line))
                                Case SalesLineType.SP
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, SPSalesOrderLine.NewObject(line))
                                    CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                                Case SalesLineType.IR
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, IRSalesOrderLine.NewObject(line))
                                Case SalesLineType.SB
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, SBSalesOrderLine.NewObject(line))
                                Case SalesLineType.DP
                                    Me.RemoveAt(e.NewIndex)
                                    Me.InsertItem(e.NewIndex, DPSalesOrderLine.NewObject(line))
                            End Select

                            ' Reset the line discount to conform with the header amount.
                            If Me.Item(e.NewIndex).CanWriteProperty("DiscountPercentage") Then
                                Me.Item(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                            End If

                            ' Rules run on the replacement line at the same index, which now holds
                            ' the new object.
                            Me.Item(e.NewIndex).RunLineValidationRefreshRules()

                        Finally
                            Me.RaiseListChangedEvents = raiseEvents
                        End Try
                    End If
                End If
            End If
        End Sub
#End Region

#Region " Functions "

        ''' <summary>
        ''' True when a removed line that had already been saved has a nonzero invoiced, delivered,
        ''' returned or credited quantity. Lines never saved are ignored, and an empty deleted list
        ''' gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean

            For Each line As SalesOrderLine In Me.DeletedList
                If Not line.IsNew Then
                    If Not line.QuantityInvoiced = 0 OrElse _
                       Not line.QuantityDelivered = 0 OrElse _
                       Not line.QuantityReturned = 0 OrElse _
                       Not line.QuantityCredited = 0 Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        Public Function IsAnyDeletedLineUsed() As Boolean
            ' Applies the same test as ContainsDeleted, written as a LINQ query over DeletedList.
            Return Me.DeletedList.Any(Function(obj) Not obj.IsNew AndAlso (obj.QuantityInvoiced <> 0 OrElse
                                                                           obj.QuantityDelivered <> 0 OrElse
                                                                           obj.QuantityCredited <> 0 OrElse
                                                                           obj.QuantityReturned <> 0))
        End Function

        ''' <summary>
        ''' Copies every line of another transaction. Events stay off for the whole loop, while each
        ''' AddNew still applies defaults through its direct OnListChanged call. Finally restores
        ''' the flag if a copy fails.
        ''' </summary>
        Public Overloads Sub Add(ByVal source As ISalesTransaction)

            Dim raiseEvents As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False

                For Each line As ISalesTransactionLine In source.Lines
                    Me.Add(line)
                Next

            Finally
                Me.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        Private Overloads Sub Add(ByVal line As ISalesTransactionLine)

            ' AddNew supplies the subclass, the header defaults and validation first. The
            ' assignments below then overwrite those defaults with the source line's values.
            Dim newLine As SalesOrderLine = CType(Me.AddNew(line.AccountType), SalesOrderLine)

            newLine.AccountType = line.AccountType
            newLine.Account = line.Account
            newLine.AnalysisCode = line.AnalysisCode
            newLine.DeliveryDate = line.DeliveryDate
            newLine.Description = line.Description
            newLine.Quantity = line.Quantity
            newLine.Project = line.Project
            newLine.Notes = line.Notes
            ' Only the price matching this order's entry mode is copied, and the line works out
            ' the other one. For example, in Exclusive mode UnitChargeExclusive is copied.
            If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
                newLine.UnitChargeExclusive = line.UnitChargeExclusive
            Else
                newLine.UnitChargeInclusive = line.UnitChargeInclusive
            End If
            newLine.BaseUnitCost = line.BaseUnitCost
            newLine.TaxCode = line.TaxCode
            newLine.SalesRepresentative = line.SalesRepresentative
            newLine.DiscountPercentage = line.DiscountPercentage

        End Sub
#End Region

    End Class

End Namespace
