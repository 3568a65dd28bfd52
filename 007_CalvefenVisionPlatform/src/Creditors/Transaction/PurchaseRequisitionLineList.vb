' Holds the lines of a purchase requisition as a CSLA child list of typed line objects (GL, IC,
' JC, JS, FA, SV, SP), each built by its own class factory. AddNew creates lines and applies
' header values from the owning transaction. OnListChanged then fills header defaults into added
' lines, copies job costing fields from the line above when an account changes, and swaps a line
' for an object of the matching class when its type changes. Inserts and removals mark shifted
' lines dirty, and RaiseListChangedEvents is switched off during loading and during these internal
' edits so they do not feed back into the handlers.
Namespace Creditors.Transaction
''' <summary>
''' TransactionalType for a collection of <see cref="PurchaseRequisitionLine"/>
''' </summary>
''' <remarks>
''' </remarks>
<Serializable()> _
Public Class PurchaseRequisitionLineList
    Inherits Core.CalvefenBusinessListBase(Of PurchaseRequisitionLineList, PurchaseRequisitionLine)
    Implements IPurchaseTransactionLineList

#Region " Business Methods "

    ''' <summary>
    ''' When Removing an item from the collection <i>ensure</i> that all following records are tagged as Dirty
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        MyBase.RemoveItem(index)

        For i As Integer = index To Me.Count - 1
            If Not Me(i).IsDirty Then
                DirectCast(Me(i), Core.Transaction.ITransactionLine).MarkAsDirty()
            End If
        Next

    End Sub

    ''' <summary>
    ''' When Adding/Inserting an item into an collection <i>ensure</i> that a) all new records are tagged as Dirty
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Transaction.PurchaseRequisitionLine)
        MyBase.InsertItem(index, item)

        ' Following lines are dirtied only while list events are raised, so rows added during
        ' Child_Fetch stay clean, and the same-position replacement in the account type handler,
        ' which runs with events off, does not dirty the lines after it.
        If RaiseListChangedEvents Then
            For i As Integer = index To Me.Count - 1
                If Not Me(i).IsDirty Then
                    DirectCast(Me(i), Core.Transaction.ITransactionLine).MarkAsDirty()
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' AddNew
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="runLineValidationRules"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNew(ByVal type As Core.Enumerations.PurchaseLineType, Optional ByVal runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
        Dim newLine As PurchaseRequisitionLine = Nothing
        Select Case type
            Case Core.Enumerations.PurchaseLineType.GL : newLine = GLPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.IC : newLine = ICPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.JC : newLine = JCPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.JS : newLine = JSPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.FA : newLine = FAPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.SV : newLine = SVPurchaseRequisitionLine.NewObject
            Case Core.Enumerations.PurchaseLineType.SP : newLine = SPPurchaseRequisitionLine.NewObject
        End Select

        ' The owning transaction applies its header values before the line joins the list, so the
        ' ItemAdded defaults in OnListChanged work on a line that already carries them.
        Me.RootParent.UpdateNewLineValues(newLine)

        Me.Add(newLine)
        ' With events suppressed, Add sends no notification, so ItemAdded is raised by hand for
        ' the new last position; OnListChanged then still applies the header defaults but does not
        ' pass the event on to listeners.
        If Not RaiseListChangedEvents Then OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))

        ' Passing False skips ValidateNewLine and leaves validation of the new line to the caller.
        If runLineValidationRules Then newLine.ValidateNewLine()

        Return newLine
    End Function

    ''' <summary>
    ''' AddNewCore
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Overrides the Default AddNew method thus allowing implementation specific AddNew methods using the CalvefenBusinessListBase</remarks>
    Protected Overrides Function AddNewCore() As Object
        ' Called by the binding AddNew: an empty list starts with an IC line if the licence grants
        ' inventory ledger maintenance, otherwise a GL line, and a non-empty list repeats the type
        ' of its last line, so after an FA line the next row is FA too.
        If Me.Count = 0 Then
            If Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                Return Me.AddNew(Core.Enumerations.PurchaseLineType.IC)
            Else
                Return Me.AddNew(Core.Enumerations.PurchaseLineType.GL)
            End If
        Else
            Return Me.AddNew(Me.Last.AccountType)
        End If
    End Function

    ''' <summary>
    ''' OnListChanged
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' Listeners are notified only while events are raised, but the defaulting below runs in
        ' either case, which the manual ItemAdded call in AddNew relies on.
        If Me.RaiseListChangedEvents Then MyBase.OnListChanged(e)

        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
            ' The first line (index 0) keeps its own delivery date; only later lines take the
            ' header's date.
            If e.NewIndex >= 1 Then
                Me(e.NewIndex).DeliveryDate = Me.RootParent.DeliveryDate
            End If

            ' By header, every added line takes the header analysis code; by line, only a line
            ' with no account yet (Account = 0) takes the supplier's code, and a line that already
            ' has an account keeps its own.
            If RootParent.Defaults.CR.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then
                Me(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode 'Default Analysis Code
            ElseIf Me.RootParent.Defaults.CR.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByLine Then
                If Me(e.NewIndex).Account = 0 Then 'No Account Selected
                    Me(e.NewIndex).AnalysisCode = Me.RootParent.SupplierDetails.AnalysisCode 'Default from Supplier
                End If
            End If

            ' Project is copied from the header only when the project level is by header.
            If Me.RootParent.Defaults.CR.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then
                Me(e.NewIndex).Project = Me.RootParent.Project
            End If
        End If

        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso e.PropertyDescriptor IsNot Nothing Then
            ''**************************************************
            ''* handle changing on the account property
            ''**************************************************
            If e.PropertyDescriptor.Name = "Account" Then
                ' Events are turned off so that setting Stage, CostCentre or CostCategory below
                ' raises no further ItemChanged back into this handler; the earlier setting is
                ' restored in Finally even if a setter throws.
                Dim raiseList As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False

                    Dim jobItem As IPurchaseTransactionLine = Me(e.NewIndex)
                    ' Defaults apply only when both this line and the one above are job lines (JC
                    ' or JS). Stage and cost centre are copied only when the previous line has
                    ' one, this line has none and this line's job offers stages or cost centres;
                    ' cost category needs both lines to be the same type, so JC after JC copies it
                    ' but JC after JS does not.
                    If e.NewIndex >= 1 Then
                        If jobItem.AccountType = Core.Enumerations.PurchaseLineType.JC OrElse _
                           jobItem.AccountType = Core.Enumerations.PurchaseLineType.JS Then
                            Dim prevItem As IPurchaseTransactionLine = Me(e.NewIndex - 1)
                            If prevItem.AccountType = Core.Enumerations.PurchaseLineType.JC OrElse _
                               prevItem.AccountType = Core.Enumerations.PurchaseLineType.JS Then
                                'Default stage code if the previous line had one
                                If Not prevItem.Stage = 0 AndAlso jobItem.Stage = 0 AndAlso TypeOf (Me(e.NewIndex)) Is JobCosting.Transaction.IJobDetail Then
                                    If DirectCast(Me(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.Stages.Any Then
                                        jobItem.Stage = prevItem.Stage
                                    End If
                                End If

                                'Default cost centre if the previous line had one
                                If Not prevItem.CostCentre = 0 AndAlso jobItem.CostCentre = 0 AndAlso TypeOf (Me(e.NewIndex)) Is JobCosting.Transaction.IJobDetail Then
                                    If DirectCast(Me(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.CostCentres.Any Then
                                        jobItem.CostCentre = prevItem.CostCentre
                                    End If
                                End If

                                'Default cost category if the previous line had one
                                If prevItem.AccountType = jobItem.AccountType Then
                                    jobItem.CostCategory = prevItem.CostCategory
                                End If
                            End If
                        End If
                    End If
                Finally
                    Me.RaiseListChangedEvents = raiseList
                End Try
            End If

            ''**************************************************
            ''* handle changing on the account type property
            ''**************************************************
            If e.PropertyDescriptor.Name = "AccountType" Then
                Dim raiseList As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    ' The old line is captured before removal so the replacement can be built from
                    ' it through the matching NewObject(source) factory.
                    Dim item As IPurchaseTransactionLine = Me(e.NewIndex)

                    Select Case Me(e.NewIndex).AccountType
                        Case Core.Enumerations.PurchaseLineType.GL
                            ' RemoveAt goes through the RemoveItem override, which dirties the
                            ' lines after this position, and InsertItem then puts an object of the
                            ' class for the new type back at the same index, so the list length is
                            ' unchanged.
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, GLPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, ICPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.JC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JCPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.JS
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JSPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.FA
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, FAPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.SV
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SVPurchaseRequisitionLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.SP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SPPurchaseRequisitionLine.NewObject(item))
                    End Select

                    Me(e.NewIndex).ValidateNewLine()
                Finally
                    Me.RaiseListChangedEvents = raiseList
                End Try
            End If
        End If

    End Sub

    Friend Function ContainsDeleted() As Boolean
        ' Lines that were still new when removed are skipped, so only removals of already stored
        ' lines count; an empty deleted list gives False.
        For Each item As PurchaseRequisitionLine In Me.DeletedList
            If Not item.IsNew Then Return True
        Next
        Return False
    End Function

#End Region

    'Not intended to be used as a stand alone object but rather as data contained in the 'RootParent'

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so the list is created only through NewList or GetList via the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' NewList
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create a Child (ie non ROOT) object from the Parent Object by calling the DataPortal.CreateChild
    ''' </remarks>
    Friend Shared Function NewList() As PurchaseRequisitionLineList
        Return Csla.DataPortal.CreateChild(Of PurchaseRequisitionLineList)()
    End Function

    ''' <summary>
    ''' GetList
    ''' </summary>
    ''' <param name="edr"></param>
    ''' <param name="currencyDetails"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As PurchaseRequisitionLineList
        Return Csla.DataPortal.FetchChild(Of PurchaseRequisitionLineList)(edr, currencyDetails)
    End Function


    ''' <summary>
    ''' Child_Fetch
    ''' </summary>
    ''' <param name="edr"></param>
    ''' <param name="currencyDetails"></param>
    ''' <remarks></remarks>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo)
        ' Events are off while rows are read so that Add neither dirties loaded lines through
        ' InsertItem nor runs the defaulting in OnListChanged; afterwards they are set to True
        ' rather than restored to an earlier value.
        Me.RaiseListChangedEvents = False

        With edr
            While .Read
                ' Each row is dispatched on its line type to that class's GetObject; a row whose
                ' type matches none of the cases adds no line.
                Select Case .GetEnum(Of Core.Enumerations.PurchaseLineType)("PurchaseLineTypeId")
                    Case Core.Enumerations.PurchaseLineType.GL : Me.Add(GLPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.IC : Me.Add(ICPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.JC : Me.Add(JCPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.JS : Me.Add(JSPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.FA : Me.Add(FAPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.SV : Me.Add(SVPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                    Case Core.Enumerations.PurchaseLineType.SP : Me.Add(SPPurchaseRequisitionLine.GetObject(edr, currencyDetails))
                End Select
            End While
        End With

        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region " IPurchaseTransactionLineList Implementation "

    Public ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
        Get
            ' The owning transaction is the list's CSLA parent, and AddNew and OnListChanged read
            ' header values and defaults through it.
            Return DirectCast(Me.Parent, IPurchaseTransaction)
        End Get
    End Property

#End Region

End Class

End Namespace
