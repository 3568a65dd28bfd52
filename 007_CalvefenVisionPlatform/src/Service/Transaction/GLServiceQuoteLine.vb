' Represents a service quote line whose account is a general ledger account. The line reads that
' account's details from a shared cache and validates the account whenever it changes. Once the
' account passes, the line copies the account's description onto itself. Validation runs at
' priority 0 and the description update at priority 1. The update acts only when the account field
' is dirty and rules are in their normal state. Creation stamps the line type as GL before the
' base setup runs, and saving and deleting are handed to the base quote line's shared routines.
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Extensions

Namespace Service.Transaction

    <Serializable()> _
    Public NotInheritable Class GLServiceQuoteLine

#Region " Properties And Methods "

        Inherits ServiceQuoteLine
        Implements GeneralLedger.Transaction.IAccountDetail

        ''' <summary>
        ''' Each read fetches from the cache by the current Account value rather than holding a
        ''' copy, so a change of account is seen straight away.
        ''' </summary>
        Public ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEditCost() As Boolean
            Get
                ' Cost is always editable on GL lines, unlike inventory lines, where the product's
                ' own flag decides.
                Return True
            End Get
        End Property

#Region " Business Rules "

        ''' <summary>
        ''' Add validation rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Priority 0 runs before priority 1, so the account is checked before its
                ' description is copied onto the line.
                .AddRule(AddressOf ValidateAccount, ServiceQuoteLine._AccountProperty, 0)
                .AddRule(AddressOf UpdateGLRelatedProperties, ServiceQuoteLine._AccountProperty, 1)
            End With

        End Sub

        ''' <summary>
        ''' Validate that the selected account is able to be selected from the popup list
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As GLServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Checks run in order and stop at the first failure, so an account that is both a bank
            ' and inactive reports only the bank message.
            If Not target.AccountDetails.IsValid Then
                e.Description = "This account does not exist"
                Return False
            End If

            If target.AccountDetails.AccountType.IsBank Then
                e.Description = "This account is a bank and cannot be used for general ledger line transactions"
                Return False
            End If

            If target.AccountDetails.AccountType.IsCreditCard Then
                e.Description = "This account is a credit card and cannot be used for general ledger line transactions"
                Return False
            End If

            If Not target.AccountDetails.IsActive Then
                e.Description = "This account is inactive"
                Return False
            End If

            If Not target.AccountDetails.AllowService Then
                e.Description = "This account is not flagged for service transactions"
                Return False
            End If

            Return True

        End Function

        Public Shared Function UpdateGLRelatedProperties(ByVal target As GLServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Outside the Normal rule state the rule passes without changing anything.
            If target.RuleState <> Validation.ValidationRuleState.Normal Then Return True

            ' Updates the transaction description if the account has changed
            If target.FieldManager.IsFieldDirty(ServiceQuoteLine._AccountProperty) Then
                ' Because only a dirty account field triggers this, a fetched line keeps its
                ' stored description until a different account is picked.
                target.Description = target.AccountDetails.Description
            End If

            Return True

        End Function


#End Region

        Protected Sub New()
        End Sub

#Region " Factory Methods "

        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal IsPosted As Boolean) As GLServiceQuoteLine
            ' Loads from the reader's current row through the data portal's child fetch, passing
            ' the posted flag along.
            Return Csla.DataPortal.FetchChild(Of GLServiceQuoteLine)(edr, IsPosted)
        End Function

        Protected Friend Shared Function NewObject() As GLServiceQuoteLine
            Return Csla.DataPortal.CreateChild(Of GLServiceQuoteLine)()
        End Function

        Protected Friend Shared Function GetObject(ByVal source As IServiceQuoteLine) As GLServiceQuoteLine
            ' A missing source yields a blank new line rather than an error.
            If source Is Nothing Then Return NewObject()

            Return Csla.DataPortal.CreateChild(Of GLServiceQuoteLine)(source)
        End Function

#End Region

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' The transaction number can only be written while the root quote allows writing;
            ' every other property follows the base rules.
            If propertyName = ServiceQuoteLine._TransactionNumberProperty.Name Then Return Me.RootParent.AllowWrite

            Return MyBase.CanWriteProperty(propertyName)

        End Function


#Region " Data Access "

        Protected Sub Child_Create()
            ' LoadProperty stamps the GL line type without running rules or authorization, and
            ' does so before the base setup runs.
            LoadProperty(ServiceQuoteLine._LineTypeProperty, Core.Enumerations.ServiceLineType.GL)
            MyBase.Child_Create()
        End Sub

        Protected Sub Child_Create(ByVal source As ServiceQuoteLine)
            LoadProperty(ServiceQuoteLine._LineTypeProperty, Core.Enumerations.ServiceLineType.GL)
            MyBase.Child_Create(source)
        End Sub

        Public Shadows Sub Child_Insert(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            ' Insert and update both go through the base class's shared save routine with the
            ' parent quote and posted flag.
            MyBase.OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Shadows Sub Child_Update(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            MyBase.OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Shadows Sub Child_DeleteSelf(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            MyBase.OnDeleteSelf(Parent)
        End Sub

#End Region

#End Region

    End Class

End Namespace
