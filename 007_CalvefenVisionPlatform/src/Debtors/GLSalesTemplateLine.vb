' Represents a sales template line that posts to a general ledger account rather than to a stocked
' item. When the account changes, the line reloads the account's details, rejects accounts that
' cannot take sales postings, and then fills in the description and tax code. The tax code comes
' from the customer's tax status and the root template's debtor defaults. Creation, fetch, insert,
' update and delete run through the data portal's child methods. Each of these hands off to the
' base line after fixing the line type to GL.
Option Strict Off
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Debtors

    <Serializable()> _
    Public NotInheritable Class GLSalesTemplateLine
        Inherits SalesTemplateLine

#Region " Properties "

        ''' <summary>
        ''' Cached account details for the current Account. ValidateAccount overwrites this cache on
        ''' every run, so it follows later account changes rather than keeping the first lookup.
        ''' </summary>
        Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = _
            RegisterProperty(Of AccountDetailInfo)(GetType(GLSalesTemplateLine), New PropertyInfo(Of AccountDetailInfo)("AccountDetails"))

        Public ReadOnly Property AccountDetails() As AccountDetailInfo
            Get
                ' Loads the account details on first access only. Later reads return the cached
                ' value until ValidateAccount replaces it.
                If Not FieldManager.FieldExists(_AccountDetailsProperty) Then
                    LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Me.Account))
                End If
                Return GetProperty(_AccountDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reports Location and UnitOfMeasure as read-only on GL lines, whatever the base class
        ''' would allow. Every other property defers to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' ValidateAccount has priority 0 and UpdateGLRelatedProperties has priority 1. This
            ' order means the account details are refreshed and checked before the description and
            ' tax code are copied from them.
            ValidationRules.AddRule(Of GLSalesTemplateLine)(AddressOf ValidateAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of GLSalesTemplateLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never marks the line invalid; it only copies values. It acts
        ''' only when the Account field is dirty. The line's Parent must be a SalesTemplateLineList,
        ''' because the default tax codes are read from its RootParent.
        ''' </summary>
        Public Shared Function UpdateGLRelatedProperties(ByVal target As GLSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Setting Description and TaxCode below can trigger rules again. When RuleState is not
            ' None, the rule exits without changing anything.
            If target.RuleState <> Validation.ValidationRuleState.None Then Return True

            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = target.AccountDetails.Description
                With target
                    ' For example, a taxable customer with an account whose TaxCodeId is 0 gets
                    ' the template's default taxable code. A taxable customer with an account
                    ' TaxCodeId of 5 gets 5. Any other tax status leaves TaxCode unchanged.
                    Select Case target.CustomerDetails.TaxStatus
                        Case Core.Enumerations.CustomerTaxStatus.Taxable
                            If target.AccountDetails.TaxCodeId = 0 Then
                                .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.TaxableTaxCode
                            Else
                                target.TaxCode = target.AccountDetails.TaxCodeId
                            End If
                        Case Core.Enumerations.CustomerTaxStatus.NonTaxable
                            .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.NonTaxableTaxCode
                        Case Core.Enumerations.CustomerTaxStatus.Export
                            .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ExportTaxCode
                    End Select
                End With
            End If
            Return True
        End Function

        Private Shared Function ValidateAccount(ByVal target As GLSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Reloads the details on every check so later rules and AccountDetails readers see the
            ' newly chosen account.
            target.LoadProperty(_AccountDetailsProperty, GeneralLedger.AccountDetailInfo.GetObject(target.Account))

            ' The checks run in a fixed order and only the first failure is reported. For example,
            ' an inactive bank account is reported as a bank, not as inactive.
            If Not target.AccountDetails.IsValid Then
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
            ElseIf Not target.AccountDetails.AllowSales Then
                e.Description = "This account is not flagged for sales transactions"
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region " Constructors "

        Protected Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Platform.Common.CurrencyDetailInfo) As GLSalesTemplateLine
            ' Passes SalesLineType.GL so the shared fetch code in the base class treats the reader
            ' row as a GL line.
            Return DataPortal.FetchChild(Of GLSalesTemplateLine)(edr, Enumerations.SalesLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLSalesTemplateLine
            Return DataPortal.CreateChild(Of GLSalesTemplateLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As SalesTemplateLine) As GLSalesTemplateLine
            ' Builds a GL line from an existing line of any type, which the base
            ' Child_Create(source) copies from.
            Return DataPortal.CreateChild(Of GLSalesTemplateLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Shadows Sub Child_Create()
            ' Sets the line type before the base creation runs.
            LoadProperty(_AccountTypeProperty, Enumerations.SalesLineType.GL)
            MyBase.Child_Create()
        End Sub

        Private Shadows Sub Child_Create(ByVal source As SalesTemplateLine)
            LoadProperty(_AccountTypeProperty, Enumerations.SalesLineType.GL)
            MyBase.Child_Create(source)
        End Sub

        Private Shadows Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As Enumerations.SalesLineType, ByVal currencyDetails As Platform.Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one base routine, which receives the owning template.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As SalesTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesTemplate)
            OnDeleteSelf(parent)
        End Sub

#End Region
    End Class

End Namespace
