' Holds the lines of a sales credit and keeps them in step with their parent transaction. New
' lines are built as one of several typed subclasses chosen by SalesLineType, then filled with
' header values through UpdateNewLineValues and the ItemAdded branch of OnListChanged. When a
' line's AccountType changes, OnListChanged replaces it at the same index with a new object of the
' matching subclass built from the old one. Insertions and removals mark the lines that follow as
' dirty, and fetching turns list-change events off so loaded lines skip defaulting and dirty
' marking.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Licensing
Imports System.ComponentModel
Imports Csla

Namespace Debtors.Transaction
    <Serializable()>
    Public Class SalesCreditLineList
        Inherits CalvefenBusinessListBase(Of SalesCreditLineList, SalesCreditLine)
        Implements ISalesTransactionLineList

#Region " Business Methods "
#Region " Collection Related "

        ''' <summary>
        ''' Materials tied to the removed line's Id are cleared first, while the item is still in
        ''' the list, and the guard lets removal work when the list has no parent.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            If RootParent IsNot Nothing Then
                RootParent.Materials.ClearMaterials(Me(index).Id)
            End If

            MyBase.RemoveItem(index)

            'If item is not already dirty, mark it so,
            'doing this after item is removed to make it appear on syncing copy
            For i As Integer = index To Me.Count - 1
                If Not Me.Items(i).IsDirty Then
                    CType(Me.Items(i), ITransactionLine).MarkAsDirty()
                End If
            Next

        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesCreditLine)
            MyBase.InsertItem(index, item)

            ' Marking is skipped while events are suppressed, so lines added during a fetch or an
            ' AccountType swap keep their current dirty state.
            If Me.RaiseListChangedEvents Then
                'if item is not already dirty, mark it so
                For i As Integer = index To Me.Count - 1
                    If Not Me.Items(i).IsDirty Then
                        CType(Me.Items(i), ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If
        End Sub

        Public Function AddNew(ByVal type As SalesLineType, Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine Implements ISalesTransactionLineList.AddNew
            Dim NewLine As SalesCreditLine
            Select Case type
                Case SalesLineType.GL
                    NewLine = GLSalesCreditLine.NewObject()
                Case SalesLineType.IC
                    NewLine = ICSalesCreditLine.NewObject()
                Case SalesLineType.JC
                    NewLine = JCSalesCreditLine.NewObject()
                Case SalesLineType.SV
                    NewLine = SVSalesCreditLine.NewObject()
                Case SalesLineType.IR
                    NewLine = IRSalesCreditLine.NewObject()
                Case SalesLineType.SP
                    NewLine = SPSalesCreditLine.NewObject()
                Case SalesLineType.SB
                    NewLine = SBSalesCreditLine.NewObject()
                ' A type with no case of its own falls back to an inventory line.
                Case Else
                    NewLine = ICSalesCreditLine.NewObject()
            End Select

            RootParent.UpdateNewLineValues(NewLine)
            Me.Add(NewLine)

            ' With events suppressed, Add raises no ItemAdded, so it is raised here by hand to
            ' still apply header defaults; in that state the override does not pass it on to
            ' listeners.
            If Not Me.RaiseListChangedEvents Then
                Me.OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If
            If runLineValidationRules Then
                NewLine.RunLineValidationRefreshRules()
            End If


            Return NewLine
        End Function

        ''' <summary>
        ''' Runs when a binding client adds a row. The first line is inventory if the licence grants
        ''' inventory ledger maintenance, otherwise it is GL, and each later line copies the type of
        ''' the current last line.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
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
            ' Listeners are only notified while events are on, but the defaulting and type-swap
            ' logic below runs either way.
            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            If e.ListChangedType = ListChangedType.ItemAdded Then
                ' A header-level setting copies the header's value, while a line-level setting
                ' uses the customer's value only while the line has no Account yet (Account = 0).
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me.Items(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso Me.Items(e.NewIndex).Account = 0 Then
                    Me.Items(e.NewIndex).AnalysisCode = RootParent.OrderCustomerDetails.AnalysisCode
                End If

                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me.Items(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative
                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine AndAlso Me.Items(e.NewIndex).Account = 0 Then
                    Me.Items(e.NewIndex).SalesRepresentative = RootParent.OrderCustomerDetails.SalesRepresentative
                End If

                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me.Items(e.NewIndex).Project = RootParent.Project
                End If
            End If

            'If value of AccountType property has changed, update
            '  object type
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso e.PropertyDescriptor IsNot Nothing Then
                If e.PropertyDescriptor.Name = "AccountType" Then
                    ' Events are turned off for the swap, so the remove and insert are not
                    ' reported and do not re-enter this handler; Finally restores the earlier
                    ' setting even if building the new line throws.
                    Dim saveSupression As Boolean = Me.RaiseListChangedEvents
                    Try
                        Me.RaiseListChangedEvents = False
                        ' The old line is kept as the source for its replacement, and its
                        ' AccountType already holds the newly chosen type that drives the Select.
                        Dim OldObj As ISalesTransactionLine = Me.Items(e.NewIndex)

                        Select Case Me.Items(e.NewIndex).AccountType
                            Case SalesLineType.GL
                                ' RemoveAt goes through RemoveItem, so the old line's materials
                                ' are cleared and later lines are marked dirty before the
                                ' replacement is inserted at the same index.
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, GLSalesCreditLine.NewObject(OldObj))
                            Case SalesLineType.IC
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, ICSalesCreditLine.NewObject(OldObj))
                                CType(Me.Items(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                            Case SalesLineType.JC
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, JCSalesCreditLine.NewObject(OldObj))
                            Case SalesLineType.SV
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, SVSalesCreditLine.NewObject(OldObj))
                            Case SalesLineType.SB
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, SBSalesCreditLine.NewObject(OldObj))
                            Case SalesLineType.IR
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, IRSalesCreditLine.NewObject(OldObj))
                            Case SalesLineType.SP
                                Me.RemoveAt(e.NewIndex)
                                Me.InsertItem(e.NewIndex, SPSalesCreditLine.NewObject(OldObj))
                        End Select
                        ' The replacement takes the header discount and then runs its refresh
                        ' rules.
                        Me.Items(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                        Me.Items(e.NewIndex).RunLineValidationRefreshRules()
                    Finally
                        Me.RaiseListChangedEvents = saveSupression
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the deleted list holds a line that was not new, so adding and
        ''' then removing an unsaved line gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each item As SalesCreditLine In Me.DeletedList
                If Not item.IsNew Then Return True
            Next

            Return False
        End Function
#End Region

#End Region

#Region " Static Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The list is created and fetched only through the data portal as a child, and the private
        ''' constructor blocks direct construction.
        ''' </summary>
        Friend Shared Function NewList() As SalesCreditLineList
            Return DataPortal.CreateChild(Of SalesCreditLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SalesCreditLineList
            Return DataPortal.FetchChild(Of SalesCreditLineList)(edr, currencyDetails)
        End Function

#End Region

#Region " Data Access "
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo)
            ' Value properties
            Me.RaiseListChangedEvents = False
            With edr
                While .Read
                    Select Case .GetEnum(Of SalesLineType)("SalesLineTypeId")
                        Case SalesLineType.GL
                            Me.Add(GLSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IC
                            Me.Add(ICSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IR
                            Me.Add(IRSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.JC
                            Me.Add(JCSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SV
                            Me.Add(SVSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SP
                            Me.Add(SPSalesCreditLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SB
                            Me.Add(SBSalesCreditLine.GetObject(edr, currencyDetails))
                    End Select
                End While
            End With
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

#Region "ISalesTransactionLineList"

        ''' <summary>
        ''' This is the parent cast to the sales transaction. It is Nothing for a list with no
        ''' parent, and the cast fails if the parent is of another type, so AddNew and
        ''' OnListChanged, which use it unchecked, need an attached parent.
        ''' </summary>
        Public ReadOnly Property RootParent As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                Return DirectCast(Parent, ISalesTransaction)
            End Get
        End Property

#End Region

    End Class
End Namespace
