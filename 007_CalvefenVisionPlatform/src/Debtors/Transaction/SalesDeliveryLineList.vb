' Keeps the ordered, typed lines of a sales delivery, plus a GL variant of a sales invoice line.
' SalesDeliveryLineList picks a concrete line class from a SalesLineType whenever a line is added,
' fetched or retyped. Each new line gets defaults from the parent transaction reached through
' RootParent. Changing a line's AccountType replaces that line in place with an object of the
' matching class, with list events switched off during the swap. GLSalesInvoiceLine fixes its type
' to GL, adds account and unit cost rules, and sends data portal calls to shared base-class
' helpers.
Option Strict On
Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Licensing

Namespace Debtors.Transaction

    ''' <summary>
    ''' AddNew and OnListChanged read the parent through RootParent without a null check, so the
    ''' list must be attached to an ISalesTransaction before lines are added.
    ''' </summary>
    <Serializable()> _
    Public Class SalesDeliveryLineList
        Inherits CalvefenBusinessListBase(Of SalesDeliveryLineList, SalesDeliveryLine)
        Implements ISalesTransactionLineList
#Region " Business Methods "

        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            ' Materials for the line's Id are cleared while Me(index) still refers to it; with no
            ' parent the null-conditional call skips this.
            Me.RootParent?.Materials.ClearMaterials(Me(index).Id)

            MyBase.RemoveItem(index)

            ' Every line that moved up one position is marked dirty: removing index 2 of five
            ' lines dirties the lines now at 2 and 3. Unlike InsertItem, this loop runs even while
            ' list events are off.
            For i As Integer = index To Me.Count - 1
                If Me.Item(i).IsDirty = False Then
                    CType(Me.Item(i), ITransactionLine).MarkAsDirty()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Marks the inserted line and every line after it dirty so they are saved on the next
        ''' save; while RaiseListChangedEvents is False, as during Child_Fetch, the loop is skipped.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesDeliveryLine)
            MyBase.InsertItem(index, item)

            If RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Me.Item(i).IsDirty = False Then
                        CType(Me.Item(i), ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Any type outside the eight handled cases throws ArgumentOutOfRangeException before
        ''' anything is added; the returned line is the object now at the end of the list.
        ''' </summary>
        Public Overloads Function AddNew(ByVal type As SalesLineType, Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine _
            Implements ISalesTransactionLineList.AddNew
            Dim newline As SalesDeliveryLine
            Select Case type
                Case SalesLineType.GL
                    newline = GLSalesDeliveryLine.NewObject()
                Case SalesLineType.IC
                    newline = ICSalesDeliveryLine.NewObject()
                Case SalesLineType.JC
                    newline = JCSalesDeliveryLine.NewObject()
                Case SalesLineType.SV
                    newline = SVSalesDeliveryLine.NewObject()
                Case SalesLineType.IR
                    newline = IRSalesDeliveryLine.NewObject()
                Case SalesLineType.SP
                    newline = SPSalesDeliveryLine.NewObject()
                Case SalesLineType.SB
                    newline = SBSalesDeliveryLine.NewObject()
                Case SalesLineType.DP
                    newline = DPSalesDeliveryLine.NewObject()
                Case Else
                    Throw New ArgumentOutOfRangeException("Invalid transaction type passed to this method")
            End Select

            ' UpdateNewLineValues runs before Add, so header defaults applied later in
            ' OnListChanged win where both set the same property.
            Me.RootParent.UpdateNewLineValues(newline)
            MyBase.Add(newline)

            ' With list events off, the base Add raises no ItemAdded notice, so OnListChanged is
            ' called directly for index Count - 1 and header defaults still reach the new line.
            If Not RaiseListChangedEvents Then
                OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, Me.Count - 1))
            End If


            If runLineValidationRules Then
                newline.RunLineValidationRefreshRules()
            End If

            Return newline
        End Function

        ''' <summary>
        ''' An empty list or a last line of type DP gives IC when the inventory ledger maintenance
        ''' right is held and GL otherwise; any other last line's type is repeated, so after an SV
        ''' line the new line is SV.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 OrElse Me.Last.AccountType = SalesLineType.DP Then
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return Me.AddNew(SalesLineType.IC)
                Else
                    Return Me.AddNew(SalesLineType.GL)
                End If
            Else
                Return Me.AddNew(Me.Last.AccountType)
            End If
        End Function

        ''' <summary>
        ''' Only the outward notice depends on RaiseListChangedEvents; the handling below runs
        ''' either way, which is what AddNew relies on.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            ' SourceOrderId comes from the line before, or from the line after when the new line
            ' is first in a list of two or more; a sole line keeps its own value.
            If e.ListChangedType = ListChangedType.ItemAdded Then
                Me.Item(e.NewIndex).DeliveryDate = Me.RootParent.DeliveryDate
                If e.NewIndex >= 1 Then
                    Me(e.NewIndex).SourceOrderId = Me(e.NewIndex - 1).SourceOrderId
                ElseIf e.NewIndex = 0 AndAlso Me.Count > 1 Then
                    Me(e.NewIndex).SourceOrderId = Me(e.NewIndex + 1).SourceOrderId
                End If

                ' Under ByHeader the header value goes on every new line; under ByLine the
                ' customer's value goes only on lines whose Account is 0; any other level leaves
                ' the line as created.
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso
                    Me.Item(e.NewIndex).Account = 0 Then
                    Me.Item(e.NewIndex).AnalysisCode = Me.RootParent.OrderCustomerDetails.AnalysisCode
                End If

                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me.Item(e.NewIndex).SalesRepresentative = Me.RootParent.SalesRepresentative
                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine AndAlso
                    Me.Item(e.NewIndex).Account = 0 Then
                    Me.Item(e.NewIndex).SalesRepresentative = Me.RootParent.OrderCustomerDetails.SalesRepresentative
                End If

                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me.Item(e.NewIndex).Project = Me.RootParent.Project
                End If
            End If

            ' Each account type has its own class, so a changed AccountType cannot stay on the
            ' current object: the line is removed and a replacement built from it is inserted at
            ' the same index.
            If e.ListChangedType = ListChangedType.ItemChanged AndAlso e.PropertyDescriptor IsNot Nothing _
                AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                ' Events are off so RemoveAt and InsertItem raise no notices back into this
                ' handler; Finally restores the caller's setting even if building the replacement
                ' throws.
                Dim raiseEvts As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    ' templine still holds the old line after RemoveAt takes it out, so NewObject
                    ' can copy from it.
                    Dim templine As ISalesTransactionLine = CType(Me(e.NewIndex), ISalesTransactionLine)
                    Select Case Me(e.NewIndex).AccountType
                        Case SalesLineType.GL
                            ' RemoveAt goes through RemoveItem, so the old line's materials are
                            ' cleared and later lines are dirtied before the replacement goes in.
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, GLSalesDeliveryLine.NewObject(templine))
                        Case SalesLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, ICSalesDeliveryLine.NewObject(templine))
                            ' Only IC and SP replacements refresh their charge after insertion.
                            CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                        Case SalesLineType.JC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JCSalesDeliveryLine.NewObject(templine))
                        Case SalesLineType.SV
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SVSalesDeliveryLine.NewObject(templine))
                        Case SalesLineType.IR
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, IRSalesDeliveryLine.NewObject(templine))
                        Case SalesLineType.SP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SPSalesDeliveryLine.NewObject(templine))
                            CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                        Case SalesLineType.SB
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SBSalesDeliveryLine.NewObject(templine))
                        Case SalesLineType.DP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, DPSalesDeliveryLine.NewObject(templine))
                    End Select
                    ' Header DiscountPercentage is copied only where the new class allows writing
                    ' it, and the refresh rules then run on the finished replacement.
                    If Me(e.NewIndex).CanWriteProperty("DiscountPercentage") Then
                        Me(e.NewIndex).DiscountPercentage = Me.RootParent.DiscountPercentage
                    End If
                    Me(e.NewIndex).RunLineValidationRefreshRules()

                Finally
                    Me.RaiseListChangedEvents = raiseEvts
                End Try
            End If

            ' Once DeletedList holds a previously saved line, every deleted line with tracking has
            ' that tracking marked deleted, new ones included; Nothing tracking is passed over.
            If ContainsDeleted() AndAlso e.ListChangedType = ListChangedType.ItemDeleted Then
                DeletedList.ForEach(
                    Sub(d)
                        If TypeOf d Is ITrackingTransactionLine Then
                            Dim tracking As TransactionLineTracking = DirectCast(d, ITrackingTransactionLine).Tracking
                            tracking?.MarkDeleted()
                        End If
                    End Sub)
            End If

        End Sub

        ''' <summary>
        ''' Lines added and removed without a save are still IsNew and do not count; an empty
        ''' DeletedList gives False.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean

            For Each deleted In Me.DeletedList
                If deleted.IsNew = False Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The data portal's child create runs Child_Create on a new instance.
        ''' </summary>
        Friend Shared Function NewList() As SalesDeliveryLineList

            Return DataPortal.CreateChild(Of SalesDeliveryLineList)()

        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SalesDeliveryLineList

            Return DataPortal.FetchChild(Of SalesDeliveryLineList)(edr, currencyDetails)

        End Function

        ''' <summary>
        ''' The row's SalesLineTypeId picks the class, and that class's GetObject reads the same
        ''' current row; rows of any other type are read past without adding a line.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)

            ' Events stay off for the whole load so fetched lines are not marked dirty or given
            ' header defaults; they come back on after the last row.
            Me.RaiseListChangedEvents = False

            With edr
                While .Read

                    Select Case .GetEnum(Of SalesLineType)("SalesLineTypeId")
                        Case SalesLineType.GL
                            Me.Add(GLSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IC
                            Me.Add(ICSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IR
                            Me.Add(IRSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.JC
                            Me.Add(JCSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SV
                            Me.Add(SVSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SP
                            Me.Add(SPSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SB
                            Me.Add(SBSalesDeliveryLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.DP
                            Me.Add(DPSalesDeliveryLine.GetObject(edr, currencyDetails))
                    End Select

                End While
            End With

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " ISalesTransactionLineList "

        ''' <summary>
        ''' Nothing when the list has no parent.
        ''' </summary>
        Public Overloads ReadOnly Property RootParent As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                Return CType(Me.Parent, ISalesTransaction)
            End Get
        End Property

#End Region

    End Class


    ''' <summary>
    ''' Represents the general ledger derived invoice lines
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class GLSalesInvoiceLine
        Inherits SalesInvoiceLine
        Implements GeneralLedger.Transaction.IAccountDetail

#Region " IAccountDetail "

        ''' <summary>
        ''' Account runs ValidateGLAccount at priority 0 before UpdateGLRelatedProperties at
        ''' priority 1; a change to either unit charge or the tax code reruns UpdateUnitCost.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of GLSalesInvoiceLine)(AddressOf SalesLine(Of SalesInvoiceLine).ValidateGLAccount,
                                                           SalesLine(Of SalesInvoiceLine)._AccountProperty, 0)
            ValidationRules.AddRule(Of GLSalesInvoiceLine)(AddressOf SalesLine(Of SalesInvoiceLine).UpdateGLRelatedProperties,
                                                           SalesLine(Of SalesInvoiceLine)._AccountProperty, 1)

            ValidationRules.AddRule(Of GLSalesInvoiceLine)(AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost,
                                                           SalesLine(Of SalesInvoiceLine)._UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesInvoiceLine)(AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost,
                                                           SalesLine(Of SalesInvoiceLine)._UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesInvoiceLine)(AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost,
                                                           SalesLine(Of SalesInvoiceLine)._TaxCodeProperty, 1)
        End Sub

        ''' <summary>
        ''' Read from the shared detail cache by the current Account each time, so it follows
        ''' account changes without being stored.
        ''' </summary>
        Public ReadOnly Property AccountDetails As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' LoadProperty sets the value without the authorization check and rule run of a normal
        ''' property set.
        ''' </summary>
        Friend Sub ClearUnitCost()
            ' needed when retaining cost from purchasing which relates to future "empty" cost attributions 
            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._BaseUnitCostProperty, 0D)
        End Sub

#Region " Prop Overrides "

        ''' <summary>
        ''' Location and UnitOfMeasure are never writable on this line; every other property is left
        ''' to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._LocationProperty.Name) _
                OrElse propertyName.Equals(SalesLine(Of SalesInvoiceLine)._UnitOfMeasureProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Object Factory "

        ''' <summary>
        ''' Required by CSLA
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' GL is passed with the reader so OnFetch receives the line's type.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader,
                                                   ByVal currencyDetails As CurrencyDetailInfo) As GLSalesInvoiceLine

            Return DataPortal.FetchChild(Of GLSalesInvoiceLine)(edr, Enumerations.SalesLineType.GL, currencyDetails)

        End Function

        Protected Friend Shared Function NewObject() As GLSalesInvoiceLine

            Return DataPortal.CreateChild(Of GLSalesInvoiceLine)()

        End Function

        ''' <summary>
        ''' Used when an invoice line is retyped to GL; the data portal calls Child_Create(source)
        ''' with the old line.
        ''' </summary>
        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As GLSalesInvoiceLine

            Return DataPortal.CreateChild(Of GLSalesInvoiceLine)(source)

        End Function

        Private Overloads Sub Child_Create()

            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._AccountTypeProperty, Enumerations.SalesLineType.GL)

            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' The type is forced to GL whatever the source held, and the three quantities are taken
        ''' from the source before the base copy runs.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)

            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._AccountTypeProperty, Enumerations.SalesLineType.GL)

            ' must set these during copy constructor
            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty, source.QuantityInvoice)
            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty, source.QuantityOrder)


            MyBase.Child_Create(source)

        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As Enumerations.SalesLineType,
                                ByVal currencyDetails As CurrencyDetailInfo)

            OnFetch(edr, AccountType, currencyDetails)

        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate with the invoice and its posted flag;
        ''' Child_DeleteSelf passes only the parent, so IsPosted plays no part in deletion.
        ''' </summary>
        Private Shadows Sub Child_Insert(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Shadows Sub Child_Update(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
