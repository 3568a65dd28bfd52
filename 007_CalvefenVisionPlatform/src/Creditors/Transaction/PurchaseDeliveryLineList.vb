' Holds the delivery lines of a purchase transaction, with one subclass for each PurchaseLineType,
' and keeps them consistent with the parent transaction and with each other. New lines come in
' through AddNew, or through AddNewCore during data binding. AddNew builds a line of the requested
' type, lets the parent set its starting values, and adds it; OnListChanged then defaults the
' delivery date, source order, analysis code and project from the header or from neighbouring
' lines. A change to a line's Account copies job stage, cost centre and cost category from the
' line above it. A change to its AccountType replaces the line with a new object of the matching
' subclass. Inserting or removing a line marks every later line dirty so that those lines are
' saved again. Loading from a data reader runs with list change events switched off.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.CentralData.AnalysisCodes
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    <Serializable()> Public Class PurchaseDeliveryLineList
        Inherits CalvefenBusinessListBase(Of PurchaseDeliveryLineList, PurchaseDeliveryLine)
        Implements IPurchaseTransactionLineList

#Region " Business Methods "

        ' data binding only calls AddNewCore; overrides for AddNew and RemoveItem
        Protected Overrides Sub RemoveItem(index As Integer)
            ' After removal, the item at index is the one that followed the removed line, so the
            ' loop covers every later line. For example, removing index 2 from five lines marks
            ' the new indices 2 and 3, which were 3 and 4. This marking runs even when list change
            ' events are off.
            MyBase.RemoveItem(index)
            ' If not already been changed enter a dummy change so all the other costed lines are updated e.g. balance brought forward
            For lIndex = index To Count - 1
                If Not Me(lIndex).IsDirty Then
                    CType(Me(lIndex), ITransactionLine).MarkAsDirty()
                End If
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As PurchaseDeliveryLine)
            MyBase.InsertItem(index, item)
            ' With events off, as during Child_Fetch or the AccountType replacement below, no
            ' lines are marked. Otherwise inserting at index 1, which leaves four lines, marks
            ' indices 1 to 3, including the new item itself if it is not already dirty.
            If RaiseListChangedEvents Then
                ' If not already been changed enter a dummy change so all the other costed lines are updated e.g. balance brought forward
                For lIndex = index To Count - 1
                    If Not Me(lIndex).IsDirty Then
                        CType(Me(lIndex), ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If
        End Sub

        Public Function AddNew(type As Enumerations.PurchaseLineType, Optional runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
            Dim line As PurchaseDeliveryLine = Nothing

            Select Case type
                Case PurchaseLineType.GL
                    line = GLPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.IC
                    line = ICPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.JC
                    line = JCPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.JS
                    line = JSPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.FA
                    line = FAPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.SV
                    line = SVPurchaseDeliveryLine.NewObject()
                Case PurchaseLineType.SP
                    line = SPPurchaseDeliveryLine.NewObject()
            End Select

            ' The parent sets its values before Add, so they are already in place when the
            ' ItemAdded handling in OnListChanged runs.
            Me.RootParent.UpdateNewLineValues(line)
            Me.Add(line)

            ' When events are off, Add does not reach OnListChanged, so it is called directly
            ' here. That keeps the defaulting logic running, while OnListChanged itself still
            ' withholds the event from listeners.
            If Not RaiseListChangedEvents Then OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))

            ' When runLineValidationRules is False, ValidateNewLine is not called here and is left
            ' to the caller.
            If runLineValidationRules Then line.ValidateNewLine()

            Return line
        End Function

        Protected Overrides Function AddNewCore() As Object
            ' With an empty list, the type is IC if the licence grants inventory ledger
            ' maintenance and GL otherwise. With lines present, the new line repeats the last
            ' line's type; for example, a last line of JC produces a new JC line.
            If Me.Count = 0 Then
                ' No lines exist, so look for the most standard line type
                ' Initially GL versus IC
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return AddNew(PurchaseLineType.IC)
                Else
                    Return AddNew(PurchaseLineType.GL)
                End If
            Else
                ' lines exist; use them to default the newly added line
                Return AddNew(Me.Last.AccountType)
            End If
        End Function

#End Region

#Region " Child Events "

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)

            ' Only the notification to listeners depends on RaiseListChangedEvents; the defaulting
            ' below always runs, which the direct call in AddNew relies on.
            If RaiseListChangedEvents Then MyBase.OnListChanged(e)
            If e.ListChangedType = ListChangedType.ItemAdded Then
                Me(e.NewIndex).DeliveryDate = Me.RootParent.DeliveryDate

                ' The source order is copied from the line above. A line inserted at index 0 takes
                ' it from the line below instead, and a first and only line keeps its own value.
                If e.NewIndex >= 1 Then Me(e.NewIndex).SourceOrderId = Me(e.NewIndex - 1).SourceOrderId
                If e.NewIndex = 0 AndAlso Count > 1 Then Me(e.NewIndex).SourceOrderId = Me(e.NewIndex + 1).SourceOrderId

                ' ByHeader copies the header analysis code. ByLine copies the supplier's code only
                ' while the line has no account (Account = 0). Any other case leaves the line
                ' unchanged.
                If Me.RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
                ElseIf Me.RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso
                    Me(e.NewIndex).Account = 0 Then
                    Me(e.NewIndex).AnalysisCode = Me.RootParent.SupplierDetails.AnalysisCode
                End If

                ' Under ByHeader the project comes from the header, except for JC lines, which
                ' keep their own project.
                If Me.RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso Me(e.NewIndex).AccountType <> PurchaseLineType.JC Then
                    Me(e.NewIndex).Project = Me.RootParent.Project
                End If
            End If

            ' ItemChanged events without a property descriptor are ignored.
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso Not e.PropertyDescriptor Is Nothing Then
                If e.PropertyDescriptor.Name = "Account" Then

                    Dim raiseEvents = RaiseListChangedEvents
                    Try
                        ' Events are switched off so the property sets below do not notify
                        ' listeners or re-enter this handler. The Finally block restores the
                        ' previous setting even if an exception is thrown.
                        RaiseListChangedEvents = False
                        ' Retrieve the changed object to update
                        Dim targetLine As IPurchaseTransactionLine = Me(e.NewIndex)

                        ' Retrieve the object before to update defaults
                        If e.NewIndex >= 1 Then
                            ' Defaults apply only when both the changed line and the line above it
                            ' are JC or JS; the line at index 0 gets nothing.
                            If targetLine.AccountType = Enumerations.PurchaseLineType.JC _
                                OrElse targetLine.AccountType = Enumerations.PurchaseLineType.JS Then

                                Dim priorLine As IPurchaseTransactionLine = Me(e.NewIndex - 1)
                                If priorLine.AccountType = Enumerations.PurchaseLineType.JC _
                                    OrElse priorLine.AccountType = Enumerations.PurchaseLineType.JS Then

                                    ' Stage is copied only when the prior line has one, the target
                                    ' has none, and the target's job actually defines stages. Cost
                                    ' centre below follows the same pattern.
                                    If priorLine.Stage <> 0 AndAlso
                                        targetLine.Stage = 0 AndAlso
                                        TypeOf Me(e.NewIndex) Is IJobDetail AndAlso
                                        CType(Me(e.NewIndex), IJobDetail).JobDetails.Stages.Any Then
                                        targetLine.Stage = priorLine.Stage
                                    End If

                                    If priorLine.CostCentre <> 0 AndAlso
                                        targetLine.CostCentre = 0 AndAlso
                                        TypeOf Me(e.NewIndex) Is IJobDetail AndAlso
                                        CType(Me(e.NewIndex), IJobDetail).JobDetails.CostCentres.Any Then
                                        targetLine.CostCentre = priorLine.CostCentre
                                    End If

                                    ' Cost category is copied only between lines of the same type,
                                    ' and it overwrites any value the target already holds.
                                    If priorLine.AccountType = targetLine.AccountType Then
                                        targetLine.CostCategory = priorLine.CostCategory
                                    End If

                                End If

                            End If
                        End If


                    Finally
                        RaiseListChangedEvents = raiseEvents
                    End Try

                ElseIf e.PropertyDescriptor.Name = "AccountType" Then

                    Dim raiseEvents = RaiseListChangedEvents
                    Try
                        ' The old line is removed and a new subclass instance built from it is
                        ' inserted at the same index. With events off, RemoveItem still marks the
                        ' following lines dirty, but InsertItem skips its marking.
                        RaiseListChangedEvents = False

                        ' The line is captured before removal because Me(e.NewIndex) refers to the
                        ' replacement afterwards.
                        Dim targetLine As IPurchaseTransactionLine = Me(e.NewIndex)
                        With Me(e.NewIndex)
                            Select Case Me(e.NewIndex).AccountType
                                Case Enumerations.PurchaseLineType.GL
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, GLPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.IC
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, ICPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.JC
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, JCPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.JS
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, JSPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.FA
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, FAPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.SV
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, SVPurchaseDeliveryLine.NewObject(targetLine))
                                Case Enumerations.PurchaseLineType.SP
                                    Me.RemoveAt(e.NewIndex)
                                    InsertItem(e.NewIndex, SPPurchaseDeliveryLine.NewObject(targetLine))
                            End Select
                        End With

                        ' Validates whatever line now sits at the index; if the new type matched
                        ' no case, that is still the original line.
                        Me(e.NewIndex).ValidateNewLine()

                    Finally
                        RaiseListChangedEvents = raiseEvents
                    End Try

                End If
            End If

            If ContainsDeleted AndAlso e.ListChangedType = ListChangedType.ItemDeleted Then
                ' This runs only when at least one previously saved line has been deleted. It then
                ' marks deleted the tracking of every line in DeletedList that has tracking,
                ' including lines that were never saved.
                DeletedList.ForEach(Sub(d)
                                        If TypeOf d Is ITrackingTransactionLine Then
                                            Dim t As TransactionLineTracking = DirectCast(d, ITrackingTransactionLine).Tracking

                                            If Not t Is Nothing Then
                                                t.MarkDeleted()
                                            End If
                                        End If
                                    End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Lines that were added and removed before any save do not count, and an empty DeletedList
        ''' gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each child As PurchaseDeliveryLine In DeletedList
                If Not child.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region "  Create  "

        Private Sub New()
            ' require use of factory methods
            MyBase.New()
        End Sub

        Friend Shared Function NewList() As PurchaseDeliveryLineList
            Return DataPortal.CreateChild(Of PurchaseDeliveryLineList)()
        End Function

#End Region

#Region "  Fetch  "

        Friend Shared Function GetList(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As PurchaseDeliveryLineList
            Return DataPortal.FetchChild(Of PurchaseDeliveryLineList)(edr, currencyDetails)
        End Function

        ' Load the lines without raising list changed events
        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo)

            ' Events are off during loading, so OnListChanged's defaulting and InsertItem's dirty
            ' marking do not run and the fetched values are kept.
            RaiseListChangedEvents = False

            With edr

                While .Read

                    ' Rows whose type matches no case are skipped.
                    Select Case .GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")
                        Case PurchaseLineType.GL
                            Me.Add(GLPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.IC
                            Me.Add(ICPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.JC
                            Me.Add(JCPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.JS
                            Me.Add(JSPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.FA
                            Me.Add(FAPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.SV
                            Me.Add(SVPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.SP
                            Me.Add(SPPurchaseDeliveryLine.GetObject(edr, currencyDetails))
                    End Select

                End While

            End With
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Parent Properties "

        Public ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
            Get
                ' DirectCast throws if the parent does not implement IPurchaseTransaction.
                Return DirectCast(Parent, IPurchaseTransaction)
            End Get
        End Property

#End Region

    End Class

End Namespace
