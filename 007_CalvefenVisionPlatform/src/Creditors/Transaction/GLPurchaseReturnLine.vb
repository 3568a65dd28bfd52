' Defines a general-ledger purchase return line: it reads account details from a shared cache,
' blocks writes to the location property and attaches two rules to the account property. The data
' portal routes the shared factories to the private Child_Create and Child_Fetch handlers, which
' stamp the line type as GL before handing on to the base class, while insert, update and delete
' pass straight to the base persistence routines with the owning return.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class GLPurchaseReturnLine
        Inherits PurchaseReturnLine
        Implements GeneralLedger.Transaction.IAccountDetail

#Region " Properties "
        Public ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                ' Looked up by the current account id on each read, so it follows whatever Account
                ' holds at that moment.
                Return Core.DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property
        ''' <summary>
        ''' No Locations on a GL line
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Returning False makes the location read-only on this line; other properties fall
            ' back to the base permission check.
            If propertyName.Equals(GLPurchaseReturnLine._LocationProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Validation Rules "
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority 0 before 1 makes CSLA run the account check before the account-related
            ' values are refreshed whenever Account changes.
            ValidationRules.AddRule(Of GLPurchaseReturnLine)(AddressOf ValidateGLAccount, PurchaseLine(Of PurchaseReturnLine)._AccountProperty, 0)
            ValidationRules.AddRule(Of GLPurchaseReturnLine)(AddressOf UpdateGLRelatedProperties, PurchaseLine(Of PurchaseReturnLine)._AccountProperty, 1)
        End Sub

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " CSLA Factory Methods & Client Side Factory Methods "

        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As GLPurchaseReturnLine
            Return Csla.DataPortal.FetchChild(Of GLPurchaseReturnLine)(edr, PurchaseLineType.GL, currencyDetails)
        End Function
        Protected Friend Shared Function NewObject() As GLPurchaseReturnLine
            Return Csla.DataPortal.CreateChild(Of GLPurchaseReturnLine)()
        End Function
        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As GLPurchaseReturnLine
            Return Csla.DataPortal.CreateChild(Of GLPurchaseReturnLine)(source)
        End Function

#End Region

#Region " CSLA Overridable Methods "

        Private Sub Child_Create()
            ' LoadProperty sets the type without running rules, and doing it first means the type
            ' is already GL when the base create runs.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)

            MyBase.Child_Create()
        End Sub
        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)

            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
            ' Return and back-order quantities are copied from the source line before the base
            ' create receives it.
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            MyBase.Child_Create(source)
        End Sub
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal accountType As Core.Enumerations.PurchaseLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
            With edr
                ' Only the account id is read here; the same current row goes on to OnFetch with
                ' the line type and currency details.
                Me.LoadProperty(PurchaseLine(Of PurchaseReturnLine)._AccountProperty, .GetInteger("AccountId"))
            End With

            OnFetch(edr, accountType, currencyDetails)

        End Sub
        Private Sub Child_Insert(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)
            MyBase.OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_Update(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)
            MyBase.OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_DeleteSelf(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)
            ' The posted flag is accepted to match the insert and update signatures but is not
            ' passed on.
            MyBase.OnDeleteSelf(parent)
        End Sub
#End Region

    End Class

End Namespace
