' Holds the lines of a purchase invoice and keeps them consistent with the header and with one
' another. Each line is a PurchaseInvoiceLine subclass chosen by its PurchaseLineType, both when
' it is fetched from a data reader and when it is added new. When a line's type changes, the
' object is replaced with one of the new subclass built from the old line. OnListChanged is the
' hub: added lines take defaults from the parent transaction and from neighbouring lines, and
' account changes on job lines copy stage, cost centre and cost category from the line above.
' Inserts and removals mark the following lines dirty so they are saved again.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors.Transaction
Namespace Creditors.Transaction
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator doesn't return a value on all code paths
<Serializable>
Public Class PurchaseInvoiceLineList
Inherits Core.CalvefenBusinessListBase(Of PurchaseInvoiceLineList, PurchaseInvoiceLine)
Implements IPurchaseTransactionLineList


#Region " Get and Set "

    Public ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
        Get
            ' The parent is cast to IPurchaseTransaction, and the header defaults and supplier
            ' details used below all come from it.
            Return CType(Parent, IPurchaseTransaction)
        End Get
    End Property

#End Region

#Region " Collection Events "

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' After a removal every later line has moved up one place, so each clean one is marked
        ' dirty. For example, removing index 2 of five lines marks the lines now at 2 and 3.
        MyBase.RemoveItem(index)
        For i As Integer = index To Me.Count - 1
            If Not CType(Me(i), Csla.Core.IEditableBusinessObject).IsDirty Then
                CType(Me(i), ITransactionLine).MarkAsDirty()
            End If
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As PurchaseInvoiceLine)
        MyBase.InsertItem(index, item)
        ' This is skipped while list events are off, as during Child_Fetch, so lines loaded from
        ' the database stay clean.
        If Me.RaiseListChangedEvents Then
            For i As Integer = index To Me.Count - 1
                If Not CType(Me(i), Csla.Core.IEditableBusinessObject).IsDirty Then
                    CType(Me(i), ITransactionLine).MarkAsDirty()
                End If
            Next
        End If
    End Sub

#End Region

#Region " Factory Methods "

    Public Function AddNew(ByVal type As PurchaseLineType, Optional runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
        Dim result As PurchaseInvoiceLine
        Select Case type
            Case PurchaseLineType.GL
                result = GLPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.IC
                result = ICPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.JC
                result = JCPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.JS
                result = JSPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.FA
                result = FAPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.SV
                result = SVPurchaseInvoiceLine.NewObject()
            Case PurchaseLineType.SP
                result = SPPurchaseInvoiceLine.NewObject()
        End Select
        ' Header values are applied before the line is added, ahead of the ItemAdded defaults in
        ' OnListChanged.
        RootParent.UpdateNewLineValues(result)
        Me.Add(result)
        ' BindingList only raises ListChanged while the flag is on. When the flag is off, the
        ' ItemAdded handling is called by hand for the new last index, and OnListChanged then
        ' applies the defaults without passing the event on.
        If Not Me.RaiseListChangedEvents Then
            OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))
        End If

        If runLineValidationRules Then
            result.ValidateNewLine()
        End If

        Return result
    End Function

    Protected Overrides Function AddNewCore() As Object
        ' The first line is IC when the licence allows inventory ledger maintenance, and GL
        ' otherwise. Each later line repeats the last line's type, so after a JC line the next new
        ' line is also JC.
        If Me.Count = 0 Then
            If Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                Return Me.AddNew(PurchaseLineType.IC)
            Else
                Return Me.AddNew(PurchaseLineType.GL)
            End If
        Else
            Return Me.AddNew(Me.Last.AccountType)
        End If
    End Function

#End Region

#Region " Data Access "

    Protected _defaultProject As Integer
    Protected _defaultStage As Integer
    Protected _defaultAnalysisCode As String

    Protected Overrides Sub OnListChanged(e As ComponentModel.ListChangedEventArgs)
        ' Only the notification is gated by the flag, and the defaulting below still runs whenever
        ' this method is called.
        If Me.RaiseListChangedEvents Then
            MyBase.OnListChanged(e)
        End If
        If e.ListChangedType = ComponentModel.ListChangedType.ItemAdded Then
            Me(e.NewIndex).DeliveryDate = Me.RootParent().DeliveryDate
            ' The source order is taken from the line above. A new first line in a list of two or
            ' more takes it from the line below instead, and a lone first line keeps its own.
            If e.NewIndex >= 1 Then
                Me(e.NewIndex).SourceOrderId = Me(e.NewIndex - 1).SourceOrderId
            ElseIf e.NewIndex = 0 AndAlso Me.Count > 1 Then
                Me(e.NewIndex).SourceOrderId = Me(e.NewIndex + 1).SourceOrderId
            End If
            ' By header, the line copies the header's analysis code. By line, it takes the
            ' supplier's code only while no account is set (Account is 0).
            If RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                Me(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
            Else
                If RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).AnalysisCode = RootParent.SupplierDetails.AnalysisCode
                    End If
                End If
            End If
            ' Job costing lines are left out of the header project default.
            If RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso Not Me(e.NewIndex).AccountType = PurchaseLineType.JC Then
                Me(e.NewIndex).Project = Me.RootParent.Project
            End If
        End If
        If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
            If Not e.PropertyDescriptor Is Nothing AndAlso e.PropertyDescriptor.Name = "Account" Then
                ' Events are switched off so the property copies below don't re-enter this
                ' handler, and the flag is restored in Finally even if a copy throws.
                Dim savedRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    Dim currentItem As IPurchaseTransactionLine = Me(e.NewIndex)
                    ' This applies only when both this line and the one above are JC or JS. Stage
                    ' and cost centre are copied only into blank (0) fields, and only when the
                    ' line's job has stages or cost centres. Cost category is copied only when
                    ' both lines share the same type.
                    If e.NewIndex >= 1 Then
                        If currentItem.AccountType = PurchaseLineType.JC OrElse currentItem.AccountType = PurchaseLineType.JS Then
                            Dim previousItem As IPurchaseTransactionLine = Me(e.NewIndex - 1)
                            If previousItem.AccountType = PurchaseLineType.JC OrElse previousItem.AccountType = PurchaseLineType.JS Then
                                If previousItem.Stage <> 0 AndAlso currentItem.Stage = 0 AndAlso TypeOf Me(e.NewIndex) Is Vision.Platform.JobCosting.Transaction.IJobDetail Then
                                    If CType(Me(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.Stages.Any() Then
                                        currentItem.Stage = previousItem.Stage
                                    End If
                                End If
                                If previousItem.CostCentre <> 0 AndAlso currentItem.CostCentre = 0 AndAlso TypeOf Me(e.NewIndex) Is Vision.Platform.JobCosting.Transaction.IJobDetail Then
                                    If CType(Me(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.CostCentres.Any() Then
                                        currentItem.CostCentre = previousItem.CostCentre
                                    End If
                                End If
                                If previousItem.AccountType = currentItem.AccountType Then
                                    currentItem.CostCategory = previousItem.CostCategory
                                End If
                            End If
                        End If
                    End If
                Finally
                    Me.RaiseListChangedEvents = savedRaiseListChangedEvents
                End Try
            End If
        End If
        If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
            If e.PropertyDescriptor?.Name = "AccountType" Then
                Dim savedRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    Dim existingItemData As IPurchaseTransactionLine = Me(e.NewIndex)
                    Select Case Me(e.NewIndex).AccountType
                        Case PurchaseLineType.GL
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, GLPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, ICPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.JC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JCPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.JS
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JSPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.FA
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, FAPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.SV
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SVPurchaseInvoiceLine.NewObject(existingItemData))
                        Case PurchaseLineType.SP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SPPurchaseInvoiceLine.NewObject(existingItemData))
                    End Select
                    ' Validation runs on the replacement object, since the old one is no longer in
                    ' the list.
                    Me(e.NewIndex).ValidateNewLine()
                Finally
                    Me.RaiseListChangedEvents = savedRaiseListChangedEvents
                End Try
            End If
        End If
    End Sub

    Friend Function ContainsDeleted() As Boolean
        ' Returns True only for a removed line that had already been saved, so lines added and
        ' removed before any save don't count.
        For Each item As PurchaseInvoiceLine In Me.DeletedList
            If Not CType(item, Csla.Core.IEditableBusinessObject).IsNew Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub New()
        ' require use of factory method
    End Sub

    Friend Shared Function NewList() As PurchaseInvoiceLineList
        Return Csla.DataPortal.CreateChild(Of PurchaseInvoiceLineList)()
    End Function

    Friend Shared Function GetList(edr As ExtendedSafeDataReader, currencyDetails As Vision.Platform.Common.CurrencyDetailInfo) As PurchaseInvoiceLineList
        Return Csla.DataPortal.FetchChild(Of PurchaseInvoiceLineList)(edr, currencyDetails)
    End Function

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, currencyDetails As Vision.Platform.Common.CurrencyDetailInfo)
        ' List events are off while rows load, so inserts don't mark lines dirty and no ItemAdded
        ' defaults are applied. Rows with a type not handled below are skipped, and the flag is
        ' set to True at the end whatever its earlier value.
        Me.RaiseListChangedEvents = False
        While edr.Read()
            Select Case edr.GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")
                Case PurchaseLineType.GL
                    Me.Add(GLPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.IC
                    Me.Add(ICPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.JC
                    Me.Add(JCPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.JS
                    Me.Add(JSPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.FA
                    Me.Add(FAPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.SV
                    Me.Add(SVPurchaseInvoiceLine.GetObject(edr, currencyDetails))
                Case PurchaseLineType.SP
                    Me.Add(SPPurchaseInvoiceLine.GetObject(edr, currencyDetails))
            End Select
        End While
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
