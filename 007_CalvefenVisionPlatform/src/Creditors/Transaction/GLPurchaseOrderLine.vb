' A purchase order line whose cost is posted to a general-ledger account. It extends
' PurchaseOrderLine, sets the line type to GL whenever an instance is created, blocks edits to the
' location, and adds the GL account rules on top of the base rules. The shared factory methods go
' through the CSLA data portal, which calls the private Child_ methods. Those methods pass
' fetching, saving and deleting to the base class's OnFetch, OnInsertUpdate and OnDeleteSelf,
' along with the owning PurchaseOrder.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator doesn't return a value on all code paths
<Serializable()> _
Public NotInheritable Class GLPurchaseOrderLine
    Inherits PurchaseOrderLine
    Implements Vision.Platform.GeneralLedger.Transaction.IAccountDetail

    Public ReadOnly Property AccountDetails() As Vision.Platform.GeneralLedger.AccountDetailInfo Implements Vision.Platform.GeneralLedger.Transaction.IAccountDetail.AccountDetails
        Get
            ' Looked up in the shared detail cache on each read, keyed by the line's Account
            ' number, so no copy is kept on the line.
            Return DetailInfoCache.GetCache().GetObject(Of Vision.Platform.GeneralLedger.AccountDetailInfo)(Me.Account)
        End Get
    End Property

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Location is read-only for GL lines, and every other property keeps the base class's
        ' write rules.
        If propertyName.Equals(_LocationProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Both rules hang off the Account property, and priorities 0 and 1 make the account check
        ' run before the dependent GL properties are refreshed.
        ValidationRules.AddRule(Of GLPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).ValidateGLAccount, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 0)
        ValidationRules.AddRule(Of GLPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateGLRelatedProperties, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 1)
    End Sub

    Protected Sub New()
        ' require use of factory method
    End Sub

    Protected Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Vision.Platform.Common.CurrencyDetailInfo) As GLPurchaseOrderLine
        Return Csla.DataPortal.FetchChild(Of GLPurchaseOrderLine)(edr, PurchaseLineType.GL, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As GLPurchaseOrderLine
        Return DataPortal.CreateChild(Of GLPurchaseOrderLine)()
    End Function

    Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As GLPurchaseOrderLine
        Return Csla.DataPortal.CreateChild(Of GLPurchaseOrderLine)(source)
    End Function

    Private Sub Child_Create()
        ' LoadProperty sets the type without running rules or marking the object dirty, and it is
        ' done before the base create so the base already sees a GL line.
        Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As IPurchaseTransactionLine)
        Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
        ' The ordered quantity is copied from the source line ahead of the base copy, and the
        ' source can be any IPurchaseTransactionLine.
        Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
        MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As Vision.Platform.Common.CurrencyDetailInfo)
        ' GetObject passes GL as the account type, so the base fetch reads the row as a GL line.
        Me.OnFetch(edr, accountType, currencyDetails)
    End Sub

    Private Sub Child_Insert(parent As PurchaseOrder)
        ' Insert and update share the same base routine, given the parent order.
        Me.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(parent As PurchaseOrder)
        Me.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(parent As PurchaseOrder)
        Me.OnDeleteSelf(parent)
    End Sub

End Class
End Namespace
