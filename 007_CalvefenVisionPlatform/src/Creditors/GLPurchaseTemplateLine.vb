' Validation for a general ledger line on a purchase template: the line's Account must name an
' existing, active account that allows purchases and is neither a bank nor a credit card.
' AccountDetails holds the looked-up details for the account and is filled lazily. ValidateAccount
' runs at priority 0 and reloads those details. UpdateGLRelatedProperties then runs at priority 1
' on the fresh data and copies the account's description and a tax code onto the line. Creation,
' fetch, insert, update and delete go through the CSLA child data portal, and the Child_ methods
' hand the work to the base class's OnFetch, OnInsertUpdate and OnDeleteSelf.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors

    <Serializable> _
    Public NotInheritable Class GLPurchaseTemplateLine
        Inherits PurchaseTemplateLine
        Implements IAccountDetail

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Cached account details. Only ValidateAccount replaces them after the first load, so they
        ''' can lag behind Account until the account rules run.
        ''' </summary>
        Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(GetType(GLPurchaseTemplateLine), New PropertyInfo(Of AccountDetailInfo)("AccountDetails"))
        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' The account is looked up only when the field has never been loaded, and the
                ' result is kept for later reads.
                If Not FieldManager.FieldExists(_AccountDetailsProperty) Then
                    LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Me.Account))
                End If
                Return GetProperty(_AccountDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' A GL line has no stock location or unit of measure, so both are reported as not
        ''' writable. Every other property defers to the base class's rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The priorities make ValidateAccount (0) refresh AccountDetails before
        ''' UpdateGLRelatedProperties (1) reads them. Both rules are tied to Account, so they run
        ''' again whenever the account changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of GLPurchaseTemplateLine)(AddressOf ValidateAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of GLPurchaseTemplateLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
        End Sub

        ''' <summary>
        ''' Copies values from the account onto the line. It acts only when the Account field is
        ''' dirty, so rechecking an unchanged account leaves a user-edited description and tax code
        ''' alone.
        ''' </summary>
        Public Shared Function UpdateGLRelatedProperties(ByVal target As GLPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'perform no action if current issue - as validaiton failed
            If target.RuleState <> 0 Then Return True

            ' Tax code choice: for a Taxable supplier, the account's own code is used, or the root
            ' template's default taxable code when that code is 0. NonTaxable and Import suppliers
            ' always get the root's matching default code. Any other status leaves TaxCode as it
            ' was.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = target.AccountDetails.Description

                'set the tax code on the line
                Select Case target.SupplierDetails.TaxStatus
                    Case SupplierTaxStatus.Taxable
                        If target.AccountDetails.TaxCodeId = 0 Then
                            ' Parent is cast to PurchaseTemplateLineList to reach the template's
                            ' default tax codes, so the line must sit in such a list when this
                            ' runs.
                            target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.TaxableTaxCode
                        Else
                            target.TaxCode = target.AccountDetails.TaxCodeId
                        End If
                    Case SupplierTaxStatus.NonTaxable
                        target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.NonTaxableTaxCode
                    Case SupplierTaxStatus.Import
                        target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.ImportTaxCode
                End Select

            End If

            Return True
        End Function

        'validates the account
        Private Shared Function ValidateAccount(ByVal target As GLPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'reload the account details so to ensure we are working with latest data
            target.LoadProperty(Of AccountDetailInfo)(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))

            'check the account
            If Not target.AccountDetails.IsValid Then
                ' The checks run in a fixed order and stop at the first failure, so a missing
                ' account reports only that it does not exist, even if other checks would also
                ' fail.
                e.Description = "This account does not exist"
                Return False
            ElseIf target.AccountDetails.AccountType.IsBank Then
                e.Description = "This account is a bank and cannot be used for general ledger line transactions"
                Return False
            ElseIf target.AccountDetails.AccountType.IsCreditCard Then
                e.Description = "This account is a credit card and cannot be used for general ledger line transactions"
                Return False
            ElseIf Not target.AccountDetails.IsActive Then
                e.Description = "This account is inactive"
                Return False
            ElseIf Not target.AccountDetails.AllowPurchases Then
                e.Description = "This account is not flagged for purchase transactions"
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Factory Methods "

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' The data portal calls Child_Fetch with PurchaseLineType.GL, which tags the fetched line
        ''' as a GL line.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As GLPurchaseTemplateLine
            Return DataPortal.FetchChild(Of GLPurchaseTemplateLine)(edr, PurchaseLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLPurchaseTemplateLine
            Return DataPortal.CreateChild(Of GLPurchaseTemplateLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As PurchaseTemplateLine) As GLPurchaseTemplateLine
            Return DataPortal.CreateChild(Of GLPurchaseTemplateLine)(source)
        End Function

        ''' <summary>
        ''' AccountType is set before the base creation logic runs, so that logic already sees a GL
        ''' line.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Converts another template line into a GL line. Quantity is copied here, and the source
        ''' is also passed to the base overload.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As PurchaseTemplateLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
            LoadProperty(_QuantityProperty, source.Quantity)
            MyBase.Child_Create(source)
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            MyBase.OnFetch(edr, accountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one base routine with the owning template.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As PurchaseTemplate)
            MyBase.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseTemplate)
            MyBase.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseTemplate)
            MyBase.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
