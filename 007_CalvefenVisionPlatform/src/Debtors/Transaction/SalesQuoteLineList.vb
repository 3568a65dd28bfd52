Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Translation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Licensing
Imports Csla.Validation

Namespace Debtors.Transaction
    ''' <summary>
    ''' Holds the lines of one sales quote. Each line kind is a separate SalesQuoteLine subclass, so
    ''' changing a line's kind means swapping the object at that position rather than editing it.
    ''' </summary>
    <Serializable()> _
    Public Class SalesQuoteLineList
        Inherits CalvefenBusinessListBase(Of SalesQuoteLineList, SalesQuoteLine)
        Implements ISalesTransactionLineList

#Region " Properties "

        Public ReadOnly Property RootParent() As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                ' Returns Nothing when the list has no parent, and throws when the parent is not
                ' an ISalesTransaction. AddNew and the item-added defaults both need a parent to
                ' be set.
                Return CType(Parent, ISalesTransaction)
            End Get
        End Property

#End Region

#Region " Business & Validation Rules "


#End Region

#Region " List Framework Extensions "


        ''' <summary>
        ''' Override the remove item framework in order to 
        ''' recalculate line numbers after deletion
        ''' </summary>
        ''' <param name="index">The index of the deletion item</param>
        ''' <remarks></remarks>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)



            MyBase.RemoveItem(index)

            ' Every line from the removed position onward has moved up one place. Marking those
            ' lines dirty makes them save again; lines already dirty are left alone.
            For liLoopIndex As Integer = index To Count - 1

                If Not Me(liLoopIndex).IsDirty Then
                    CType(Me(liLoopIndex), ITransactionLine).MarkAsDirty()
                End If


            Next

        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesQuoteLine)

            ' MyBase.Add also passes through here. When notifications are off, as during fetch or
            ' a kind swap, the following lines are not marked dirty.
            MyBase.InsertItem(index, item)

            If RaiseListChangedEvents Then
                For liLoopIndex As Integer = index To Count - 1

                    If Not Me(liLoopIndex).IsDirty Then
                        CType(Me(liLoopIndex), ITransactionLine).MarkAsDirty()
                    End If

                Next
            End If

        End Sub

        ''' <summary>
        ''' Any type not listed here falls back to a stock (IC) line.
        ''' </summary>
        Public Function AddNew(ByVal type As Enumerations.SalesLineType, _
             Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine _
            Implements ISalesTransactionLineList.AddNew

            Dim newLine As SalesQuoteLine

            Select Case type
                Case Enumerations.SalesLineType.GL
                    newLine = GLSalesQuoteLine.NewObject()
                Case Enumerations.SalesLineType.IC
                    newLine = ICSalesQuoteLine.NewObject()
                Case Enumerations.SalesLineType.JC
                    newLine = JCSalesQuoteLine.NewObject()
                Case Enumerations.SalesLineType.SV
                    newLine = SVSalesQuoteLine.NewObject()
                Case Enumerations.SalesLineType.IR
                    newLine = IRSalesQuoteLine.NewObject()
                Case Enumerations.SalesLineType.SP
                    newLine = SPSalesQuoteLine.NewObject()
                Case Else
                    newLine = ICSalesQuoteLine.NewObject()
            End Select

            ' Header values are pushed into the line before it joins the list, so they are already
            ' in place when the ItemAdded handling runs.
            RootParent.UpdateNewLineValues(newLine)

            MyBase.Add(newLine)

            'Take no responsibility for the operation of 
            'the customer list, further processing is assumed
            'to be accounted for in the list parent.
            If Not RaiseListChangedEvents Then
                ' With notifications off, Add raises no ItemAdded. Calling the override directly
                ' still applies the header defaults, and the override keeps the event away from
                ' listeners.
                OnListChanged(New System.ComponentModel.ListChangedEventArgs(ListChangedType.ItemAdded, Count - 1))
            End If

            ' Runs last so the rules see the header defaults. Callers adding many lines can pass
            ' False and validate later.
            If runLineValidationRules Then newLine.RunLineValidationRefreshRules()

            Return newLine

        End Function

        ''' <summary>
        ''' Attempts to predict the most likely account
        ''' type for the new sales quote Item. Specificly
        ''' handles the addition of JC and IC lines.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function AddNewCore() As Object

            Dim sli As ISalesTransactionLine

            ' An empty list starts with a stock line when inventory ledger maintenance is
            ' licensed, and with a ledger line otherwise. After that, each new line repeats the
            ' kind of the last line.
            If Count = 0 Then

                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    sli = AddNew(Enumerations.SalesLineType.IC)
                Else
                    sli = AddNew(Enumerations.SalesLineType.GL)
                End If

            Else
                sli = AddNew(Me.Last.AccountType)
            End If

            Return sli


        End Function


        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)


            If RaiseListChangedEvents Then

                MyBase.OnListChanged(e)
            End If

            'Update the newly added item with the default values
            'from the current sales quote header record.
            If e.ListChangedType = ListChangedType.ItemAdded Then

                'Check if the addition to the list was stemmed by the load process.
                If e.NewIndex >= 1 Then
                    ' Index 0 is skipped, so the first line never takes the header delivery date
                    ' here.
                    Me(e.NewIndex).DeliveryDate = RootParent.DeliveryDate
                End If

                ' ByHeader always overwrites the line value. ByLine fills in the customer default
                ' only while no account is chosen (Account = 0); otherwise the line keeps its own
                ' value.
                If RootParent.Defaults.DR.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then

                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode

                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByLine AndAlso _
                    Me(e.NewIndex).Account = 0 Then

                    Me(e.NewIndex).AnalysisCode = RootParent.OrderCustomerDetails.AnalysisCode

                End If

                If RootParent.Defaults.DR.SalesRepLevel = Enumerations.TransactionLevelMethod.ByHeader Then

                    Me(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative

                ElseIf RootParent.Defaults.DR.SalesRepLevel = Enumerations.TransactionLevelMethod.ByLine AndAlso _
                    Me(e.NewIndex).Account = 0 Then

                    Me(e.NewIndex).SalesRepresentative = RootParent.OrderCustomerDetails.SalesRepresentative

                End If

                ' Project has no ByLine fallback; only the header setting copies it.
                If RootParent.Defaults.DR.ProjectLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = RootParent.Project
                End If

            End If

            'Account type workaround, change type will not cause a property
            'change notification to occur, eg list item changed event will not fire.
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso _
                Not (e.PropertyDescriptor Is Nothing) AndAlso _
                e.PropertyDescriptor.Name = "AccountType" Then
                'Handles a list level item changed event rather than direct property change
                'events, this sequence of events occurs because switching the account type
                'on a newly added item causes the list item changed event to fire, but not the 
                'corsponding property changed, thus the item validation (which runs as a property
                'level changed event) never occurs resulting in a new line item "With no validation
                'performed", which resolves to a number of default settings not being made, eg. deftax. 
                'This workaround sufficiently circumvents the problem space.

                'Suppress list level notification

                Dim rasie As Boolean = RaiseListChangedEvents

                ' The Finally block restores the saved flag even if creating the replacement
                ' throws.
                Try
                    ' With notifications off, RemoveAt and InsertItem raise no list events, so
                    ' this handler does not run again for its own swap.
                    RaiseListChangedEvents = False

                    'Recreate then replace the current item in the list with the required
                    'Account type
                    Dim oldItem As ISalesTransactionLine = Me(e.NewIndex)

                    ' The item still in the list carries the newly chosen kind. A kind with no
                    ' case keeps the old object, but the discount reset and validation below still
                    ' run.
                    Select Case Me(e.NewIndex).AccountType

                        Case Enumerations.SalesLineType.GL
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, GLSalesQuoteLine.NewObject(oldItem))
                        Case Enumerations.SalesLineType.IC
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, ICSalesQuoteLine.NewObject(oldItem))
                            'Update the new item amount
                            CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                        Case Enumerations.SalesLineType.JC
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, JCSalesQuoteLine.NewObject(oldItem))
                        Case Enumerations.SalesLineType.SV
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, SVSalesQuoteLine.NewObject(oldItem))

                        Case Enumerations.SalesLineType.IR
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, IRSalesQuoteLine.NewObject(oldItem))
                        Case Enumerations.SalesLineType.SP
                            RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, SPSalesQuoteLine.NewObject(oldItem))
                    End Select

                    'Reset the discount to the header discount
                    'The lines should always apply the discount based on the header,
                    'no existing documents are affected by this change.
                    Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage

                    ' Needed because the swap raises no property change that would start the line
                    ' rules.
                    Me(e.NewIndex).RunLineValidationRefreshRules()

                Finally

                    RaiseListChangedEvents = rasie

                End Try

            End If


        End Sub

        ''' <summary>
        ''' Only lines that had already been saved count; a line deleted before its first save has
        ''' nothing stored to remove.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean

            Return DeletedList.Any(Function(obj) Not obj.IsNew)

        End Function

        Public Function IsUsed() As Boolean

            Return Me.Any(Function(obj) obj.LineUsed)

        End Function

        Public Function IsADeletedLineUsed() As Boolean

            Return DeletedList.Any(Function(obj) Not obj.IsNew AndAlso obj.LineUsed)

        End Function

#End Region

#Region " Search "

    
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so lists are made only through the data portal factories.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function NewList() As SalesQuoteLineList

            Return DataPortal.CreateChild(Of SalesQuoteLineList)()

        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SalesQuoteLineList

            Return DataPortal.FetchChild(Of SalesQuoteLineList)(edr, currencyDetails)

        End Function

#End Region

#Region " Data Access "
#Region " Criteria "

#End Region

#Region " Fetch "


        '''<summary>
        ''' Reconstitutes the collection using the 
        '''supplied datareader across the native 
        '''criteria.
        '''</summary>
        '''<param name="edr">datareader to be used to reconstitute
        ''' the collection.</param>
        '''<remarks>
        '''</remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)

            ' With notifications off, loaded lines are not marked dirty and do not receive header
            ' defaults.
            RaiseListChangedEvents = False

            With edr

                Do While .Read()

                    'use the account type especially to control which
                    'business obect is created
                    Select Case .GetEnum(Of Enumerations.SalesLineType)("SalesLineTypeId")

                        Case Enumerations.SalesLineType.GL
                            MyBase.Add(GLSalesQuoteLine.GetObject(edr, currencyDetails))
                        Case Enumerations.SalesLineType.IC
                            MyBase.Add(ICSalesQuoteLine.GetObject(edr, currencyDetails))
                        Case Enumerations.SalesLineType.IR
                            MyBase.Add(IRSalesQuoteLine.GetObject(edr, currencyDetails))
                        Case Enumerations.SalesLineType.JC
                            MyBase.Add(JCSalesQuoteLine.GetObject(edr, currencyDetails))
                        Case Enumerations.SalesLineType.SV
                            MyBase.Add(SVSalesQuoteLine.GetObject(edr, currencyDetails))
                        Case Enumerations.SalesLineType.SP
                            MyBase.Add(SPSalesQuoteLine.GetObject(edr, currencyDetails))

                    End Select

                Loop

            End With

            ' Set to True, not to any earlier value, so edits after loading notify listeners.
            RaiseListChangedEvents = True


        End Sub


#End Region


#End Region

    End Class
End Namespace
