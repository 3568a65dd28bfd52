' Holds the lines of a purchase return and creates the right line class for each PurchaseLineType,
' whether a line is added by code or by binding, is retyped in place, or is read from a data
' reader. AddNew and AddNewCore build lines, apply defaults from the root parent transaction and
' optionally validate them. OnListChanged reacts to added lines and to Account or AccountType
' edits by filling analysis code, project, stage, cost centre and category, or by swapping the
' line for an object of its new type. RaiseListChangedEvents is switched off around the fetch and
' the internal swaps so those steps do not re-enter the handlers or mark loaded lines dirty.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Licensing

Namespace Creditors.Transaction
    <Serializable()> _
    Public Class PurchaseReturnLineList
        Inherits Core.CalvefenBusinessListBase(Of PurchaseReturnLineList, PurchaseReturnLine)
        Implements IPurchaseTransactionLineList

#Region " Business Methods "

        ''' <summary>
        ''' Casts Parent to IPurchaseTransaction; the defaults, analysis code, project and supplier
        ''' details used below all come from it, so the list must belong to such a transaction
        ''' before lines are added.
        ''' </summary>
        Public ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
            Get
                Return CType(MyBase.Parent, IPurchaseTransaction)
            End Get
        End Property

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)

            For i As Integer = index To Me.Count - 1
                If Not Me.Item(i).IsDirty Then CType(Me.Item(i), ITransactionLine).MarkAsDirty()
            Next
        End Sub

        ''' <summary>
        ''' Lines are only marked dirty when events are raised, so rows added by Child_Fetch and
        ''' replacements inserted by the AccountType swap do not touch the lines after them.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PurchaseReturnLine)
            MyBase.InsertItem(index, item)

            If Me.RaiseListChangedEvents = True Then
                For i As Integer = index To Me.Count - 1
                    If Not Me.Item(i).IsDirty Then CType(Me.Item(i), ITransactionLine).MarkAsDirty()
                Next
            End If
        End Sub

        ''' <summary>
        ''' When events are off, MyBase.Add raises nothing, so OnListChanged is called directly with
        ''' ItemAdded at the last index; this still applies the analysis code and project defaults.
        ''' An unknown type throws before anything is added.
        ''' </summary>
        Public Function AddNew(ByVal type As PurchaseLineType, Optional ByVal runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
            Dim value As PurchaseReturnLine

            Select Case type
                Case PurchaseLineType.GL : value = GLPurchaseReturnLine.NewObject()
                Case PurchaseLineType.IC : value = ICPurchaseReturnLine.NewObject()
                Case PurchaseLineType.JC : value = JCPurchaseReturnLine.NewObject()
                Case PurchaseLineType.JS : value = JSPurchaseReturnLine.NewObject()
                Case PurchaseLineType.FA : value = FAPurchaseReturnLine.NewObject()
                Case PurchaseLineType.SV : value = SVPurchaseReturnLine.NewObject()
                Case PurchaseLineType.SP : value = SPPurchaseReturnLine.NewObject()
                Case Else : Throw New ArgumentOutOfRangeException("Unknown transaction type passed to AddNew method")
            End Select

            'Set default values for line
            Me.RootParent.UpdateNewLineValues(value)

            'Add line to collection
            MyBase.Add(value)

            'Explicitly add it to the list
            If Not Me.RaiseListChangedEvents Then Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))

            ' Validation runs after defaults are set and the line is in the list, so the rules see
            ' the header values; pass False when the caller sets more fields first.
            If runLineValidationRules Then value.ValidateNewLine()

            'Return line
            Return value
        End Function

        ''' <summary>
        ''' Used when a bound grid adds a row. An empty list starts with an IC line if the licence
        ''' grants inventory ledger maintenance, otherwise GL; later rows copy the last line's type,
        ''' so after a JC line the new row is JC.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If MyBase.Count = 0 Then
                If Calvefen.Vision.Platform.Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return Me.AddNew(PurchaseLineType.IC)
                Else
                    Return Me.AddNew(PurchaseLineType.GL)
                End If
            Else
                Return Me.AddNew(Me.Last.AccountType)
            End If
        End Function


        ''' <summary>
        ''' Only the outward event depends on RaiseListChangedEvents; the default handling below
        ''' always runs, which is what AddNew relies on when events are off.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            If Me.RaiseListChangedEvents Then MyBase.OnListChanged(e)

            If e.ListChangedType = ListChangedType.ItemAdded Then
                'Set default analysis code ONLY if header analysis code is null or
                'the option to set analysis code for each line is enabled.
                If (Me.RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader) Then
                    ' ByHeader copies the header analysis code to every new line.
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
                ElseIf (Me.RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso _
                        Me.Item(e.NewIndex).Account = 0) Then
                    ' ByLine gives the supplier's analysis code only to a line with no account yet
                    ' (Account = 0); otherwise the line keeps its own code.
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.SupplierDetails.AnalysisCode
                End If

                'Set the default prject if defaults permit and linetype isn't JC
                If (Me.RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso _
                    Me.Item(e.NewIndex).AccountType <> PurchaseLineType.JC) Then

                    'Header Level Project
                    Me.Item(e.NewIndex).Project = Me.RootParent.Project
                End If
            End If

            'Handle setting stages and cost centres 
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso _
                Not e.PropertyDescriptor Is Nothing AndAlso e.PropertyDescriptor.Name = "Account" Then

                ' Events are off while values are copied so the setters' change notifications
                ' cannot re-enter this handler; Finally restores the previous setting even if a
                ' copy throws.
                Dim wasRaising As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False

                    Dim newLine As IPurchaseTransactionLine = Me(e.NewIndex)
                    ' The first line has no previous line, so nothing is copied to it; both lines
                    ' must be JC or JS.
                    If e.NewIndex >= 1 Then
                        If newLine.AccountType = PurchaseLineType.JC OrElse _
                            newLine.AccountType = PurchaseLineType.JS Then

                            Dim previousLine As IPurchaseTransactionLine = Me(e.NewIndex - 1)

                            If previousLine.AccountType = PurchaseLineType.JC OrElse _
                                previousLine.AccountType = PurchaseLineType.JS Then

                                If previousLine.Stage <> 0 AndAlso _
                                    newLine.Stage = 0 AndAlso _
                                    TypeOf Me.Item(e.NewIndex) Is IJobDetail AndAlso _
                                    CType(Me.Item(e.NewIndex), IJobDetail).JobDetails.Stages.Any Then newLine.Stage = previousLine.Stage

                                ' Cost centre follows the same rule as stage, checked against the
                                ' job's cost centres.
                                If previousLine.CostCentre <> 0 AndAlso _
                                  newLine.CostCentre = 0 AndAlso _
                                  TypeOf Me.Item(e.NewIndex) Is IJobDetail AndAlso _
                                  CType(Me.Item(e.NewIndex), IJobDetail).JobDetails.CostCentres.Any Then newLine.CostCentre = previousLine.CostCentre

                                'copy category across if new line is of same type (copy on purpose even if null)
                                If previousLine.AccountType = newLine.AccountType Then newLine.CostCategory = previousLine.CostCategory

                            End If
                        End If
                    End If
                Finally
                    Me.RaiseListChangedEvents = wasRaising
                End Try
            End If


            'Handle the current object being brought in as a type change 
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso _
             Not e.PropertyDescriptor Is Nothing AndAlso e.PropertyDescriptor.Name = "AccountType" Then

                ' Events are off so removing and inserting the line does not raise events that
                ' would run this handler again.
                Dim wasRaising As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False

                    ' Keeps the old line object so the replacement's NewObject factory can take
                    ' values from it.
                    Dim oldValue As IPurchaseTransactionLine = Me(e.NewIndex)

                    ' AccountType already holds the new type; the old object is removed and an
                    ' object of the matching class is inserted at the same index. A type not
                    ' listed leaves the line as it is.
                    Select Case Me(e.NewIndex).AccountType
                        Case PurchaseLineType.GL : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, GLPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.IC : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, ICPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.JC : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, JCPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.JS : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, JSPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.FA : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, FAPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.SV : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, SVPurchaseReturnLine.NewObject(oldValue))
                        Case PurchaseLineType.SP : MyBase.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, SPPurchaseReturnLine.NewObject(oldValue))
                    End Select
                    ' Validates the line now at the index, whether it is the replacement or the
                    ' unchanged line.
                    Me(e.NewIndex).ValidateNewLine()
                Finally
                    Me.RaiseListChangedEvents = wasRaising
                End Try
            End If

            'Handle any deleted child objects
            If Me.ContainsDeleted AndAlso e.ListChangedType = ListChangedType.ItemDeleted Then

                '' Illustrates How to process deleted child items in a synch cycle

                'This code is used to identify deleted items during Save
                'The MyBase.DeletedList is Cleared by DataPortal_Update 
                'so any Me.DeletedList Processing is done here
                'Mark all deleted child items as deleted and removed from the TrackingInfo Collection 

                MyBase.DeletedList.ForEach(Sub(d)
                                               ' Deleted lines that carry tracking have that
                                               ' tracking marked deleted; lines with no tracking
                                               ' object are skipped.
                                               If TypeOf d Is ITrackingTransactionLine Then

                                                   Dim tracking As TransactionLineTracking = CType(d, ITrackingTransactionLine).Tracking
                                                   If Not tracking Is Nothing Then
                                                       tracking.MarkDeleted()
                                                   End If

                                               End If
                                           End Sub)
            End If

        End Sub

        ''' <summary>
        ''' Returns True when any deleted line is not new, meaning it was loaded from storage; lines
        ''' added and removed before a save do not count, and an empty deleted list gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each item As PurchaseReturnLine In Me.DeletedList
                If Not item.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' Creates an empty child list through the data portal.
        ''' </summary>
        Friend Shared Function NewList() As PurchaseReturnLineList

            Return DataPortal.CreateChild(Of PurchaseReturnLineList)()

        End Function

        ''' <summary>
        ''' The data portal passes the reader and currency details on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As PurchaseReturnLineList

            Return DataPortal.FetchChild(Of PurchaseReturnLineList)(edr, currencyDetails)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads every row and adds the line class chosen by PurchaseLineTypeId; rows with a type
        ''' not listed are skipped. Events are off, so the loaded lines are not marked dirty and do
        ''' not get the added-line defaults.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)

            Me.RaiseListChangedEvents = False
            With edr
                Do While .Read()
                    Select Case .GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")
                        Case PurchaseLineType.GL : MyBase.Add(GLPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.IC : MyBase.Add(ICPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.JC : MyBase.Add(JCPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.JS : MyBase.Add(JSPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.FA : MyBase.Add(FAPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.SV : MyBase.Add(SVPurchaseReturnLine.GetObject(edr, currencyDetails))
                        Case PurchaseLineType.SP : MyBase.Add(SPPurchaseReturnLine.GetObject(edr, currencyDetails))
                    End Select
                Loop
            End With
            ' Sets events back to True rather than to their earlier value.
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
