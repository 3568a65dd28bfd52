' Holds the lines of a purchase order as a child list under the purchase transaction returned by
' RootParent, building the matching line subclass for each purchase line type whenever a line is
' added, loaded from a data reader, or changes type. The parent supplies defaults for new lines
' and header values such as delivery date, analysis code and project. OnListChanged applies these
' to added lines and reacts to edits of Account and AccountType. It turns list-change events off
' while it copies values or swaps line objects, then restores them. Inserting or removing a line
' marks the lines that shift position as dirty.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Creditors.Transaction

    <Serializable()> _
    Public Class PurchaseOrderLineList
        Inherits CalvefenBusinessListBase(Of PurchaseOrderLineList, PurchaseOrderLine)
        Implements IPurchaseTransactionLineList

#Region " Business Methods "

        ''' <summary>
        ''' DirectCast gives Nothing when the list has no parent yet, and throws if the parent is
        ''' not an IPurchaseTransaction.
        ''' </summary>
        Public ReadOnly Property RootParent As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
            Get
                Return DirectCast(Parent, IPurchaseTransaction)
            End Get
        End Property

        ''' <summary>
        ''' After the base removal, the lines that moved up start at the same index. For example,
        ''' removing index 2 from five lines leaves four, and indexes 2 and 3 are marked.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)

            ' mark all lower lines as dirty
            For i As Integer = index To Me.Count - 1
                If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
            Next
        End Sub

        ''' <summary>
        ''' Marking only happens while events are raised. This keeps lines added during Child_Fetch
        ''' clean, and it also skips lines reinserted by the AccountType swap in OnListChanged.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As PurchaseOrderLine)
            MyBase.InsertItem(index, item)

            ' mark all lower lines as dirty
            If RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
                Next
            End If
        End Sub

        ''' <summary>
        ''' A type outside the Select leaves line as Nothing. Parent defaults are applied before
        ''' Add, so the ItemAdded handling in OnListChanged runs afterward and can override them.
        ''' </summary>
        Public Function AddNew(type As PurchaseLineType, Optional runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
            Dim line As PurchaseOrderLine = Nothing

            Select Case type
                Case PurchaseLineType.GL
                    line = GLPurchaseOrderLine.NewObject
                Case PurchaseLineType.IC
                    line = ICPurchaseOrderLine.NewObject
                Case PurchaseLineType.JC
                    line = JCPurchaseOrderLine.NewObject
                Case PurchaseLineType.JS
                    line = JSPurchaseOrderLine.NewObject
                Case PurchaseLineType.FA
                    line = FAPurchaseOrderLine.NewObject
                Case PurchaseLineType.SV
                    line = SVPurchaseOrderLine.NewObject
                Case PurchaseLineType.SP
                    line = SPPurchaseOrderLine.NewObject

            End Select

            RootParent.UpdateNewLineValues(line)

            Add(line)

            ' With events off, the base Add raises no notification, so the ItemAdded defaulting is
            ' invoked directly. The override still skips the public event.
            If Not RaiseListChangedEvents Then OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))

            ' Callers can pass False to defer validation, for example while they fill in a line
            ' themselves.
            If runLineValidationRules Then
                line.ValidateNewLine()
            End If

            Return line
        End Function

        ''' <summary>
        ''' Data binding's add-new creates a line of the same type as the last one. For example, a
        ''' list ending in a JC line gets a new JC line. The first line is IC when the inventory
        ''' ledger maintenance right is licensed, otherwise GL.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                If Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return AddNew(PurchaseLineType.IC)
                Else
                    Return AddNew(PurchaseLineType.GL)
                End If
            Else
                Return AddNew(Me.Last.AccountType)
            End If
        End Function

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            ' Only the public notification is gated here; the defaulting below runs whether or not
            ' events are raised.
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            If e.ListChangedType = ListChangedType.ItemAdded Then
                ' The first line, at index 0, keeps its own delivery date; only lines from index 1
                ' onward take the header's date.
                If e.NewIndex >= 1 Then
                    Me(e.NewIndex).DeliveryDate = Me.RootParent.DeliveryDate
                End If

                ' ByHeader always copies the header analysis code. ByLine fills in the supplier's
                ' code only while the line has no account (Account = 0).
                If RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode

                ElseIf RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).AnalysisCode = RootParent.SupplierDetails.AnalysisCode
                    End If

                End If

                If RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    ' Job costing lines keep their own project even when the project is set at
                    ' header level.
                    If Me(e.NewIndex).AccountType <> PurchaseLineType.JC Then
                        Me(e.NewIndex).Project = RootParent.Project
                    End If
                End If
            End If

            'we have change the account 
            If e.ListChangedType = ListChangedType.ItemChanged Then
                If e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "Account" Then
                    ' The current event state is saved so the Finally block can restore it even if
                    ' a copied assignment throws.
                    Dim oldRaisedListStatus As Boolean = Me.RaiseListChangedEvents

                    Try
                        Me.RaiseListChangedEvents = False

                        Dim currentItem As IPurchaseTransactionLine = Me(e.NewIndex)

                        'the current line is thr child of another line
                        If e.NewIndex >= 1 Then

                            'the current line is a job
                            If currentItem.AccountType = PurchaseLineType.JC OrElse _
                                currentItem.AccountType = PurchaseLineType.JS Then

                                Dim parentLine As IPurchaseTransactionLine = Me(e.NewIndex - 1)

                                'the line before is a job too
                                If parentLine.AccountType = PurchaseLineType.JC OrElse _
                                    parentLine.AccountType = PurchaseLineType.JS Then

                                    'if the parent has a stage but the current dont we use the parent's stage
                                    If parentLine.Stage <> 0 _
                                        AndAlso currentItem.Stage = 0 _
                                        AndAlso TypeOf Me(e.NewIndex) Is IJobDetail _
                                        AndAlso DirectCast(Me(e.NewIndex), IJobDetail).JobDetails.Stages.Any Then

                                        currentItem.Stage = parentLine.Stage
                                    End If

                                    'if the parent has a CostCentre but the current dont we use the parent's CostCentre
                                    If parentLine.CostCentre <> 0 _
                                        AndAlso currentItem.CostCentre = 0 _
                                        AndAlso TypeOf Me(e.NewIndex) Is IJobDetail _
                                        AndAlso DirectCast(Me(e.NewIndex), IJobDetail).JobDetails.CostCentres.Any Then

                                        currentItem.CostCentre = parentLine.CostCentre
                                    End If

                                    'we have the same category we use it
                                    If parentLine.AccountType = currentItem.AccountType Then
                                        ' Unlike Stage and CostCentre, the cost category is copied
                                        ' even when the current line already has one, as long as
                                        ' both lines are the same type.
                                        currentItem.CostCategory = parentLine.CostCategory
                                    End If
                                End If
                            End If
                        End If
                    Finally
                        Me.RaiseListChangedEvents = oldRaisedListStatus
                    End Try
                End If
            End If

            'in change of account type we will recreate another item withe the new type 
            If e.ListChangedType = ListChangedType.ItemChanged Then
                ' The null-conditional check skips notifications that have no property descriptor.
                If e.PropertyDescriptor?.Name = "AccountType" Then
                    Dim oldRaisedListStatus As Boolean = Me.RaiseListChangedEvents

                    Try
                        Me.RaiseListChangedEvents = False

                        ' The line is captured before RemoveAt, so the replacement can be built
                        ' from its values at the same index.
                        Dim currentItem As IPurchaseTransactionLine = Me(e.NewIndex)

                        Select Case Me(e.NewIndex).AccountType
                            Case PurchaseLineType.GL
                                ' RemoveItem marks the lines from this index downward as dirty,
                                ' but the following InsertItem does not, because events are off at
                                ' this point.
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, GLPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.IC
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, ICPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.JC
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, JCPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.JS
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, JSPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.FA
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, FAPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.SV
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, SVPurchaseOrderLine.NewObject(currentItem))
                            Case PurchaseLineType.SP
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, SPPurchaseOrderLine.NewObject(currentItem))
                        End Select

                        ' The replacement line is validated as a new line, whichever type it
                        ' became.
                        CType(Me(e.NewIndex), Transaction.PurchaseOrderLine).ValidateNewLine()
                    Finally
                        Me.RaiseListChangedEvents = oldRaisedListStatus
                    End Try
                End If
            End If

        End Sub

        Friend Function ContainsDeleted() As Boolean

            ' Returns True as soon as any removed line that was not new has a non-zero invoiced,
            ' delivered, returned or credited quantity. New lines and an empty DeletedList give
            ' False.
            For Each line As PurchaseOrderLine In DeletedList
                If Not line.IsNew _
                    AndAlso (line.QuantityInvoiced <> 0 OrElse line.QuantityDelivered <> 0 _
                         OrElse line.QuantityReturned <> 0 OrElse line.QuantityCredited <> 0) Then

                    Return True
                End If

            Next

            Return False

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation through the DataPortal factory methods below.
        ''' </summary>
        Private Sub New()
            ' use factory methods instead
        End Sub

        Friend Shared Function NewList() As PurchaseOrderLineList
            ' CreateChild builds an empty list as a child object of the purchase order.
            Return DataPortal.CreateChild(Of PurchaseOrderLineList)()
        End Function

        Friend Shared Function GetList(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Platform.Common.CurrencyDetailInfo) As PurchaseOrderLineList
            ' The reader and currency details are passed through FetchChild to Child_Fetch.
            Return DataPortal.FetchChild(Of PurchaseOrderLineList)(edr, currencyDetails)
        End Function

        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Platform.Common.CurrencyDetailInfo)
            ' Events are off during loading so InsertItem does not mark fetched lines as dirty.
            RaiseListChangedEvents = False
            With edr
                While .Read
                    ' Each row's PurchaseLineTypeId selects the subclass that reads the row; rows
                    ' of any other type are skipped.
                    Select Case .GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")
                        Case PurchaseLineType.GL
                            Me.Add(GLPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.IC
                            Me.Add(ICPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.JC
                            Me.Add(JCPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.JS
                            Me.Add(JSPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.FA
                            Me.Add(FAPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.SV
                            Me.Add(SVPurchaseOrderLine.GetObject(edr, currencyDetails))

                        Case PurchaseLineType.SP
                            Me.Add(SPPurchaseOrderLine.GetObject(edr, currencyDetails))

                    End Select
                End While
            End With
            ' Events are switched back on unconditionally once the reader is exhausted.
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
