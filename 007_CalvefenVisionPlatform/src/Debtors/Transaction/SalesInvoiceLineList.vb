' Holds the lines of a sales invoice, plus a GL variant of a sales order line.
' SalesInvoiceLineList creates, fetches and retypes lines by choosing a SalesInvoiceLine subclass
' for each SalesLineType. When a line is added, it applies header defaults from its
' ISalesTransaction parent. Insertions and removals made while list events are on mark the
' following lines dirty, and removals clear the parent's materials for the removed line.
' GLSalesOrderLine fixes its type to GL, keeps Location and UnitOfMeasure read-only, and hands its
' data portal work to the SalesOrderLine base with the order as parent.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Core.Base
Imports Calvefen.Vision.Platform.Sales.Transaction

Namespace Debtors.Transaction

#Region "Sales Transaction Line List"


    ''' <summary>
    ''' Represents a generic list of lines for sales transactions
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class SalesInvoiceLineList
        Inherits Core.CalvefenBusinessListBase(Of SalesInvoiceLineList, SalesInvoiceLine)
        Implements ISalesTransactionLineList


#Region " Properties "

        ''' <summary>
        ''' DirectCast requires the parent to implement ISalesTransaction; members below that use
        ''' RootParent call it without a null check.
        ''' </summary>
        Public Shadows ReadOnly Property RootParent() As ISalesTransaction Implements ISalesTransactionLineList.RootParent
            Get
                Return DirectCast(Me.Parent, ISalesTransaction)
            End Get
        End Property

#End Region

#Region " Child List Base Overrides "

        ''' <summary>
        ''' The line's materials are cleared while it is still in the list. The shifted lines are
        ''' dirtied only while events are on, so a removal during the account type swap leaves them
        ''' as they are.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            ' clear materials on the delted item
            Me.RootParent.Materials.ClearMaterials(Me.Item(index).Id)
            MyBase.RemoveItem(index)
            If Me.RaiseListChangedEvents Then
                ' set all other children dirty
                For i As Integer = index To Me.Count - 1
                    If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Inserting at 1 into a list of four dirties indices 1 to 4 of the resulting five; skipped
        ''' while events are off, as during Child_Fetch.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesInvoiceLine)
            MyBase.InsertItem(index, item)
            If Me.RaiseListChangedEvents Then
                ' set all other children dirty
                For i As Integer = index To Me.Count - 1
                    If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
                Next
            End If
        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates and returns a new object with thierType
        ''' </summary>
        ''' <returns>
        ''' The created object.
        ''' </returns>
        ''' <remarks></remarks>
        Public Shadows Function AddNew(ByVal type As SalesLineType, Optional ByVal runLineValidationRules As Boolean = True) As ISalesTransactionLine Implements ISalesTransactionLineList.AddNew
            ' Same type-to-class mapping as fetch and retype; an unlisted type throws
            ' ArgumentOutOfRangeException before the parent sees the line.
            Dim newItem As SalesInvoiceLine
            Select Case type
                Case SalesLineType.GL
                    newItem = GLSalesInvoiceLine.NewObject()
                Case SalesLineType.IC
                    newItem = ICSalesInvoiceLine.NewObject()
                Case SalesLineType.JC
                    newItem = JCSalesInvoiceLine.NewObject()
                Case SalesLineType.SV
                    newItem = SVSalesInvoiceLine.NewObject()
                Case SalesLineType.IR
                    newItem = IRSalesInvoiceLine.NewObject()
                Case SalesLineType.SP
                    newItem = SPSalesInvoiceLine.NewObject()
                Case SalesLineType.SB
                    newItem = SBSalesInvoiceLine.NewObject()
                Case SalesLineType.DP
                    newItem = DPSalesInvoiceLine.NewObject()

                Case Else
                    Throw New ArgumentOutOfRangeException("Invalid transaction type passed to this method")
            End Select
            ' The parent fills starting values first. Add then raises ItemAdded when events are
            ' on; with events off, OnListChanged is invoked by hand for index Count - 1, so header
            ' defaults reach the line either way.
            RootParent.UpdateNewLineValues(newItem)
            MyBase.Add(newItem)
            If Not Me.RaiseListChangedEvents Then
                OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, MyBase.Count - 1))
            End If
            ' Refresh rules run last, after header defaults, unless the caller passes False.
            If runLineValidationRules = True Then
                newItem.RunLineValidationRefreshRules()
            End If
            Return newItem
        End Function

        ''' <summary>
        ''' With no lines, or a DP last line, the default is IC under the inventory ledger
        ''' maintenance right and GL without it; otherwise the last line's type is reused, so a list
        ''' ending in JC gets another JC line.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim addedObject As Object
            If Me.Count = 0 OrElse Me.Last.AccountType = SalesLineType.DP Then
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance = True Then
                    addedObject = AddNew(SalesLineType.IC)
                Else
                    addedObject = AddNew(SalesLineType.GL)
                End If
            Else
                addedObject = AddNew(Me.Last.AccountType)
            End If
            Return addedObject
        End Function

#End Region

#Region " Child List Base Overrides "

        ''' <summary>
        ''' Sets header defaults on added lines and replaces a line when its account type changes
        ''' </summary>
        ''' <param name="e">The event argument</param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            ' Only the outward notice depends on RaiseListChangedEvents; the default and retype
            ' handling below runs regardless.
            If Me.RaiseListChangedEvents Then MyBase.OnListChanged(e)
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then

                ' For SourceOrderId, a line added at index 2 copies index 1's value; one inserted
                ' at 0 into a list now holding three copies the value of the line now at index 1.
                Me(e.NewIndex).DeliveryDate = RootParent.DeliveryDate

                If e.NewIndex >= 1 Then
                    Me(e.NewIndex).SourceOrderId = Me.Item(e.NewIndex - 1).SourceOrderId
                ElseIf e.NewIndex = 0 AndAlso Me.Count > 1 Then
                    Me(e.NewIndex).SourceOrderId = Me.Item(e.NewIndex + 1).SourceOrderId
                End If
                ' Set analysiscode if entered in the header and analysis code level by header set
                If Me.RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = Me.RootParent.AnalysisCode
                ElseIf Me.RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    ' Under ByLine, a line that already has an Account keeps the analysis code it
                    ' was created with.
                    If Me(e.NewIndex).Account = 0 Then ' Only Commentary lines
                        Me(e.NewIndex).AnalysisCode = Me.RootParent.OrderCustomerDetails.AnalysisCode
                    End If
                End If
                ' Set SalesRep if entered in the header and SalesRep level by header set
                If Me.RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).SalesRepresentative = Me.RootParent.SalesRepresentative
                Else
                    ' The sales representative follows the same rule as the analysis code: header
                    ' value under ByHeader, customer value for Account 0 lines under ByLine,
                    ' nothing for any other level.
                    If Me.RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then
                        If Me(e.NewIndex).Account = 0 Then
                            Me(e.NewIndex).SalesRepresentative = Me.RootParent.OrderCustomerDetails.SalesRepresentative
                        End If
                    End If
                End If
                ' Project has no ByLine branch and is only ever copied from the header.
                If Me.RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = Me.RootParent.Project
                End If
            ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso _
                e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                ' The caller's setting is saved and put back in Finally, so the swap leaves
                ' RaiseListChangedEvents as it found it even when creating the replacement fails.
                Dim bRaisesEvent As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False
                    ' oExistingItem keeps the old line after RemoveAt drops it, and each NewObject
                    ' overload copies from it; for GL that copy forces the type to GL and carries
                    ' the three quantities across.
                    Dim oExistingItem As ISalesTransactionLine = Me(e.NewIndex)
                    ' The new AccountType is already set on the old object and selects the class.
                    ' A type outside the eight cases leaves the line in place, but it still gets
                    ' the discount and refresh steps below.
                    Select Case CType(Me(e.NewIndex), SalesInvoiceLine).AccountType
                        Case SalesLineType.GL
                            ' With events off, RemoveAt still clears the old line's materials, but
                            ' neither RemoveItem nor InsertItem marks other lines dirty here.
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, GLSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, ICSalesInvoiceLine.NewObject(oExistingItem))
                            ' In this list only IC replacements refresh their charge.
                            CType(Me(e.NewIndex), ISalesTransactionLine).RefreshCharge()
                        Case SalesLineType.JC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, JCSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.SV
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SVSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.IR
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, IRSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.SP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SPSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.SB
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SBSalesInvoiceLine.NewObject(oExistingItem))
                        Case SalesLineType.DP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, DPSalesInvoiceLine.NewObject(oExistingItem))
                    End Select
                    ' Header discount is applied only where the new class permits writing
                    ' DiscountPercentage, and refresh rules then run on the replacement.
                    If Me(e.NewIndex).CanWriteProperty("DiscountPercentage") Then Me(e.NewIndex).DiscountPercentage = Me.RootParent.DiscountPercentage
                    Me(e.NewIndex).RunLineValidationRefreshRules()
                Finally
                    Me.RaiseListChangedEvents = bRaisesEvent
                End Try
            End If
        End Sub

#End Region

#Region " Child Authorisation "
#End Region

#Region " Child List Data Access - Exceptions Designated and Logged "

        ''' <summary>
        ''' Returns true if there are existing items in the deleted list
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ContainsDeleted() As Boolean
            ' Lines removed before ever being saved are IsNew and are skipped; one previously
            ' saved deleted line is enough to return True.
            For Each child In DeletedList
                If Not child.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Child Constructor "
        ''' <summary>
        ''' Cunstructor
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory method 
        End Sub
#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates and returns a new object.
        ''' </summary>
        ''' <returns>
        ''' The created object.
        ''' </returns>
        ''' <remarks></remarks>
        Friend Shared Function NewList() As SalesInvoiceLineList
            ' The data portal's child create runs Child_Create on a new instance.
            Return Csla.DataPortal.CreateChild(Of SalesInvoiceLineList)()
        End Function

        ''' <summary>
        ''' Loads and returns a <see cref="SalesInvoiceLineList" /> object by filter.
        ''' </summary>
        ''' <returns>
        ''' The returned object.
        ''' </returns>
        ''' <remarks></remarks>
        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As SalesInvoiceLineList
            ' The data portal calls Child_Fetch with the same reader and currency details.
            Return Csla.DataPortal.FetchChild(Of SalesInvoiceLineList)(edr, currencyDetails)
        End Function

#End Region

#Region " Child Data Portal "

        ''' <summary>
        ''' The class is chosen by SalesLineTypeId, and the chosen GetObject reads the current row,
        ''' so r and edr must remain the same reader; rows of other types add nothing.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo)
            ' Loading with events off keeps InsertItem from dirtying fetched lines and stops
            ' OnListChanged defaults from overwriting stored values; events come back on after the
            ' last row.
            Me.RaiseListChangedEvents = False
            Dim r As Core.Data.ExtendedSafeDataReader = edr

            While r.Read
                Select Case r.GetEnum(Of SalesLineType)("SalesLineTypeId")
                    Case SalesLineType.GL
                        MyBase.Add(GLSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.IC
                        MyBase.Add(ICSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.IR
                        MyBase.Add(IRSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.JC
                        MyBase.Add(JCSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SV
                        MyBase.Add(SVSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SP
                        MyBase.Add(SPSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.SB
                        MyBase.Add(SBSalesInvoiceLine.GetObject(edr, currencyDetails))
                    Case SalesLineType.DP
                        MyBase.Add(DPSalesInvoiceLine.GetObject(edr, currencyDetails))
                End Select
            End While

            Me.RaiseListChangedEvents = True
        End Sub

#End Region
    End Class

#End Region

#Region " GL Sales Order Line "

    ''' <summary>
    ''' Represents a GL Sales Order Line
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class GLSalesOrderLine
        Inherits SalesOrderLine
        Implements Calvefen.Vision.Platform.GeneralLedger.Transaction.IAccountDetail

#Region " Properties "
        ''' <summary>
        ''' Read from the shared detail cache by Account on every access rather than kept on the
        ''' line.
        ''' </summary>
        Public ReadOnly Property AccountDetails() As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo _
        Implements Calvefen.Vision.Platform.GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property
#End Region

#Region " Validation Rules"
        ''' <summary>
        ''' Location and UnitOfMeasure are refused on GL order lines; everything else goes to the
        ''' base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The account check runs at priority 0, ahead of the GL related updates at priority 1.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of GLSalesOrderLine)( _
               AddressOf ValidateGLAccount, _
               _AccountProperty, 0)
            ValidationRules.AddRule(Of GLSalesOrderLine)( _
              AddressOf UpdateGLRelatedProperties, _
              _AccountProperty, 1)
            'also call the updateUnitCost on these properties
            ValidationRules.AddRule(Of GLSalesOrderLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesOrderLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesOrderLine)(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)
        End Sub
#End Region

#Region " Child Constructor "

        ''' <summary>
        ''' Cunstructor
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
            ' require use of factory method 
        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates and returns a new object.
        ''' </summary>
        ''' <returns>
        ''' The created object.
        ''' </returns>
        ''' <remarks></remarks>
        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As GLSalesOrderLine
            ' GL is passed with the reader so OnFetch receives the line's type.
            Return Csla.DataPortal.FetchChild(Of GLSalesOrderLine)(edr, SalesLineType.GL, currencyDetails)
        End Function

        ''' <summary>
        ''' Creates and returns a new object.
        ''' </summary>
        ''' <returns>
        ''' The created object.
        ''' </returns>
        ''' <remarks></remarks>
        Protected Friend Overloads Shared Function NewObject() As GLSalesOrderLine
            Return Csla.DataPortal.CreateChild(Of GLSalesOrderLine)()
        End Function

        ''' <summary>
        ''' Creates and returns a new object.
        ''' </summary>
        ''' <returns>
        ''' The created object.
        ''' </returns>
        ''' <remarks></remarks>
        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As GLSalesOrderLine
            ' The data portal routes this to Child_Create(source), used when an order line is
            ' converted to GL.
            Return Csla.DataPortal.CreateChild(Of GLSalesOrderLine)(source)
        End Function

#End Region

#Region " Child Data Portal "

        Private Sub Child_Create()
            Me.LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Unlike the invoice line, only QuantityOrder is copied before the base copy, and the type
        ''' is forced to GL whatever the source held.
        ''' </summary>
        Private Sub Child_Create(ByVal source As ISalesTransactionLine)
            Me.LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update both go through OnInsertUpdate with the owning order, and deletion
        ''' goes through OnDeleteSelf; no posted flag is involved.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As SalesOrder)
            OnInsertUpdate(parent)
        End Sub


        Private Sub Child_Update(ByVal parent As SalesOrder)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As SalesOrder)
            OnDeleteSelf(parent)
        End Sub

#End Region
    End Class
#End Region

End Namespace
