' Represents a sales credit line that is posted against a general ledger account rather than a
' stock item. CSLA's child data portal creates, fetches and saves the line, and each route fixes
' the line type to GL before handing the work to the shared base routines. Validation first checks
' the account and then updates the fields that depend on it. Unit cost is recalculated whenever
' the unit charge or the tax code changes.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    <Serializable()> _
    Public NotInheritable Class GLSalesCreditLine
        Inherits SalesCreditLine
        Implements GeneralLedger.Transaction.IAccountDetail

#Region " Properties "

        ''' <summary>
        ''' Looks up the account details in a shared cache keyed by the current Account value, so
        ''' the result always follows the account now set on the line.
        ''' </summary>
        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo)(Account)
            End Get
        End Property

#End Region

#Region " Authorisation "

        ''' <summary>
        ''' Location and unit of measure are always read-only on a GL line; the base class decides
        ''' write access for every other property.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Business Logic "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority 0 runs before priority 1, so the account is validated before
            ' UpdateGLRelatedProperties acts on it.
            ValidationRules.AddRule(Of GLSalesCreditLine)(AddressOf ValidateGLAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of GLSalesCreditLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
            ' The same unit-cost rule is attached to both unit charges and the tax code, so
            ' changing any one of the three recalculates the cost.
            ValidationRules.AddRule(Of GLSalesCreditLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesCreditLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesCreditLine)(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)
        End Sub

#End Region

#Region " Construction "

        ''' <summary>
        ''' Protected, so new instances come only through the factory methods and the data portal.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, _
         ByVal currencyDetails As CurrencyDetailInfo) As GLSalesCreditLine

            ' Passing SalesLineType.GL lets the shared fetch routine load the row as a GL line.
            Return DataPortal.FetchChild(Of GLSalesCreditLine)(edr, SalesLineType.GL, currencyDetails)

        End Function

        Protected Friend Overloads Shared Function NewObject() As GLSalesCreditLine

            Return DataPortal.CreateChild(Of GLSalesCreditLine)()

        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As GLSalesCreditLine

            Return DataPortal.CreateChild(Of GLSalesCreditLine)(source)

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            ' The account type is set to GL before the base creation code runs.
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            ' The credit, return and back-order quantities are copied from the source line before
            ' the source is passed on to the base class.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
         ByVal AccountType As Core.Enumerations.SalesLineType, _
         ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one save routine, which receives the parent credit and the
        ''' posted flag.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
            ' IsPosted is accepted to match the data portal's call, but only the parent is passed
            ' to the delete routine.
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
