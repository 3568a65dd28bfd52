' Holds the line items of a sales return as a child list whose element class depends on each
' line's sales line type. New lines come from AddNew, or from AddNewCore during data binding. They
' are seeded by the parent transaction through RootParent, then get header defaults in
' OnListChanged when ItemAdded is handled. Changing a line's AccountType replaces that line with
' an object of the matching subclass at the same index. Inserts and removals mark the lines at and
' after the affected index dirty, and Child_Fetch loads lines from a reader while list-changed
' events are off.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exceptions

Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    <Serializable()> _
    Public Class SalesReturnLineList
        Inherits CalvefenBusinessListBase(Of SalesReturnLineList, SalesReturnLine)
        Implements ISalesTransactionLineList


        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            ' The line's Id must be read before the base removal, because afterwards the same
            ' index refers to the next line; the null-conditional lets removal work when there is
            ' no parent transaction.
            RootParent?.Materials.ClearMaterials(Me(index).Id)
            MyBase.RemoveItem(index)
            For i As Integer = index To Me.Count - 1
                If Not Me(i).IsDirty Then
                    DirectCast(Me(i), ITransactionLine).MarkAsDirty()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Marks the inserted line and every later line dirty, but only while events are raised, so
        ''' lines added by Child_Fetch or swapped in by OnListChanged are not marked this way.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesReturnLine)
            MyBase.InsertItem(index, item)

            If RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Not Me(i).IsDirty Then
                        DirectCast(Me(i), ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Any type value outside the listed cases falls back to an IC line.
        ''' </summary>
        Public Function AddNew(ByVal type As SalesLineType, Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine Implements ISalesTransactionLineList.AddNew
            Dim newLine As SalesReturnLine

            Select Case type
                Case SalesLineType.GL
                    newLine = GLSalesReturnLine.NewObject
                Case SalesLineType.IC
                    newLine = ICSalesReturnLine.NewObject
                Case SalesLineType.JC
                    newLine = JCSalesReturnLine.NewObject
                Case SalesLineType.SV
                    newLine = SVSalesReturnLine.NewObject
                Case SalesLineType.IR
                    newLine = IRSalesReturnLine.NewObject
                Case SalesLineType.SP
                    newLine = SPSalesReturnLine.NewObject
                Case SalesLineType.SB
                    newLine = SBSalesReturnLine.NewObject
                Case Else
                    newLine = ICSalesReturnLine.NewObject
            End Select

            ' RootParent is used without a null check, so AddNew needs the list to be attached to
            ' a parent transaction.
            RootParent.UpdateNewLineValues(newLine)

            MyBase.Add(newLine)

            ' With events off, the base Add raises no ItemAdded, so OnListChanged is called
            ' directly to apply the header defaults there; its base notification stays suppressed.
            If Not RaiseListChangedEvents Then
                Me.OnListChanged(New System.ComponentModel.ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If

            ' Callers adding many lines can pass False and run the validation refresh themselves
            ' later.
            If runLineValidationRules Then
                newLine.RunLineValidationRefreshRules()
            End If

            Return newLine
        End Function

        ''' <summary>
        ''' The first line is IC when the inventory ledger maintenance right is licensed, otherwise
        ''' GL; later lines copy the last line's type, so adding after a GL line gives another GL
        ''' line.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                'This is the first line, check if they inventory module or they have to be a GL account.
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return AddNew(SalesLineType.IC)
                Else
                    Return AddNew(SalesLineType.GL)
                End If
            Else
                Return AddNew(Me.Last.AccountType)
            End If
        End Function

        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            ' Only the outward notification depends on the flag; the default-filling and
            ' type-swapping below run either way, which AddNew relies on.
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If


            If e.ListChangedType = ListChangedType.ItemAdded Then

                Me(e.NewIndex).DeliveryDate = RootParent.DeliveryDate

                ' ByHeader copies the header value onto every new line; ByLine fills from the
                ' order customer only when the line has no Account yet (Account = 0).
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).AnalysisCode = RootParent.OrderCustomerDetails.AnalysisCode
                    End If
                End If

                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative
                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).SalesRepresentative = RootParent.OrderCustomerDetails.SalesRepresentative
                    End If
                End If

                ' Project has no ByLine branch, so under any other level the new line's project is
                ' left as created.
                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = RootParent.Project
                End If


            End If


            ' An AccountType change replaces the line with a new object of the matching subclass,
            ' built from the old line and placed at the same index.
            If e.ListChangedType = ListChangedType.ItemChanged Then
                'Another (GroupInfo sets accounttype, lets see the change and modify the line type)
                If e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                    Dim oldValue = RaiseListChangedEvents
                    Try
                        ' With events off, the RemoveAt and InsertItem below raise no nested
                        ' notifications and do not mark later lines dirty; the finally block
                        ' restores the flag even if building the new line throws.
                        RaiseListChangedEvents = False
                        'fix child.
                        Dim item As ISalesTransactionLine = Me(e.NewIndex)
                        Select Case Me(e.NewIndex).AccountType
                            Case SalesLineType.GL
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, GLSalesReturnLine.NewObject(item))
                            Case SalesLineType.IC
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, ICSalesReturnLine.NewObject(item))
                                ' Only IC replacements refresh their charge right after the swap.
                                DirectCast(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                            Case SalesLineType.JC
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, JCSalesReturnLine.NewObject(item))
                            Case SalesLineType.SV
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, SVSalesReturnLine.NewObject(item))
                            Case SalesLineType.SB
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, SBSalesReturnLine.NewObject(item))
                            Case SalesLineType.IR
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, IRSalesReturnLine.NewObject(item))
                            Case SalesLineType.SP
                                Me.RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, SPSalesReturnLine.NewObject(item))
                        End Select

                        ' A value not matched above leaves the original line in place, and it
                        ' still gets the header discount and a validation refresh.
                        Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                        Me(e.NewIndex).RunLineValidationRefreshRules()
                    Finally
                        RaiseListChangedEvents = oldValue
                    End Try
                End If
            End If

            ' When an already-saved line is among the deleted ones, the Tracking of every deleted
            ' line that has one is marked deleted, including lines that were never saved; a
            ' missing Tracking is skipped.
            If Me.ContainsDeleted() AndAlso e.ListChangedType = ListChangedType.ItemDeleted Then
                'Mark the tracking of all deleted items as deleted
                DeletedList.ForEach(Sub(d)
                                        If TypeOf d Is ITrackingTransactionLine Then
                                            Dim t = DirectCast(d, ITrackingTransactionLine).Tracking
                                            t?.MarkDeleted()
                                        End If
                                    End Sub)
            End If

        End Sub

        ''' <summary>
        ''' Returns True only when some deleted line was previously persisted (not IsNew); an empty
        ''' deleted list gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each item As SalesReturnLine In DeletedList
                If Not item.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#Region " Factory Methods "

        ''' <summary>
        ''' Instances are created only through NewList and GetList via the data portal.
        ''' </summary>
        Private Sub New()
            'Required for serialization.
        End Sub

        Friend Overloads Shared Function NewList() As SalesReturnLineList
            Return DataPortal.CreateChild(Of SalesReturnLineList)()
        End Function

        Friend Overloads Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SalesReturnLineList
            Return DataPortal.FetchChild(Of SalesReturnLineList)(edr, currencyDetails)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds one line per reader row from its SalesLineTypeId; unlike AddNew, a type outside
        ''' these cases is skipped, not replaced with an IC line.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)


            ' While events are off, Add raises no ItemAdded, so fetched lines keep their stored
            ' values instead of header defaults, and InsertItem leaves them clean.
            Me.RaiseListChangedEvents = False
            While edr.Read
                Select Case edr.GetEnum(Of SalesLineType)("SalesLineTypeId")
                    Case SalesLineType.GL
                        Me.Add(GLSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.IC
                        Me.Add(ICSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.IR
                        Me.Add(IRSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.JC
                        Me.Add(JCSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SV
                        Me.Add(SVSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SP
                        Me.Add(SPSalesReturnLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SB
                        Me.Add(SBSalesReturnLine.GetObject(edr, currencyDetails))
                End Select
            End While

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

        Public ReadOnly Property RootParent As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                ' Gives Nothing when the list has no parent; a parent that is not an
                ' ISalesTransaction makes the cast throw.
                Return CType(Parent, ISalesTransaction)
            End Get
        End Property


    End Class

End Namespace
