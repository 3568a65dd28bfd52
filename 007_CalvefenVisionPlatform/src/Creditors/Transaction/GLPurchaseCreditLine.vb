' Models a purchase credit line posted straight to a general ledger account, built on
' PurchaseCreditLine. The factory methods go through the CSLA child data portal to the private
' Child_ handlers. Those handlers fix the line type to GL and then hand off to the base class's
' create, fetch, insert/update and delete routines. A change to Account triggers account
' validation and a refresh of the GL-related properties. Account details are read from a shared
' cache keyed by the account id.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class GLPurchaseCreditLine

        Inherits PurchaseCreditLine
        Implements IAccountDetail

        Public ReadOnly Property AccountDetails As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' Looked up in the shared detail cache on every read using the current Account id,
                ' so the result follows account changes without being stored on the line.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Me.Account)
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location is never writable on a GL line, whatever the base class allows; every other
            ' property defers to the base rules.
            If propertyName.Equals(_LocationProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            'Line Item Validation
            ValidationRules.AddRule(Of GLPurchaseCreditLine)(AddressOf ValidateGLAccount, _AccountProperty)
            ' Both rules are tied to Account, so any change of account both validates it and
            ' updates the properties that depend on it.
            ValidationRules.AddRule(Of GLPurchaseCreditLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty)

        End Sub

#Region " Constructors and Factory methods"

        Protected Sub New()
        End Sub

        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As GLPurchaseCreditLine
            ' PurchaseLineType.GL is passed explicitly so the base fetch treats a row read through
            ' this class as a GL line.
            Return DataPortal.FetchChild(Of GLPurchaseCreditLine)(edr, PurchaseLineType.GL, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As GLPurchaseCreditLine
            Return DataPortal.CreateChild(Of GLPurchaseCreditLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As GLPurchaseCreditLine
            Return DataPortal.CreateChild(Of GLPurchaseCreditLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()

            ' The line type is fixed to GL here rather than left to the base create.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)

            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)

            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
            ' Credit, return and back-order quantities are copied from the source line here; the
            ' rest of the copy is left to the base create.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

            With edr
                ' Only the account id is read here; the remaining columns are loaded by the base
                ' OnFetch.
                LoadProperty(_AccountProperty, .GetInteger("AccountId"))
            End With

            OnFetch(edr, accountType, currencyDetails)

        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)

            ' Insert and update share one persistence routine, so a new line and an existing line
            ' are saved the same way.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)

            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
