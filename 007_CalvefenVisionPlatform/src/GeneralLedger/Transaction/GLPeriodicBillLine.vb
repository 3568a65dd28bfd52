' Defines a periodic bill line posted straight to a general ledger account rather than to a stock
' item. Every creation and fetch path sets the line type to GL, location and unit of measure
' cannot be written, and the account is validated before the properties that depend on it are
' updated. Fetching, saving and deleting go through the PeriodicBillLine helpers, with a
' PeriodicBill as parent.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.CslaExtensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.SourceLinks
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace GeneralLedger.Transaction

    <Serializable()>
    Public NotInheritable Class GLPeriodicBillLine
        Inherits PeriodicBillLine
        Implements IAccountDetail

#Region " IAccountDetail "

        Public ReadOnly Property AccountDetails As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' Account details come from the shared detail cache on every read, keyed on the
                ' current Account, so they follow account changes without being stored on the
                ' line.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

#Region " Business Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure do not apply to GL lines, so writes to them are
            ' refused. Every other property falls through to the base check.
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            ' add base class rules
            MyBase.AddBusinessRules()

            ' NOTE: For all Rules which Update Properties of Child Collections, the rules themselves must be placed on the properties OTHER THAN the relationship Property (the child collection property)
            ValidationRules.AddRule(Of GLPeriodicBillLine)(AddressOf ValidateGLAccount, _AccountProperty, 0)
            ' At priority 1, the related-property update runs after ValidateGLAccount at priority
            ' 0 whenever the account changes.
            ValidationRules.AddRule(Of GLPeriodicBillLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
        End Sub

#End Region

#Region " Csla Overloads "

        Protected Sub New()
            ' Public parameterless contructor required for serialisation
            ' Restricted to Protected so ONLY Child objects can creat this Object
        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As GLPeriodicBillLine
            ' The GL line type is passed explicitly so that OnFetch reads the row as a GL line.
            Return DataPortal.FetchChild(Of GLPeriodicBillLine)(edr, SalesLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLPeriodicBillLine
            Return DataPortal.CreateChild(Of GLPeriodicBillLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As GLPeriodicBillLine
            Return DataPortal.CreateChild(Of GLPeriodicBillLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            ' The account type is set before the base creation runs, so the base logic already
            ' sees a GL line.
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)

            ' Note: Alteration to Base (SalesLine) Functionality to Load a New Empty Object
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            ' The ordered quantity is taken from the source before the base copies its other
            ' values.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            ' Note: Alteration to Base (SalesLine) Functionality to Load a New Empty Object
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert, update and delete all delegate to the base helpers with the owning PeriodicBill
        ''' as parent.
        ''' </summary>
        Private Overloads Sub Child_Insert(parent As PeriodicBill)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(parent As PeriodicBill)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As PeriodicBill)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class
End Namespace
