' Holds the lines of a purchase credit in one ordered list, where each line is the concrete
' subclass for its PurchaseLineType. New, fetched and retyped lines are all built through the same
' seven-way type switch. The parent, read as RootParent, supplies values for new lines, the
' analysis code, the project and the supplier details. Insert and remove mark later lines dirty
' because their line numbers shift. OnListChanged applies header values to added lines and reacts
' to edits of Account and AccountType, switching list events off while it changes lines so that
' its own edits do not trigger it again.
Namespace Creditors.Transaction

    <Serializable()> _
    Public Class PurchaseCreditLineList
        Inherits Core.CalvefenBusinessListBase(Of PurchaseCreditLineList, PurchaseCreditLine)
        Implements IPurchaseTransactionLineList

#Region "Business Methods"

#Region "Add/Remove"
        ''' <summary>
        ''' After the base removal, the line that followed the removed one now sits at index, so the
        ''' loop starts there. For example, removing index 2 from five lines leaves four, and
        ''' indices 2 and 3 are marked dirty if they are not already.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)

            'Ensure all subsequent lines are marked as dirty so data is updated when required.
            For i As Integer = index To Me.Count - 1
                'Do not re-process deleted lines. If we do this after a fetch 
                'deleted lines could appear as new lines as part of the subsequent call to save data.
                If Not Me.Item(i).IsDirty Then
                    DirectCast(Me.Item(i), Calvefen.Vision.Platform.Core.Transaction.ITransactionLine).MarkAsDirty()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Later lines are marked dirty only while list events are raised. Inserts made during
        ''' Child_Fetch, or during the type swap in OnListChanged, therefore leave them unchanged.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PurchaseCreditLine)
            MyBase.InsertItem(index, item)

            'Mark all subsequent lines as dirty as the line numbers will change.
            If MyClass.RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Not Me.Item(i).IsDirty Then
                        DirectCast(Me.Item(i), Calvefen.Vision.Platform.Core.Transaction.ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Each listed line type maps to the factory of its own subclass, and the line is then
        ''' given parent values, added, announced and optionally validated.
        ''' </summary>
        Public Function AddNew(type As Core.Enumerations.PurchaseLineType, Optional runLineValidationRules As Boolean = True) As IPurchaseTransactionLine Implements IPurchaseTransactionLineList.AddNew
            Dim item As PurchaseCreditLine = Nothing
            Select Case type
                Case Core.Enumerations.PurchaseLineType.GL : item = GLPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.IC : item = ICPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.JC : item = JCPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.JS : item = JSPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.FA : item = FAPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.SV : item = SVPurchaseCreditLine.NewObject()
                Case Core.Enumerations.PurchaseLineType.SP : item = SPPurchaseCreditLine.NewObject()
            End Select

            ' Parent values are applied before Add, so the header-driven assignments in
            ' OnListChanged run afterwards.
            Me.RootParent.UpdateNewLineValues(item)
            Me.Add(item)
            ' With events off, the base add does not reach OnListChanged. The ItemAdded call here
            ' makes sure the header defaults still apply, while OnListChanged keeps the event from
            ' reaching bound controls.
            If Not Me.RaiseListChangedEvents Then
                OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))
            End If
            If runLineValidationRules Then
                ' Callers that fill a line in bulk can pass False to skip validation until the
                ' line is complete.
                item.ValidateNewLine()
            End If
            Return item
        End Function

        ''' <summary>
        ''' Used by data binding when a user starts a new row. An empty list starts with an IC line
        ''' if inventory ledger maintenance is licensed, otherwise with a GL line. Otherwise the new
        ''' line copies the last line's type, so a list ending in a JC line gets a new JC line.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                Return Me.AddNew(If(Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance, Core.Enumerations.PurchaseLineType.IC, Core.Enumerations.PurchaseLineType.GL))
            End If
            Return Me.AddNew(Me.Last().AccountType)
        End Function

        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)

            ' Only the forwarding to listeners depends on the event flag. The handling below still
            ' runs for the manual ItemAdded call from AddNew.
            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            'New Item being Added
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                'Assign Analysis Code from Document Header
                If Me.RootParent.Defaults.CR.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then
                    ' When analysis codes are set by header, every added line takes the header
                    ' code. When they are set by line, only a line whose Account is still 0 takes
                    ' the supplier's code.
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
                ElseIf Me.RootParent.Defaults.CR.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByLine AndAlso Me.Item(e.NewIndex).Account = 0 Then
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.SupplierDetails.AnalysisCode
                End If

                'Assign Project Code from Document Header, if the Project level exists on the header and we are not dealing with a Job line.
                If Me.RootParent.Defaults.CR.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader AndAlso Not (Me.Item(e.NewIndex).AccountType = Core.Enumerations.PurchaseLineType.JC) Then
                    ' JC lines keep their own project even when the project is set on the header.
                    Me.Item(e.NewIndex).Project = Me.RootParent.Project
                End If

            End If

            ' When a job line's Account changes, empty Stage and CostCentre values are filled from
            ' the line above.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso _
                        Not (e.PropertyDescriptor Is Nothing) AndAlso e.PropertyDescriptor.Name = "Account" Then
                'Set Stage and Cost Centre based on previous line values if it is a child job
                Dim raiseEvents As Boolean = Me.RaiseListChangedEvents
                Try
                    ' Events stay off while the line is edited so that these assignments do not
                    ' re-enter this handler. The Finally block restores the previous setting even
                    ' if an assignment throws.
                    Me.RaiseListChangedEvents = False
                    Dim currentLine As IPurchaseTransactionLine = Me.Item(e.NewIndex)

                    ' The first line has no line above it, so it never inherits. Both lines must
                    ' be JC or JS.
                    If (e.NewIndex >= 1) AndAlso (currentLine.AccountType = Core.Enumerations.PurchaseLineType.JC OrElse currentLine.AccountType = Core.Enumerations.PurchaseLineType.JS) Then
                        Dim prevLine As IPurchaseTransactionLine = Me.Item(e.NewIndex - 1)
                        If (prevLine.AccountType = Core.Enumerations.PurchaseLineType.JC OrElse prevLine.AccountType = Core.Enumerations.PurchaseLineType.JS) Then
                            ' Stage is copied only when the line above has one, this line has none
                            ' and the new job defines any stages. A job without stages leaves
                            ' Stage empty.
                            If (Not prevLine.Stage = Nothing) AndAlso currentLine.Stage = Nothing Then
                                If TypeOf (Me.Item(e.NewIndex)) Is JobCosting.Transaction.IJobDetail AndAlso DirectCast(Me.Item(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.Stages.Any Then
                                    currentLine.Stage = prevLine.Stage
                                End If
                            End If
                            If (Not prevLine.CostCentre = Nothing) AndAlso currentLine.CostCentre = Nothing Then
                                If TypeOf (Me.Item(e.NewIndex)) Is JobCosting.Transaction.IJobDetail AndAlso DirectCast(Me.Item(e.NewIndex), JobCosting.Transaction.IJobDetail).JobDetails.CostCentres.Any Then
                                    currentLine.CostCentre = prevLine.CostCentre
                                End If
                            End If
                            ' CostCategory is copied only between lines of the same type, such as
                            ' JC after JC, and it replaces any value the current line already had.
                            If prevLine.AccountType = currentLine.AccountType Then
                                currentLine.CostCategory = prevLine.CostCategory
                            End If
                        End If
                    End If

                Finally
                    Me.RaiseListChangedEvents = raiseEvents
                End Try
            End If

            ' A line object cannot change its own class, so a changed AccountType replaces the
            ' line with a new object of the chosen subclass, built from the old line.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso _
                    Not (e.PropertyDescriptor Is Nothing) AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                Dim raiseEvents As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    'Get Existing item
                    Dim item As IPurchaseTransactionLine = Me.Item(e.NewIndex)

                    'Replace existing item with new type but copy all common properties.
                    Select Case Me.Item(e.NewIndex).AccountType
                        ' RemoveAt goes through the RemoveItem override, which marks the following
                        ' lines dirty. The InsertItem dirty loop is skipped because events are off
                        ' here.
                        Case Core.Enumerations.PurchaseLineType.GL : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, GLPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.IC : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, ICPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.JC : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, JCPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.JS : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, JSPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.FA : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, FAPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.SV : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, SVPurchaseCreditLine.NewObject(item))
                        Case Core.Enumerations.PurchaseLineType.SP : Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, SPPurchaseCreditLine.NewObject(item))
                    End Select

                    ' The replacement line is validated as a new line once it is in place.
                    Me.Item(e.NewIndex).ValidateNewLine()
                Finally
                    Me.RaiseListChangedEvents = raiseEvents
                End Try
            End If

        End Sub
#End Region

        ''' <summary>
        ''' Returns True only if the deleted list holds a line that is not new. A line that was
        ''' added and then removed before saving does not count.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each deleted In Me.DeletedList
                If Not deleted.IsNew Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLineList.RootParent
            Get
                ' The parent is cast to IPurchaseTransaction, which AddNew and OnListChanged rely
                ' on for header values.
                Return CType(Me.Parent, Transaction.IPurchaseTransaction)
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Creates new child object.
        ''' </summary>
        Friend Shared Function NewList() As PurchaseCreditLineList
            ' CreateChild gives a new, empty child list.
            Return Csla.DataPortal.CreateChild(Of PurchaseCreditLineList)()
        End Function

        ''' <summary>
        ''' Retrieves an existing collection from the database.
        ''' </summary>
        ''' <returns>Populated collection object.</returns>
        Friend Shared Function GetList(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Common.CurrencyDetailInfo) As PurchaseCreditLineList
            ' FetchChild passes the reader and currency details to Child_Fetch.
            Return Csla.DataPortal.FetchChild(Of PurchaseCreditLineList)(edr, currencyDetails)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Populate the collection of objects by retrieving from the data portal.
        ''' </summary>
        ''' <param name="edr">ExtendedSafeDataReader object containing the data to load.</param>
        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Common.CurrencyDetailInfo)
            ' Events are off while loading, so fetched lines are not marked dirty and header
            ' defaults are not applied. The last line of this method sets events to True rather
            ' than restoring an earlier value.
            Me.RaiseListChangedEvents = False
            With edr
                While .Read()
                    ' Each row's PurchaseLineTypeId picks the subclass that reads that row. A row
                    ' whose type is not listed adds no line.
                    Dim lineType As Core.Enumerations.PurchaseLineType = .GetEnum(Of Core.Enumerations.PurchaseLineType)("PurchaseLineTypeId")
                    Select Case lineType
                        Case Core.Enumerations.PurchaseLineType.GL : Me.Add(GLPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.IC : Me.Add(ICPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.JC : Me.Add(JCPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.JS : Me.Add(JSPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.FA : Me.Add(FAPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.SV : Me.Add(SVPurchaseCreditLine.GetObject(edr, currencyDetails))
                        Case Core.Enumerations.PurchaseLineType.SP : Me.Add(SPPurchaseCreditLine.GetObject(edr, currencyDetails))
                    End Select
                End While
            End With
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
